' Builds a UBL invoice object from one invoice-header DataRow, an array of item DataRows and the
' company settings in kOpcijeTvrtka, then writes it to an XML file. ExportHREURacun calls
' CreateHRUBLInvoice, which sets the header fields and runs the builder methods in a fixed order,
' and then calls SerializeUBLToXml. Some builders return a part that is assigned to the invoice.
' CreateInvoiceReference and CreateAllowanceCharge instead write straight into the shared invoice
' field. Header fields and payment means come from the row passed to ExportHREURacun, while the
' other builders read the header row and item rows given to the constructor. Failures come back as
' False, with the cause placed in ErrorMessage.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Public Class Exporter
    ''' <summary>
    ''' In-memory table with one row per amount for a document; CreateAllowanceCharge selects its
    ''' rows by IDDokument and turns each match into one allowance.
    ''' </summary>
    Dim mTablicaInvoicePopusti As DataTable
    Dim mRedakRacun As DataRow
    ''' <summary>
    ''' One element per invoice line, turned into lines in array order by CreateInvoiceLines.
    ''' </summary>
    Dim mRedoviArtikli() As DataRow
    ''' <summary>
    ''' Working object shared by the builders; CreateHRUBLInvoice replaces it on every export, so
    ''' builders that write into it must run after that assignment.
    ''' </summary>
    Dim invoice As HREURacun

    ''' <summary>
    ''' Keeps both arguments and builds the empty allowance table; nothing is read from the rows
    ''' until an export runs.
    ''' </summary>
    Public Sub New(_redakRacun As DataRow, _redoviArtikli() As DataRow)
        mTablicaInvoicePopusti = New DataTable("Popusti")
        With mTablicaInvoicePopusti.Columns()
            .Add("IDDokument", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("PorezXMLString", GetType(String))
            .Add("Iznos", GetType(Decimal))
            .Add("RBR", GetType(Integer))
            ' With the default seed and step, each added row gets RBR 0, 1, 2 and so on without
            ' the caller supplying it.
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False
        End With

        mRedakRacun = _redakRacun
        mRedoviArtikli = _redoviArtikli
    End Sub
    Private _ErrorMessage As String
    ''' <summary>
    ''' Set on failure by ExportHREURacun and CreateInvoiceReference and not cleared by a later
    ''' success, so read it only after a False result.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
        Set(ByVal value As String)
            _ErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' The serializer is built for the static type T, and the StringWriter makes the XML
    ''' declaration state utf-16 whatever encoding is later used to store the string.
    ''' </summary>
    Public Shared Function ExportToXml(Of T)(ByVal obj As T) As String
        Dim xmlString As String
        Dim serializer As New XmlSerializer(GetType(T))
        Using writer As New StringWriter()
            serializer.Serialize(writer, obj)
            xmlString = writer.ToString()
        End Using
        Return xmlString
    End Function

    ''' <summary>
    ''' Any exception from serializing or writing turns into False with no message, and this shared
    ''' method does not touch ErrorMessage; WriteAllText overwrites an existing file.
    ''' </summary>
    Public Shared Function ExportToFile(Of T)(ByVal obj As T, ByVal filePath As String) As Boolean
        Try
            Dim xmlString As String = ExportToXml(obj)
            File.WriteAllText(filePath, xmlString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The parameter hides the field of the same name; it feeds only the header fields and payment
    ''' means, while references, parties, delivery, allowances and lines read the row given to the
    ''' constructor.
    ''' </summary>
    Public Function ExportHREURacun(ByRef mRedakRacun As DataRow, filePath As String) As Boolean

        Try
            Dim hreuRacun As HREURacun = CreateHRUBLInvoice(mRedakRacun)

            SerializeUBLToXml(hreuRacun, filePath)
            Return True

        Catch ex As Exception
            ' Any exception from building or writing ends here, and its message is appended so the
            ' cause is kept.
            ErrorMessage = $"Greška pri serijalizaciji računa : {ex.Message}"
            Return False
        End Try

    End Function

    Private Function CreateHRUBLInvoice(mRedakRacun As DataRow) As HREURacun

        ' A fresh invoice is assigned before any builder runs, because CreateInvoiceReference and
        ' CreateAllowanceCharge write into this field directly.
        invoice = New HREURacun()
        invoice.ID = mRedakRacun("BROJ_RACUNA").ToString
        ' Going through ToString turns DBNull into an empty string, which CDate rejects with an
        ' exception; a non-empty text is parsed with the current culture.
        invoice.IssueDate = CDate(mRedakRacun("DATUM_RACUNA").ToString)
        ' Constant type code, the same for every invoice this class writes.
        invoice.InvoiceTypeCode = "380"
        invoice.DocumentCurrencyCode = mRedakRacun("VALUTA").ToString
        invoice.OznakaOperater = mRedakRacun("OPERATER").ToString

        'Referenca
        CreateInvoiceReference()

        'SUPPLIER
        invoice.AccountingSupplierParty = CreateSupplierParty()
        'CUSTOMER
        invoice.AccountingCustomerParty = CreateCustomerParty()
        'DELIVERY (Otprema)
        invoice.Delivery = CreateInvoiceDelivery()
        ' The only builder that is given the parameter row instead of reading the field.
        invoice.PaymentMeans = CreatePaymentMeans(mRedakRacun)

        invoice.InvoiceLine = CreateInvoiceLines()

        ' Adds allowances to invoice.AllowanceCharge in place, after the lines are built; its
        ' Boolean result is not used here.
        CreateAllowanceCharge()

        invoice.TaxTotal = CreateTaxTotal()

        invoice.LegalMonetaryTotal = CreateLegalMonetaryTotal
        Return invoice

    End Function

    ''' <summary>
    ''' The empty prefix makes the Invoice-2 namespace the default, so the root is written without a
    ''' prefix, and cac and cbc become the prefixes for the other two namespaces.
    ''' </summary>
    Private Sub SerializeUBLToXml(invoice As HREURacun, filePath As String)

        Dim serializer As New XmlSerializer(GetType(HREURacun))
        Dim namespaces = New XmlSerializerNamespaces()
        namespaces.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        namespaces.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        namespaces.Add("", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")

        ' Encoding.UTF8 makes the writer emit a byte-order mark and declare utf-8.
        Dim settings = New System.Xml.XmlWriterSettings() With {.Indent = True, .IndentChars = "  ", .Encoding = Encoding.UTF8}
        ' XmlWriter.Create opens the file before serialization starts, so an exception inside
        ' Serialize leaves a partly written file, which Using then closes.
        Using xmlWriter = System.Xml.XmlWriter.Create(filePath, settings)
            serializer.Serialize(xmlWriter, invoice, namespaces)
        End Using

    End Sub

    ''' <summary>
    ''' Each reference is set only when its text is neither Nothing nor empty. An exception sets
    ''' ErrorMessage and returns False, and any references set before the failure stay on the
    ''' invoice.
    ''' </summary>
    Private Function CreateInvoiceReference() As Boolean
        'Populate fields
        Dim success As Boolean = True
        Try
            ' CInt throws on a DBNull ID_DOKUMENT, and that exception is caught below.
            Dim eRacunExtension As New ERacunEkstenzija(kOpcijeLokalno.ConnectionString, 1, CInt(mRedakRacun("ID_DOKUMENT")), Nothing)

            If Not String.IsNullOrEmpty(eRacunExtension.ReferencaProjekt) Then
                invoice.ProjectReference = New ProjectReference() With {.ID = eRacunExtension.ReferencaProjekt}
            End If

            If Not String.IsNullOrEmpty(eRacunExtension.ReferencaNarudzbenica) Then
                invoice.OrderReference = New OrderReference() With {.ID = eRacunExtension.ReferencaNarudzbenica}
            End If


            If Not String.IsNullOrEmpty(eRacunExtension.ReferencaKupac) Then
                invoice.BuyerReference = eRacunExtension.ReferencaKupac
            End If

            If Not String.IsNullOrEmpty(eRacunExtension.ReferencaOtpremnica) Then
                invoice.DespatchDocumentReference = New DespatchDocumentReference() With {.ID = eRacunExtension.ReferencaOtpremnica}
            End If

            If Not String.IsNullOrEmpty(eRacunExtension.ReferencaUgovor) Then
                invoice.ContractDocumentReference = New ContractDocumentReference() With {.ID = eRacunExtension.ReferencaUgovor}
            End If

            If Not String.IsNullOrEmpty(eRacunExtension.ReferencaPonuda) Then
                invoice.OriginatorDocumentReference = New OriginatorDocumentReference() With {.ID = eRacunExtension.ReferencaPonuda}
            End If

            If Not String.IsNullOrEmpty(eRacunExtension.ReferencaPrimka) Then
                invoice.ReceiptDocumentReference = New ReceiptDocumentReference() With {.ID = eRacunExtension.ReferencaPrimka}
            End If

        Catch ex As Exception
            ErrorMessage = $"Greška pri dohvaćanju dodatnih podataka: {ex.Message}"
            success = False
        End Try

        Return success
    End Function

    Private Function CreateSupplierParty() As AccountingSupplierParty
        Dim supplierParty As New AccountingSupplierParty()

        If kOpcijeTvrtka.GLN.Length > 0 Then supplierParty.Party.EndpointID = New EndpointID() With {.SchemeID = "GLN", .Value = kOpcijeTvrtka.GLN}

        Dim StreetName As String = String.Empty
        Dim BuildingNumber As String = String.Empty

        ' A separately stored building number means Adresa is taken whole as the street. Otherwise
        ' Adresa is split, with the True call filling StreetName and the False call filling
        ' BuildingNumber.
        If kOpcijeTvrtka.AdresaKBR.Length > 0 Then
            BuildingNumber = kOpcijeTvrtka.AdresaKBR
            StreetName = kOpcijeTvrtka.Adresa
        Else
            StreetName = DajAdresaSubstring(kOpcijeTvrtka.Adresa, True)
            BuildingNumber = DajAdresaSubstring(kOpcijeTvrtka.Adresa, False)
        End If

        supplierParty.Party.PartyName = New PartyName() With {.Name = kOpcijeTvrtka.NazivTvrtke}
        ' The same OIB value goes into the identification, the tax-scheme CompanyID and the
        ' legal-entity CompanyID.
        supplierParty.Party.PartyIdentification = New PartyIdentification() With {.ID = kOpcijeTvrtka.OIB}
        supplierParty.Party.PartyTaxScheme = New PartyTaxScheme() With {.CompanyID = kOpcijeTvrtka.OIB, .TaxScheme = New TaxScheme() With {.ID = kOpcijeTvrtka.zendaLorTaxSchemeId}}

        supplierParty.Party.PartyLegalEntity = New PartyLegalEntity() With {.RegistrationName = kOpcijeTvrtka.NazivTvrtke, .CompanyID = kOpcijeTvrtka.OIB, .CompanyLegalForm = kOpcijeTvrtka.zendaLorCompanyLegalForm}
        supplierParty.Party.PostalAddress = New PostalAddress() With {.StreetName = StreetName,
                                                                  .BuildingNumber = BuildingNumber,
                                                                  .CityName = kOpcijeTvrtka.Sjediste,
                                                                  .PostalZone = kOpcijeTvrtka.Posta,
                                                                  .Country = New Country() With {.IdentificationCode = kOpcijeTvrtka.zendaLorCountryCode},
                                                                  .AddressLine = New AddressLine() With {.Line = TDUAdresaOneLine(kOpcijeTvrtka.DajPunuAdresu, kOpcijeTvrtka.Posta, kOpcijeTvrtka.Sjediste)}}


        ' Contact is created only when at least one of the two values is non-empty, and each
        ' sub-field is filled only when its own value is non-empty.
        If kOpcijeTvrtka.Mail.Length > 0 Or kOpcijeTvrtka.OdgovornaOsoba.Length > 0 Then
            supplierParty.Party.Contact = New Contact()
            If kOpcijeTvrtka.OdgovornaOsoba.Length > 0 Then supplierParty.Party.Contact.Name = kOpcijeTvrtka.OdgovornaOsoba
            If kOpcijeTvrtka.Mail.Length > 0 Then supplierParty.Party.Contact.ElectronicMail = kOpcijeTvrtka.Mail
        End If

        Return supplierParty
    End Function

    Private Function CreateCustomerParty() As AccountingCustomerParty

        Dim customerParty As New AccountingCustomerParty()
        Dim StreetName As String = String.Empty
        Dim BuildingNumber As String = String.Empty


        ' DBNull columns become empty strings through ToString, which is why the optional fields
        ' below test Length instead of DBNull.
        StreetName = DajAdresaSubstring(mRedakRacun("ADRESA_PRIMATELJ").ToString, True)
        BuildingNumber = DajAdresaSubstring(mRedakRacun("ADRESA_PRIMATELJ").ToString, False)

        customerParty.Party.PartyName = New PartyName() With {.Name = mRedakRacun("NAZIV_PRIMATELJ").ToString}
        ' EndpointID is always written from OIB_PRIMATELJ with a fixed scheme, even when that
        ' column is empty.
        customerParty.Party.EndpointID = New EndpointID() With {.SchemeID = "9934", .Value = mRedakRacun("OIB_PRIMATELJ").ToString}
        customerParty.Party.PartyIdentification = New PartyIdentification()
        ' A non-empty GLN takes priority and also sets SchemeID; otherwise the OIB is used and
        ' SchemeID stays unset.
        If mRedakRacun("GLN_PRIMATELJ").ToString.Length > 0 Then
            customerParty.Party.PartyIdentification.SchemeID = "GLN"
            customerParty.Party.PartyIdentification.ID = mRedakRacun("GLN_PRIMATELJ").ToString
        Else
            customerParty.Party.PartyIdentification.ID = mRedakRacun("OIB_PRIMATELJ").ToString
        End If

        If mRedakRacun("SifraFina").ToString.Length > 0 Then customerParty.Party.PartyLegalEntity = New PartyLegalEntity() With {.CompanyID = mRedakRacun("SifraFina").ToString, .RegistrationName = mRedakRacun("NAZIV_PRIMATELJ").ToString}
        If mRedakRacun("PartyTaxScheme").ToString.Length > 0 Then
            ' Adds "HR" unless the OIB already starts with it in any case. For example,
            ' "12345678901" becomes "HR12345678901", while "hr123" stays "hr123" with its case
            ' kept.
            customerParty.Party.PartyTaxScheme = New PartyTaxScheme() With {.CompanyID = IIf(mRedakRacun("OIB_PRIMATELJ").ToString.ToUpper.StartsWith("HR"), mRedakRacun("OIB_PRIMATELJ").ToString, "HR" & mRedakRacun("OIB_PRIMATELJ").ToString), .TaxScheme = New TaxScheme() With {.ID = mRedakRacun("PartyTaxScheme").ToString}}
        End If


        ' The country code is taken from the row only when it is exactly two characters. For
        ' example, "DE" is used, while "" or "ABC" falls back to the company's
        ' zendaLorCountryCode.
        customerParty.Party.PostalAddress = New PostalAddress() With {.StreetName = StreetName,
                                                                    .BuildingNumber = BuildingNumber,
                                                                    .CityName = mRedakRacun("SJEDISTE_PRIMATELJ").ToString,
                                                                    .PostalZone = mRedakRacun("POSTA_PRIMATELJ").ToString,
                                                                    .Country = New Country() With {.IdentificationCode = IIf(mRedakRacun("PartyCountryCode").ToString.Length = 2, mRedakRacun("PartyCountryCode").ToString, kOpcijeTvrtka.zendaLorCountryCode)},
                                                                    .AddressLine = New AddressLine() With {.Line = TDUAdresaOneLine(mRedakRacun("ADRESA_PRIMATELJ").ToString, mRedakRacun("POSTA_PRIMATELJ").ToString, mRedakRacun("SJEDISTE_PRIMATELJ").ToString)}}

        ' Contact is always created. Its name falls back to NAZIV_PRIMATELJ when KONTAKT_PRIMATELJ
        ' is empty, and the mail is set even when it is empty.
        customerParty.Party.Contact = New Contact With {.Name = IIf(mRedakRacun("KONTAKT_PRIMATELJ").ToString.Length > 0, mRedakRacun("KONTAKT_PRIMATELJ").ToString, mRedakRacun("NAZIV_PRIMATELJ").ToString), .ElectronicMail = mRedakRacun("MAIL_PRIMATELJ").ToString}

        Return customerParty
    End Function

    Private Function CreateInvoiceDelivery() As Delivery
        Dim _delivery As New Delivery

        With _delivery
            ' A DBNull date makes CDate throw. That aborts the whole export through the catch in
            ' ExportHREURacun.
            .ActualDeliveryDate = CDate(mRedakRacun("DATUM_OTPREME"))
            ' DeliveryLocation appears only for a non-empty DeliveryID and always carries the
            ' fixed scheme "0088".
            If mRedakRacun("DeliveryID").ToString.Length > 0 Then .DeliveryLocation = New DeliveryLocation() With {.ID = New EndpointID() With {.Value = mRedakRacun("DeliveryID").ToString, .SchemeID = "0088"}}
            ' The delivery party is always named after the customer.
            .DeliveryParty = New DeliveryParty() With {.PartyName = New PartyName With {.Name = mRedakRacun("NAZIV_PRIMATELJ").ToString}}
        End With

        Return _delivery
    End Function

    Private Function CreatePaymentMeans(mRedakRacun As DataRow) As PaymentMeans
        Dim paymentMeans As PaymentMeans = New PaymentMeans()
        With paymentMeans
            .PaymentMeansCode = mRedakRacun("PaymentMeansCode").ToString
            ' CDate is applied to the raw value rather than its text, so a DBNull due date throws
            ' and aborts the export.
            .PaymentDueDate = CDate(mRedakRacun("DATUM_PLACANJA")) 'Datum dospijeća se stavlja ovdje kod "Uplatnica"
            Dim ModelPoziv As String = mRedakRacun("MODEL").ToString
            ' MODEL and POZIV_NA_BROJ are joined with one space only when both are non-empty. For
            ' example, "M1" and "123" give "M1 123", "M1" alone gives "M1", and "123" alone leaves
            ' PaymentID unset.
            If mRedakRacun("POZIV_NA_BROJ").ToString.Length > 0 AndAlso ModelPoziv.Length > 0 Then ModelPoziv = ModelPoziv & " " & mRedakRacun("POZIV_NA_BROJ").ToString
            If ModelPoziv.Length > 0 Then .PaymentID = ModelPoziv
            .InstructionNote = kOpcijeTvrtka.zendaLorInvoiceOpisPlacanja
            ' All spaces are stripped, so "AB12 3456 7890" becomes "AB1234567890".
            .PayeeFinancialAccount = New PayeeFinancialAccount() With {.ID = kOpcijeTvrtka.IBAN.Replace(" ", String.Empty)}
        End With

        Return paymentMeans
    End Function

    Private Function CreateAllowanceCharge() As Boolean
        Dim success As Boolean = True

        'Populate fields
        Dim DRs() As DataRow = mTablicaInvoicePopusti.Select("IDDokument = " & mRedakRacun("IDDokument").ToString)
        For iRb As Integer = 0 To DRs.Length - 1
            ' Each selected row becomes one allowance rather than a charge, with a fixed reason
            ' text; every allowance uses the header's currency and TaxCategory.
            Dim AllowanceCharge As New AllowanceCharge() With {.ChargeIndicator = "false", .AllowanceChargeReason = "Popust"}
            With AllowanceCharge
                ' CDec throws on a DBNull Iznos.
                .Amount = New Amount() With {.currencyID = mRedakRacun("VALUTA").ToString, .Value = CDec(DRs(iRb).Item("Iznos"))}
                .TaxCategory = New TaxCategory() With {.ID = mRedakRacun("TaxCategory").ToString}
                invoice.AllowanceCharge.Add(AllowanceCharge)
            End With

        Next

        Return success
    End Function

    Private Function CreateInvoiceLines() As List(Of InvoiceLine)
        Dim invoiceLines As New List(Of InvoiceLine)()
        Dim CurrencyID As String = mRedakRacun("VALUTA").ToString

        ' Produces one line per item row; an empty array gives an empty list, and every amount
        ' uses the header currency.
        For j As Integer = 0 To mRedoviArtikli.Length - 1
            Dim RedakArtikla As DataRow = mRedoviArtikli(j)
            ' The line ID comes from the item's own RBR column, not from its position in the
            ' array.
            Dim invoiceLine As New InvoiceLine() With {
                .ID = RedakArtikla("RBR").ToString,
                .InvoicedQuantity = New InvoicedQuantity() With {.UnitCode = RedakArtikla("unitCode").ToString, .Value = CDec(RedakArtikla("InvoicedQuantity"))},
                .LineExtensionAmount = New Amount() With {.currencyID = CurrencyID, .Value = CDec(RedakArtikla("LineExtensionAmount"))},
                .Item = New Item() With {
                    .Description = RedakArtikla("Description").ToString,
                    .Name = RedakArtikla("Naziv").ToString,
                    .SellersItemIdentification = New ItemIdentification() With {.ID = RedakArtikla("SIFRA_ARTIKAL").ToString}
                    },
            .Price = New Price() With {
                    .PriceAmount = New Amount() With {.currencyID = CurrencyID, .Value = CDec(RedakArtikla("Cijena"))},
                    .BaseQuantity = New InvoicedQuantity() With {.UnitCode = RedakArtikla("unitCode").ToString,
                                    .Value = If(CDec(RedakArtikla("InvoicedQuantity")) < 0, -1D, 1D)}}
            }
            'Opcionalni:
            If RedakArtikla("SIFRA_ARTIKAL_KUPAC").ToString.Length > 0 Then invoiceLine.Item.BuyersItemIdentification = New ItemIdentification() With {.ID = RedakArtikla("SIFRA_ARTIKAL_KUPAC").ToString}
            ' GTIN and KPD2025 are added only when non-empty, and the KPD classification always
            ' carries the same list attributes.
            If RedakArtikla("GTIN").ToString.Length > 0 Then invoiceLine.Item.AdditionalItemIdentification = New ItemIdentification() With {.SchemeID = "GTIN", .ID = RedakArtikla("GTIN").ToString}
            If RedakArtikla("KPD2025").ToString.Length > 0 Then invoiceLine.Item.CommodityClassification = New CommodityClassification() With {.ItemClassificationCode = New ItemClassificationCode() With {.ListID = "KPD", .ListVersionID = "2025", .ListAgencyID = "HR", .Value = RedakArtikla("KPD2025").ToString}}


            Dim ClassifiedTaxCategory As TaxCategory
            ' Only an exact uppercase "B" takes the second branch, which writes category AE at 0
            ' percent with a fixed exemption reason and never reads POREZ_STOPA; the first branch
            ' throws on a DBNull rate.
            If Not RedakArtikla("CategoryID").ToString = "B" Then 'hzzo ima drukčiji taxcategory
                ClassifiedTaxCategory = New TaxCategory() With {
                        .ID = RedakArtikla("CategoryID").ToString,
                        .Percent = CDec(RedakArtikla("POREZ_STOPA")),
                        .TaxScheme = New TaxScheme() With {.ID = RedakArtikla("TaxSchemeID").ToString}}

            Else

                ClassifiedTaxCategory = New TaxCategory() With {
                        .ID = "AE",
                        .Percent = 0,
                        .TaxExemptionReason = "Prijenos porezne obveze",
                        .TaxScheme = New TaxScheme() With {.ID = RedakArtikla("TaxSchemeID").ToString}}
            End If

            ' The same TaxCategory instance is also used by the subtotal below, so changing it
            ' later affects both places.
            invoiceLine.Item.ClassifiedTaxCategory = ClassifiedTaxCategory

            ' The line total and its single subtotal both take TaxAmount from the same column.
            invoiceLine.TaxTotal = New TaxTotal() With {.TaxAmount = New Amount() With {.currencyID = CurrencyID, .Value = CDec(RedakArtikla("TaxAmount"))}}

            Dim taxSubtotal As New TaxSubtotal() With {
                    .TaxAmount = New Amount() With {.currencyID = CurrencyID, .Value = CDec(RedakArtikla("TaxAmount"))},
                    .TaxCategory = ClassifiedTaxCategory}

            ' When the category is "B", TaxableAmount stays unset and that column is never read.
            If Not RedakArtikla("CategoryID").ToString = "B" Then 'Kod hzzo-a iz broja se izbacuje TaxableAmount
                taxSubtotal.TaxableAmount = New Amount() With {.currencyID = CurrencyID, .Value = CDec(RedakArtikla("TaxableAmount"))}
            End If
            invoiceLine.TaxTotal.TaxSubtotal.Add(taxSubtotal)

            invoiceLines.Add(invoiceLine)
        Next

        Return invoiceLines
    End Function

    Private Function CreateTaxTotal() As TaxTotal
        Dim taxTotal As New TaxTotal()
        Return taxTotal
    End Function

    Private Function CreateLegalMonetaryTotal() As LegalMonetaryTotal
        Dim legalMonetaryTotal As New LegalMonetaryTotal()
        Return legalMonetaryTotal
    End Function
End Class
