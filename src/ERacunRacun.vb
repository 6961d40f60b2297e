''' <summary>
''' The invoice.xml that ZendaLorSlanjeRacuna.SaljiXMLInvoice hands to the e-invoice client: an
''' OutgoingInvoice envelope with a UBL 2.1 Invoice built from one document's Dokumenti, Artikli
''' and Porezi rows, and the invoice's files as attached documents. The element names and nesting
''' are the ones ZendaLor reads back on the receiving side. Supplier details that the row lacks
''' come from kOpcijeTvrtka, as in Exporter.
''' </summary>
Public Class ERacunRacun
    ''' <summary>
    ''' Builds the whole envelope as one VB XML literal and returns it as text through DajTekst.
    ''' Optional elements use From v In Ima(...) Select, so a blank or DBNull column yields no
    ''' element at all, while required ones are written even when empty. Each RedciPorezi row gives
    ''' one TaxSubtotal and each RedciArtikli row one InvoiceLine. Amounts pass through Iznos: a tax
    ''' row with OPOREZIV_PROMET 30 and POREZ_UKUPNO 7.5 reads 30.00 and 7.50. AllowanceTotalAmount
    ''' and a line's AllowanceCharge appear only for a nonzero amount.
    ''' </summary>
    Public Function DajXmlRacunInvoice(RedakRacun As DataRow, RedciArtikli() As DataRow, RedciPorezi() As DataRow) As String
        ' Reads any column as text, and a DBNull value becomes an empty string that Ima treats as
        ' absent. Every name used here must be a column of the row's table, or the indexer throws,
        ' so optional columns such as RefPonuda still have to exist.
        Dim s = Function(stupac As String) RedakRacun(stupac).ToString
        ' Read once and reused in every currencyID attribute, so all amounts carry the document's
        ' one currency.
        Dim valuta As String = s("VALUTA")
        ' Kategorija takes the element name as an XName, so the cac namespace comes from the
        ' imported prefix and is joined to a local name, as in nsCac + "TaxCategory". Delivery
        ' appears when any of DATUM_OTPREME, DeliveryID, DeliveryCity or DeliveryAdress is
        ' nonblank, since Ima is given their concatenation. DueDate and PaymentDueDate both come
        ' from DATUM_PLACANJA. TaxInclusiveAmount and PayableAmount both come from IZNOS_UKUPNO.
        Dim nsCac As XNamespace = GetXmlNamespace(cac)
        ' Line discounts sit in their lines; POPUST is the document's own discount, so the lines
        ' total IZNOS_BEZ_POREZA_I_POPUSTA and LegalMonetaryTotal carries POPUST as AllowanceTotalAmount.
        Dim racun =
            <OutgoingInvoice>
                <SupplierInvoiceID><%= s("BROJ_RACUNA") %></SupplierInvoiceID>
                <InvoiceEnvelope>
                    <Invoice xmlns="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2">
                        <cbc:UBLVersionID>2.1</cbc:UBLVersionID>
                        <cbc:CustomizationID>urn:cen.eu:en16931:2017</cbc:CustomizationID>
                        <cbc:ID><%= s("BROJ_RACUNA") %></cbc:ID>
                        <cbc:IssueDate><%= Datum(s("DATUM_RACUNA")) %></cbc:IssueDate>
                        <%= From v In Ima(s("VRIJEME_RACUNA")) Select <cbc:IssueTime><%= Vrijeme(v) %></cbc:IssueTime> %>
                        <%= From v In Ima(s("DATUM_PLACANJA")) Select <cbc:DueDate><%= Datum(v) %></cbc:DueDate> %>
                        <cbc:InvoiceTypeCode>380</cbc:InvoiceTypeCode>
                        <%= From v In Ima(s("KOMENTAR")) Select <cbc:Note><%= v %></cbc:Note> %>
                        <cbc:DocumentCurrencyCode><%= valuta %></cbc:DocumentCurrencyCode>
                        <%= From v In Ima(s("RefKupac")) Select <cbc:BuyerReference><%= v %></cbc:BuyerReference> %>
                        <%= From v In Ima(s("RefNarudzbenica")) Select
                            <cac:OrderReference>
                                <cbc:ID><%= v %></cbc:ID>
                                <%= From d In Ima(s("RefDatum")) Select <cbc:IssueDate><%= Datum(d) %></cbc:IssueDate> %>
                            </cac:OrderReference> %>
                        <%= From v In Ima(s("RefOtpremnica")) Select <cac:DespatchDocumentReference><cbc:ID><%= v %></cbc:ID></cac:DespatchDocumentReference> %>
                        <%= From v In Ima(s("RefPrimka")) Select <cac:ReceiptDocumentReference><cbc:ID><%= v %></cbc:ID></cac:ReceiptDocumentReference> %>
                        <%= From v In Ima(s("RefPonuda")) Select <cac:OriginatorDocumentReference><cbc:ID><%= v %></cbc:ID></cac:OriginatorDocumentReference> %>
                        <%= From v In Ima(s("RefUgovor")) Select <cac:ContractDocumentReference><cbc:ID><%= v %></cbc:ID></cac:ContractDocumentReference> %>
                        <%= From v In Ima(s("RefProjekt")) Select <cac:ProjectReference><cbc:ID><%= v %></cbc:ID></cac:ProjectReference> %>
                        <cac:AccountingSupplierParty>
                            <%= Stranka(s("NAZIV_SENDER"), s("OIB_SENDER"), kOpcijeTvrtka.DajPunuAdresu, kOpcijeTvrtka.Posta, kOpcijeTvrtka.Sjediste, kOpcijeTvrtka.GLN, kOpcijeTvrtka.OdgovornaOsoba, kOpcijeTvrtka.Mail) %>
                            <cac:AccountingContact><cbc:ElectronicMail><%= s("MAIL_SENDER") %></cbc:ElectronicMail></cac:AccountingContact>
                        </cac:AccountingSupplierParty>
                        <cac:AccountingCustomerParty>
                            <%= Stranka(s("NAZIV_PRIMATELJ"), s("OIB_PRIMATELJ"), s("ADRESA_PRIMATELJ"), s("POSTA_PRIMATELJ"), s("SJEDISTE_PRIMATELJ"), s("GLN_PRIMATELJ"), s("KONTAKT_PRIMATELJ"), s("MAIL_PRIMATELJ")) %>
                        </cac:AccountingCustomerParty>
                        <%= From v In Ima(s("DATUM_OTPREME") & s("DeliveryID") & s("DeliveryCity") & s("DeliveryAdress")) Select
                            <cac:Delivery>
                                <%= From d In Ima(s("DATUM_OTPREME")) Select <cbc:ActualDeliveryDate><%= Datum(d) %></cbc:ActualDeliveryDate> %>
                                <%= From d In Ima(s("DeliveryID") & s("DeliveryCity") & s("DeliveryAdress")) Select
                                    <cac:DeliveryLocation>
                                        <%= From l In Ima(s("DeliveryID")) Select <cbc:ID schemeID="0088"><%= l %></cbc:ID> %>
                                        <cac:Address>
                                            <%= From l In Ima(s("DeliveryAdress")) Select <cbc:StreetName><%= l %></cbc:StreetName> %>
                                            <%= From l In Ima(s("DeliveryCity")) Select <cbc:CityName><%= l %></cbc:CityName> %>
                                            <cac:Country><cbc:IdentificationCode><%= kOpcijeTvrtka.zendaLorCountryCode %></cbc:IdentificationCode></cac:Country>
                                        </cac:Address>
                                    </cac:DeliveryLocation> %>
                                <cac:DeliveryParty><cac:PartyName><cbc:Name><%= s("NAZIV_PRIMATELJ") %></cbc:Name></cac:PartyName></cac:DeliveryParty>
                            </cac:Delivery> %>
                        <cac:PaymentMeans>
                            <cbc:PaymentMeansCode>30</cbc:PaymentMeansCode>
                            <%= From v In Ima(s("DATUM_PLACANJA")) Select <cbc:PaymentDueDate><%= Datum(v) %></cbc:PaymentDueDate> %>
                            <%= From v In Ima(s("POZIV_NA_BROJ")) Select <cbc:InstructionID><%= v %></cbc:InstructionID> %>
                            <%= From v In Ima(kOpcijeTvrtka.zendaLorInvoiceOpisPlacanja) Select <cbc:InstructionNote><%= v %></cbc:InstructionNote> %>
                            <%= From v In Ima(s("MODEL")) Select <cbc:PaymentID><%= v %></cbc:PaymentID> %>
                            <cac:PayeeFinancialAccount><cbc:ID><%= kOpcijeTvrtka.IBAN.Replace(" ", String.Empty) %></cbc:ID></cac:PayeeFinancialAccount>
                        </cac:PaymentMeans>
                        <cac:TaxTotal>
                            <cbc:TaxAmount currencyID=<%= valuta %>><%= Iznos(RedakRacun("IZNOS_POREZA")) %></cbc:TaxAmount>
                            <%= From p In RedciPorezi Select
                                <cac:TaxSubtotal>
                                    <cbc:TaxableAmount currencyID=<%= valuta %>><%= Iznos(p("OPOREZIV_PROMET")) %></cbc:TaxableAmount>
                                    <cbc:TaxAmount currencyID=<%= valuta %>><%= Iznos(p("POREZ_UKUPNO")) %></cbc:TaxAmount>
                                    <%= Kategorija(nsCac + "TaxCategory", p) %>
                                </cac:TaxSubtotal> %>
                        </cac:TaxTotal>
                        <cac:LegalMonetaryTotal>
                            <cbc:LineExtensionAmount currencyID=<%= valuta %>><%= Iznos(RedakRacun("IZNOS_BEZ_POREZA_I_POPUSTA")) %></cbc:LineExtensionAmount>
                            <cbc:TaxExclusiveAmount currencyID=<%= valuta %>><%= Iznos(RedakRacun("IZNOS_BEZ_POREZA")) %></cbc:TaxExclusiveAmount>
                            <cbc:TaxInclusiveAmount currencyID=<%= valuta %>><%= Iznos(RedakRacun("IZNOS_UKUPNO")) %></cbc:TaxInclusiveAmount>
                            <%= From v In {Broj(RedakRacun("POPUST"))} Where v <> 0 Select <cbc:AllowanceTotalAmount currencyID=<%= valuta %>><%= Iznos(v) %></cbc:AllowanceTotalAmount> %>
                            <cbc:PayableAmount currencyID=<%= valuta %>><%= Iznos(RedakRacun("IZNOS_UKUPNO")) %></cbc:PayableAmount>
                        </cac:LegalMonetaryTotal>
                        <%= From a In RedciArtikli Select
                            <cac:InvoiceLine>
                                <cbc:ID><%= a("RBR") %></cbc:ID>
                                <cbc:InvoicedQuantity unitCode=<%= a("unitCode").ToString %>><%= Iznos(a("InvoicedQuantity")) %></cbc:InvoicedQuantity>
                                <cbc:LineExtensionAmount currencyID=<%= valuta %>><%= Iznos(a("LineExtensionAmount")) %></cbc:LineExtensionAmount>
                                <%= From v In {Broj(a("AllowanceChargeAmount"))} Where v <> 0 Select
                                    <cac:AllowanceCharge>
                                        <cbc:ChargeIndicator>false</cbc:ChargeIndicator>
                                        <cbc:AllowanceChargeReason>Popust</cbc:AllowanceChargeReason>
                                        <%= From m In {Broj(a("MultiplierFactorNumeric"))} Where m <> 0 Select <cbc:MultiplierFactorNumeric><%= Iznos(m) %></cbc:MultiplierFactorNumeric> %>
                                        <cbc:Amount currencyID=<%= valuta %>><%= Iznos(v) %></cbc:Amount>
                                    </cac:AllowanceCharge> %>
                                <cac:TaxTotal>
                                    <cbc:TaxAmount currencyID=<%= valuta %>><%= Iznos(a("TaxAmount")) %></cbc:TaxAmount>
                                    <cac:TaxSubtotal>
                                        <cbc:TaxableAmount currencyID=<%= valuta %>><%= Iznos(a("TaxableAmount")) %></cbc:TaxableAmount>
                                        <cbc:TaxAmount currencyID=<%= valuta %>><%= Iznos(a("TaxAmount")) %></cbc:TaxAmount>
                                        <%= Kategorija(nsCac + "TaxCategory", a) %>
                                    </cac:TaxSubtotal>
                                </cac:TaxTotal>
                                <cac:Item>
                                    <cbc:Name><%= a("Naziv") %></cbc:Name>
                                    <%= From v In Ima(a("GTIN").ToString) Select <cac:AdditionalItemIdentification><cbc:ID><%= v %></cbc:ID></cac:AdditionalItemIdentification> %>
                                    <%= Kategorija(nsCac + "ClassifiedTaxCategory", a) %>
                                </cac:Item>
                                <cac:Price><cbc:PriceAmount currencyID=<%= valuta %>><%= Iznos(a("Cijena")) %></cbc:PriceAmount></cac:Price>
                            </cac:InvoiceLine> %>
                    </Invoice>
                </InvoiceEnvelope>
                <AttachedDocumentEnvelope>
                    <%= DajPrivitke(s("NAZIV_SENDER"), s("OIB_SENDER"), s("NAZIV_PRIMATELJ"), s("OIB_PRIMATELJ"), s("BROJ_RACUNA"), s("DATUM_RACUNA"), s("VRIJEME_RACUNA"), s("FULL_FILE_NAME"), s("Privitci")) %>
                </AttachedDocumentEnvelope>
            </OutgoingInvoice>
        ' The declaration is added as text because XElement.ToString leaves it out. The caller's
        ' way of writing the string decides the actual bytes.
        Return DajTekst(racun)
    End Function

    ''' <summary>
    ''' One attached document per file: first the document's own file, then each path of privitci
    ''' (full paths joined with ";"), each carried in base64. Its IssueTime is 00:00:00 when no time
    ''' is given.
    ''' </summary>
    Friend Shared Function DajPrivitke(nazivSender As String, oibSender As String, nazivPrimatelj As String, oibPrimatelj As String, broj As String, datumDokumenta As String, vrijemeDokumenta As String, datoteka As String, privitci As String) As List(Of XElement)
        ' The document's own file comes first and is not checked for blank, so an empty
        ' FULL_FILE_NAME reaches File.ReadAllBytes and throws. privitci & "" turns Nothing into no
        ' attachments. Blank entries are dropped, and paths are trimmed before reading. For
        ' privitci "a.png; ;b.csv" there are three elements: the document file, a.png as image/png
        ' and b.csv as text/csv. Each file is read whole into memory, and ToList runs the query
        ' here, so a missing file throws from this call.
        Return (From f In {datoteka}.Concat((privitci & "").Split(";"c).Where(Function(p) p.Trim.Length > 0)) Select
                <AttachedDocument xmlns="urn:oasis:names:specification:ubl:schema:xsd:AttachedDocument-2">
                    <cbc:ID><%= broj %></cbc:ID>
                    <cbc:IssueDate><%= Datum(datumDokumenta) %></cbc:IssueDate>
                    <cbc:IssueTime><%= If(Ima(vrijemeDokumenta).Any, Vrijeme(vrijemeDokumenta), "00:00:00") %></cbc:IssueTime>
                    <cbc:ParentDocumentID><%= broj %></cbc:ParentDocumentID>
                    <cac:SenderParty><cac:PartyLegalEntity><cbc:RegistrationName><%= nazivSender %></cbc:RegistrationName><cbc:CompanyID><%= oibSender %></cbc:CompanyID></cac:PartyLegalEntity></cac:SenderParty>
                    <cac:ReceiverParty><cac:PartyLegalEntity><cbc:RegistrationName><%= nazivPrimatelj %></cbc:RegistrationName><cbc:CompanyID><%= oibPrimatelj %></cbc:CompanyID></cac:PartyLegalEntity></cac:ReceiverParty>
                    <cac:Attachment>
                        <cbc:EmbeddedDocumentBinaryObject mimeCode=<%= Mime(f) %> filename=<%= IO.Path.GetFileName(f.Trim) %>><%= Convert.ToBase64String(IO.File.ReadAllBytes(f.Trim)) %></cbc:EmbeddedDocumentBinaryObject>
                    </cac:Attachment>
                </AttachedDocument>).ToList
    End Function

    ''' <summary>
    ''' Both builders use this, so invoice.xml opens with the same declaration line whichever kind
    ''' of document it holds.
    ''' </summary>
    Friend Shared Function DajTekst(dokument As XElement) As String
        ' vbCrLf puts the element on its own line after the declaration, and ToString indents the
        ' child elements.
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & dokument.ToString
    End Function

    ''' <summary>
    ''' Builds one cac:Party for either side. The OIB is written three times: as EndpointID with
    ''' scheme 9934, in PartyTaxScheme and in PartyLegalEntity. DajAdresaSubstring splits the
    ''' address, True giving StreetName and False giving BuildingNumber, and each is written only
    ''' when nonblank. AddressLine always holds TDUAdresaOneLine's text. The country code comes from
    ''' kOpcijeTvrtka for the customer too, and Contact is written even when both its children are
    ''' left out.
    ''' </summary>
    Private Shared Function Stranka(naziv As String, oib As String, adresa As String, posta As String, mjesto As String, gln As String, kontakt As String, mail As String) As XElement
        Return <cac:Party>
                   <cbc:EndpointID schemeID="9934"><%= oib %></cbc:EndpointID>
                   <%= From v In Ima(gln) Select <cac:PartyIdentification><cbc:ID schemeID="GLN"><%= v %></cbc:ID></cac:PartyIdentification> %>
                   <cac:PartyName><cbc:Name><%= naziv %></cbc:Name></cac:PartyName>
                   <cac:PostalAddress>
                       <%= From v In Ima(DajAdresaSubstring(adresa, True)) Select <cbc:StreetName><%= v %></cbc:StreetName> %>
                       <%= From v In Ima(DajAdresaSubstring(adresa, False)) Select <cbc:BuildingNumber><%= v %></cbc:BuildingNumber> %>
                       <%= From v In Ima(mjesto) Select <cbc:CityName><%= v %></cbc:CityName> %>
                       <%= From v In Ima(posta) Select <cbc:PostalZone><%= v %></cbc:PostalZone> %>
                       <cac:AddressLine><cbc:Line><%= TDUAdresaOneLine(adresa, posta, mjesto) %></cbc:Line></cac:AddressLine>
                       <cac:Country><cbc:IdentificationCode><%= kOpcijeTvrtka.zendaLorCountryCode %></cbc:IdentificationCode></cac:Country>
                   </cac:PostalAddress>
                   <cac:PartyTaxScheme><cbc:CompanyID><%= oib %></cbc:CompanyID><cac:TaxScheme><cbc:ID><%= kOpcijeTvrtka.zendaLorTaxSchemeId %></cbc:ID></cac:TaxScheme></cac:PartyTaxScheme>
                   <cac:PartyLegalEntity><cbc:RegistrationName><%= naziv %></cbc:RegistrationName><cbc:CompanyID><%= oib %></cbc:CompanyID></cac:PartyLegalEntity>
                   <cac:Contact>
                       <%= From v In Ima(kontakt) Select <cbc:Name><%= v %></cbc:Name> %>
                       <%= From v In Ima(mail) Select <cbc:ElectronicMail><%= v %></cbc:ElectronicMail> %>
                   </cac:Contact>
               </cac:Party>
    End Function

    ''' <summary>
    ''' A tax category (TaxCategory or ClassifiedTaxCategory) from a line or tax row prepared by
    ''' ZendaLor.EDokumentPopuniPorez.
    ''' </summary>
    Private Shared Function Kategorija(ime As XName, p As DataRow) As XElement
        ' The row must carry CategoryID, CategoryName, POREZ_STOPA, XMLReason, SchemeName and
        ' SchemeTaxTypeCode, so both line rows and tax rows need these columns before they reach
        ' here. Percent goes through Iznos, so a rate of 25 becomes 25.00. The scheme ID comes
        ' from kOpcijeTvrtka, not from the row.
        Return <<%= ime %>>
                   <cbc:ID><%= p("CategoryID") %></cbc:ID>
                   <%= From v In Ima(p("CategoryName").ToString) Select <cbc:Name><%= v %></cbc:Name> %>
                   <cbc:Percent><%= Iznos(p("POREZ_STOPA")) %></cbc:Percent>
                   <%= From v In Ima(p("XMLReason").ToString) Select <cbc:TaxExemptionReason><%= v %></cbc:TaxExemptionReason> %>
                   <cac:TaxScheme>
                       <cbc:ID><%= kOpcijeTvrtka.zendaLorTaxSchemeId %></cbc:ID>
                       <%= From v In Ima(p("SchemeName").ToString) Select <cbc:Name><%= v %></cbc:Name> %>
                       <%= From v In Ima(p("SchemeTaxTypeCode").ToString) Select <cbc:TaxTypeCode><%= v %></cbc:TaxTypeCode> %>
                   </cac:TaxScheme>
               </>
    End Function

    ''' <summary>
    ''' The trimmed text as the one item of an array, or no item when it is empty; it makes an
    ''' optional element with From v In Ima(...) Select.
    ''' </summary>
    Private Shared Function Ima(tekst As String) As String()
        ' Concatenating with an empty string turns Nothing into an empty string, so the trim
        ' cannot fail. " HR01 " gives {"HR01"}, and "   " gives an empty array.
        tekst = (tekst & "").Trim
        Return If(tekst.Length > 0, {tekst}, New String() {})
    End Function

    Private Shared Function Broj(vrijednost As Object) As Decimal
        ' DBNull counts as 0, which drops the optional discount elements. Other values go through
        ' CDec, so text is parsed under the current culture and non-numeric text throws
        ' InvalidCastException.
        Return If(IsDBNull(vrijednost), 0D, CDec(vrijednost))
    End Function

    Private Shared Function Iznos(vrijednost As Object) As String
        ' The result has at least two and at most four decimals, with a dot whatever the machine's
        ' culture. 7.5 gives 7.50, 3 gives 3.00 and 1.23456 gives 1.2346.
        Return Broj(vrijednost).ToString("0.00##", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Datum(tekst As String) As String
        ' CDate parses the text under the current culture, and the time part is dropped. Text that
        ' is not a date throws InvalidCastException.
        Return Format(CDate(tekst), "yyyy-MM-dd")
    End Function

    Private Shared Function Vrijeme(tekst As String) As String
        ' Only the time of day is kept, in 24-hour form, so 9:05 becomes 09:05:00.
        Return Format(CDate(tekst), "HH:mm:ss")
    End Function

    Private Shared Function Mime(datoteka As String) As String
        ' The extension is compared after trimming and lowercasing, so "SCAN.PDF " gives
        ' application/pdf. Any other or missing extension falls through to
        ' application/octet-stream.
        Select Case IO.Path.GetExtension(datoteka.Trim).ToLowerInvariant
            Case ".pdf" : Return "application/pdf"
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".csv" : Return "text/csv"
            Case ".xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".ods" : Return "application/vnd.oasis.opendocument.spreadsheet"
            Case Else : Return "application/octet-stream"
        End Select
    End Function
End Class

''' <summary>
''' The invoice.xml that ZendaLorSlanjeRacuna.SaljiGeneralDokument hands to the e-invoice client:
''' an OutgoingDocument with the sender, the receiver, the document number and the document's
''' file and attachments, read back by ZendaLor.ObradiOutgoingDocumentsData.
''' </summary>
Public Class ERacunGeneralDokument
    ''' <summary>
    ''' The document carries no tax, totals or lines. It holds only the header parties, BROJ_RACUNA
    ''' as DocumentID, and the same attachments DajPrivitke makes for an invoice, where BROJ_RACUNA
    ''' is also each attachment's ID and ParentDocumentID. Parameters go in as given with no checks,
    ''' so an empty MAIL_SENDER still yields an empty ElectronicMail element.
    ''' </summary>
    Public Function DajXmlGeneralDocument(NAZIV_SENDER As String, OIB_SENDER As String, MAIL_SENDER As String, NAZIV_PRIMATELJ As String, OIB_PRIMATELJ As String, MAIL_PRIMATELJ As String, BROJ_RACUNA As String, DATUM_RACUNA As String, VRIJEME_RACUNA As String, FULL_FILE_NAME As String, Privitci As String) As String
        ' Text placed into the literal is escaped by the XML classes, so names holding & or < come
        ' out as entities rather than breaking the document.
        Return ERacunRacun.DajTekst(
            <OutgoingDocument>
                <Header>
                    <Sender><cbc:CompanyID><%= OIB_SENDER %></cbc:CompanyID><cbc:RegistrationName><%= NAZIV_SENDER %></cbc:RegistrationName><cbc:ElectronicMail><%= MAIL_SENDER %></cbc:ElectronicMail></Sender>
                    <Recipient><cbc:CompanyID><%= OIB_PRIMATELJ %></cbc:CompanyID><cbc:RegistrationName><%= NAZIV_PRIMATELJ %></cbc:RegistrationName><cbc:ElectronicMail><%= MAIL_PRIMATELJ %></cbc:ElectronicMail></Recipient>
                    <DocumentWorkflow><DocumentID><%= BROJ_RACUNA %></DocumentID></DocumentWorkflow>
                </Header>
                <GeneralDocument>
                    <GeneralDocumentEnvelope>
                        <%= ERacunRacun.DajPrivitke(NAZIV_SENDER, OIB_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, FULL_FILE_NAME, Privitci) %>
                    </GeneralDocumentEnvelope>
                </GeneralDocument>
            </OutgoingDocument>)
    End Function
End Class
