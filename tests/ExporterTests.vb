Imports System.IO
Imports System.Xml
Imports Xunit

Public Class ExporterTests
    Private ReadOnly baza As New TestBaza

    ''' <summary>
    ''' The shared option globals are pointed at this test's database before any Exporter runs.
    ''' </summary>
    Public Sub New()
        kOpcijeTvrtka = baza.OpcijeTvrtka
        kOpcijeLokalno = baza.OpcijeLokalno
    End Sub

    ''' <summary>
    ''' The columns are untyped, so each value is stored as a string; names are trimmed after
    ''' splitting on commas.
    ''' </summary>
    Private Shared Function Tablica(stupci As String) As DataTable
        Dim t As New DataTable
        For Each stupac In stupci.Split(","c)
            t.Columns.Add(stupac.Trim)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Values are given in column order. GLN, country code, SifraFina and contact are left empty.
    ''' </summary>
    Private Function RedakRacun() As DataRow
        Dim t = Tablica("ID_DOKUMENT, IDDokument, BROJ_RACUNA, DATUM_RACUNA, VALUTA, OPERATER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, GLN_PRIMATELJ, ADRESA_PRIMATELJ, POSTA_PRIMATELJ, SJEDISTE_PRIMATELJ, PartyCountryCode, SifraFina, PartyTaxScheme, KONTAKT_PRIMATELJ, MAIL_PRIMATELJ, DATUM_OTPREME, DeliveryID, PaymentMeansCode, DATUM_PLACANJA, MODEL, POZIV_NA_BROJ, TaxCategory")
        Return t.Rows.Add("7", "7", "15-1-1", "2026-12-01", "EUR", "ana", "Kupac d.o.o.", "98765432106", "", "Savska cesta 41", "10000", "Zagreb", "", "", "VAT", "", "kupac@primjer.hr", "2026-11-30", "3859000000004", "30", "2026-12-31", "HR01", "15-2026", "S")
    End Function

    Private Shared Function RedciArtikli() As DataRow()
        Dim t = Tablica("RBR, unitCode, InvoicedQuantity, LineExtensionAmount, Description, Naziv, SIFRA_ARTIKAL, SIFRA_ARTIKAL_KUPAC, GTIN, KPD2025, Cijena, CategoryID, POREZ_STOPA, TaxSchemeID, TaxAmount, TaxableAmount")
        ' Amounts come from the database as numbers, not as text.
        For Each stupac In {"InvoicedQuantity", "LineExtensionAmount", "Cijena", "POREZ_STOPA", "TaxAmount", "TaxableAmount"}
            ' With Decimal columns, the strings added below are converted to Decimal when each row
            ' is added.
            t.Columns(stupac).DataType = GetType(Decimal)
        Next
        t.Rows.Add("1", "H87", "2", "20.00", "Plavi", "Olovka", "OL-1", "", "3859000000011", "32.99.12", "10.00", "S", "25", "VAT", "5.00", "20.00")
        ' The second line has category B and no GTIN or KPD code.
        t.Rows.Add("2", "KGM", "1", "8.00", "", "Usluga", "US-1", "", "", "", "8.00", "B", "25", "VAT", "0", "8.00")
        Return t.Select()
    End Function

    <Fact>
    Public Sub ExportHREURacunWritesTheUblInvoice()
        ' The extension is saved with kind 1 and ID 7, matching the row's IDDokument, so its
        ' references appear in the exported invoice.
        Dim ekstenzija As New ERacunEkstenzija(baza.ConnString, 1, 7) With {.ReferencaNarudzbenica = "NAR-3", .ReferencaUgovor = "UG-9", .ReferencaKupac = "K-1"}
        ekstenzija.Spremi()
        Dim redak = RedakRacun()
        Dim artikli = RedciArtikli()
        Dim putanja = Path.Combine(baza.Folder, "racun.xml")

        ' The program runs in hr-HR, where a date prints as "31.12.2026."; UBL dates stay yyyy-MM-dd.
        Dim kultura = Threading.Thread.CurrentThread.CurrentCulture
        ' The Try/Finally puts the thread's culture back even if the export throws, so later tests
        ' are unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("hr-HR")
        Try
            Assert.True(New Exporter(redak, artikli).ExportHREURacun(redak, putanja))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = kultura
        End Try

        Dim xml As New XmlDocument
        xml.Load(putanja)
        Dim ns As New XmlNamespaceManager(xml.NameTable)
        ns.AddNamespace("i", HREURacun.NsInvoice)
        ns.AddNamespace("cac", HREURacun.NsCac)
        ns.AddNamespace("cbc", HREURacun.NsCbc)
        ' The ?. operator makes daj return Nothing when the XPath matches no node, and the check
        ' for the absent TaxableAmount relies on this.
        Dim daj = Function(xpath As String) xml.SelectSingleNode(xpath, ns)?.InnerText
        Assert.Equal("15-1-1", daj("/i:Invoice/cbc:ID"))
        Assert.Equal("2026-12-01", daj("/i:Invoice/cbc:IssueDate"))
        Assert.Equal("NAR-3", daj("/i:Invoice/cac:OrderReference/cbc:ID"))
        Assert.Equal("UG-9", daj("/i:Invoice/cac:ContractDocumentReference/cbc:ID"))
        Assert.Equal("K-1", daj("/i:Invoice/cbc:BuyerReference"))
        Dim dobavljac = "/i:Invoice/cac:AccountingSupplierParty/cac:Party/"
        Assert.Equal("9934:12345678903", daj(dobavljac & "cac:PartyIdentification/cbc:ID"))
        ' The street is split, with the name in StreetName and the number in BuildingNumber. The
        ' address line joins them with the postcode and town.
        Assert.Equal("Ilica", daj(dobavljac & "cac:PostalAddress/cbc:StreetName"))
        Assert.Equal("12a", daj(dobavljac & "cac:PostalAddress/cbc:BuildingNumber"))
        Assert.Equal("Ilica 12a, 10000 Zagreb", daj(dobavljac & "cac:PostalAddress/cac:AddressLine/cbc:Line"))
        Assert.Equal("Ana Anić", daj(dobavljac & "cac:Contact/cbc:Name"))
        Dim kupac = "/i:Invoice/cac:AccountingCustomerParty/cac:Party/"
        Assert.Equal("9934:98765432106", daj(kupac & "cac:PartyIdentification/cbc:ID"))
        ' The buyer's tax CompanyID is HR followed by the OIB.
        Assert.Equal("HR98765432106", daj(kupac & "cac:PartyTaxScheme/cbc:CompanyID"))
        Assert.Equal("41", daj(kupac & "cac:PostalAddress/cbc:BuildingNumber"))
        Assert.Equal("2026-11-30", daj("/i:Invoice/cac:Delivery/cbc:ActualDeliveryDate"))
        Assert.Equal("3859000000004", daj("/i:Invoice/cac:Delivery/cac:DeliveryLocation/cbc:ID"))
        Assert.Equal("2026-12-31", daj("/i:Invoice/cac:PaymentMeans/cbc:PaymentDueDate"))
        ' PaymentID is MODEL and POZIV_NA_BROJ joined by a space.
        Assert.Equal("HR01 15-2026", daj("/i:Invoice/cac:PaymentMeans/cbc:PaymentID"))
        Assert.Equal("HR1210010051863000160", daj("/i:Invoice/cac:PaymentMeans/cac:PayeeFinancialAccount/cbc:ID"))
        Dim linija = "/i:Invoice/cac:InvoiceLine[1]/"
        ' The Decimal quantity 2 prints as "2", while the price keeps two decimals.
        Assert.Equal("2", daj(linija & "cbc:InvoicedQuantity"))
        Assert.Equal("3859000000011", daj(linija & "cac:Item/cac:AdditionalItemIdentification/cbc:ID[@schemeID='GTIN']"))
        Assert.Equal("32.99.12", daj(linija & "cac:Item/cac:CommodityClassification/cbc:ItemClassificationCode[@listID='KPD']"))
        Assert.Equal("25", daj(linija & "cac:Item/cac:ClassifiedTaxCategory/cbc:Percent"))
        Assert.Equal("10.00", daj(linija & "cac:Price/cbc:PriceAmount"))
        ' A category B line goes out as a reverse charge at 0 % without its taxable amount.
        linija = "/i:Invoice/cac:InvoiceLine[2]/"
        Assert.Equal("AE", daj(linija & "cac:Item/cac:ClassifiedTaxCategory/cbc:ID"))
        Assert.Null(daj(linija & "cac:TaxTotal/cac:TaxSubtotal/cbc:TaxableAmount"))
    End Sub

    <Fact>
    Public Sub ExportHREURacunSaysWhyWhenTheRowLacksAColumn()
        Dim redak = RedakRacun()
        ' Without DATUM_OTPREME the export returns False instead of throwing, and ErrorMessage
        ' names the missing column.
        redak.Table.Columns.Remove("DATUM_OTPREME")
        Dim exporter As New Exporter(redak, RedciArtikli())

        Assert.False(exporter.ExportHREURacun(redak, Path.Combine(baza.Folder, "racun.xml")))
        Assert.Contains("DATUM_OTPREME", exporter.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ExportToXmlAndExportToFileSerializeAnObject()
        Dim referenca As New ProjectReference With {.ID = "P-7"}
        ' ExportToXml serializes the object to text, and ExportToFile writes that same text and
        ' returns True.
        Assert.Contains(">P-7</ID>", Exporter.ExportToXml(referenca))

        Dim putanja = Path.Combine(baza.Folder, "referenca.xml")
        Assert.True(Exporter.ExportToFile(referenca, putanja))
        Assert.Equal(Exporter.ExportToXml(referenca), File.ReadAllText(putanja))
        ' A target folder that does not exist makes ExportToFile return False.
        Assert.False(Exporter.ExportToFile(referenca, Path.Combine(baza.Folder, "nema", "referenca.xml")))

        ' InvoicePeriod dates are written as dates only, without a time part.
        Dim razdoblje = Exporter.ExportToXml(New InvoicePeriod With {.StartDate = New Date(2026, 11, 1), .EndDate = New Date(2026, 11, 30)})
        Assert.Contains(">2026-11-01</StartDate>", razdoblje)
        Assert.Contains(">2026-11-30</EndDate>", razdoblje)
    End Sub
End Class
