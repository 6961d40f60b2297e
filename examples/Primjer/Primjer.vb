Imports System.Data.SQLite
Imports System.IO
Imports evlaRo

''' <summary>
''' The library in use as the invoicing program uses it: a company's database made from the
''' shipped schema, the company's options, one invoice sent through the e-invoice client stand-in
''' (stubs/ERacunKlijent), its status fetched, and the company's document list printed.
''' </summary>
Module Primjer
    Sub Main()
        ' schema.sql and ERacunKlijent.exe are both looked up in this folder, beside the running
        ' program.
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        ' The timestamp has one-second resolution, so each run gets its own folder and a new
        ' firma.db, though two runs in the same second would share one.
        Dim mapa = Path.Combine(Path.GetTempPath(), "evlaRo-primjer-" & Now.ToString("yyyyMMddHHmmss"))
        Dim connString = "Data Source=" & Path.Combine(mapa, "firma.db")
        ' Creating rad also creates mapa, which must exist before the connection below can create
        ' firma.db inside it.
        Directory.CreateDirectory(Path.Combine(mapa, "rad"))
        Using cnn As New SQLiteConnection(connString)
            cnn.Open()
            ' The schema and two seed rows run as one command, so the seed rows rely on tables the
            ' script has just created. Glavna reads Porezi and Mjere when it is constructed, so
            ' these rows must be in place before ZendaLor is built. Tax ID 1 and unit 'kom' are
            ' what the invoice line and tax row below ask for.
            Call New SQLiteCommand(File.ReadAllText(Path.Combine(bin, "schema.sql")) & ";INSERT INTO Porezi (ID, XMLOznaka, StopaUkupno) VALUES (1, 'S', 25);INSERT INTO Mjere (Naziv, XMLOznaka) VALUES ('kom', 'H87')", cnn).ExecuteNonQuery()
        End Using

        Dim opcije As New Tipovi.OpcijeTvrtka With {.OIB = "12345678903", .NazivTvrtke = "Tvrtka A d.o.o.", .Adresa = "Ilica 12a", .Posta = "10000",
            .Sjediste = "Zagreb", .Mail = "eracun@a.hr", .IBAN = "HR1210010051863000160", .zendaLorTaxSchemeId = "VAT", .zendaLorCountryCode = "HR"}
        Dim lokalno As New Tipovi.OpcijeLokalno With {.ConnectionString = connString, .RadniDirektorij = Path.Combine(mapa, "rad")}

        ' The stand-in's store, with the company's user.
        Environment.SetEnvironmentVariable("ERACUN_KLIJENT_SPREMISTE", Path.Combine(mapa, "spremiste"))
        Directory.CreateDirectory(Path.Combine(mapa, "spremiste"))
        ' The file holds the same two demo values that are passed to ZendaLor below, followed by
        ' the company's OIB.
        File.WriteAllText(Path.Combine(mapa, "spremiste", "korisnici.txt"), "demo demo " & opcije.OIB)

        Dim eRacun As New ZendaLor("demo", "demo", connString, Path.Combine(mapa, "podaci"), Path.Combine(bin, "ERacunKlijent.exe"),
                                   New Baza.Glavna(connString), opcije, New Tipovi.OpcijeOperater, lokalno)
        Dim slanje As New ZendaLorSlanjeRacuna(eRacun, connString)

        Dim racun = slanje.TablicaDokumenti.NewRow
        ' Values are given as text and converted to each column's type on assignment. The totals
        ' agree: 30 without tax plus 7.5 tax (25 % of 30) gives 37.5.
        For Each par In {("IDDokument", "1"), ("Vrsta", "1"), ("NAZIV_SENDER", opcije.NazivTvrtke), ("OIB_SENDER", opcije.OIB), ("MAIL_SENDER", opcije.Mail),
                         ("NAZIV_PRIMATELJ", "Kupac d.o.o."), ("OIB_PRIMATELJ", "98765432106"), ("MAIL_PRIMATELJ", "eracun@kupac.hr"), ("BROJ_RACUNA", "1-1-1"),
                         ("DATUM_RACUNA", Now.ToString("yyyy-MM-dd")), ("VRIJEME_RACUNA", Now.ToString("HH:mm:ss")), ("VALUTA", "EUR"), ("MODEL", "HR01"),
                         ("POZIV_NA_BROJ", "1-2026"), ("IZNOS_BEZ_POREZA", "30"), ("IZNOS_POREZA", "7.5"), ("IZNOS_UKUPNO", "37.5")}
            racun(par.Item1) = par.Item2
        Next
        racun("FULL_FILE_NAME") = Path.Combine(mapa, "1-1-1.pdf")
        ' The file must exist when the invoice is sent, because its bytes are read and embedded as
        ' the document's first attachment.
        File.WriteAllText(racun("FULL_FILE_NAME").ToString, "%PDF-1.4 račun 1-1-1")
        slanje.TablicaDokumenti.Rows.Add(racun)

        Dim linija = slanje.TablicaArtikli.NewRow
        eRacun.EDokumentPopuniPorez(linija, 1)
        eRacun.EDokumentPopuniMjeru(linija, "kom")
        ' Three pieces at 10 give 30, and 25 % tax on 30 gives 7.5. These are the same amounts as
        ' in the document row and the tax row.
        For Each par In {("IDDokument", "1"), ("RBR", "1"), ("Naziv", "Olovka"), ("GTIN", "OL-1"), ("Cijena", "10"), ("InvoicedQuantity", "3"),
                         ("LineExtensionAmount", "30"), ("TaxableAmount", "30"), ("TaxAmount", "7.5")}
            linija(par.Item1) = par.Item2
        Next
        slanje.TablicaArtikli.Rows.Add(linija)
        Dim porez = slanje.TablicaPorezi.NewRow
        eRacun.EDokumentPopuniPorez(porez, 1)
        porez("IDDokument") = 1 : porez("OPOREZIV_PROMET") = 30 : porez("POREZ_UKUPNO") = 7.5
        slanje.TablicaPorezi.Rows.Add(porez)

        Dim xml As String = Nothing
        ' VB evaluates the concatenation left to right, so the invoice is sent before
        ' TrenutniElectronicID and xml are read. xml.Length relies on the call having filled xml.
        Console.WriteLine("Poslano: " & slanje.SaljiXMLInvoice(racun, 1, xml) & ", ElectronicID " & slanje.TrenutniElectronicID & ", XML " & xml.Length & " znakova")

        Dim statusi As Xml.XmlDocument = Nothing
        ' statusi is filled by this call and then handed to ObradiAzuriranjeDokumenata. Popuni
        ' then reloads the document list that is printed.
        eRacun.AzurirajDokumente(opcije.OIB, statusi)
        eRacun.ObradiAzuriranjeDokumenata(statusi)
        eRacun.Popuni()
        Console.WriteLine("Dokumenti tvrtke " & opcije.NazivTvrtke & ":")
        For Each redak As DataRow In eRacun.TablicaDokumenti.Rows
            Console.WriteLine("  {0} {1} {2} -> {3} ({4}), status {5}, datoteka {6}", redak("ElectronicID"), eRacun.DajVrstaDokumentString(CInt(redak("VrstaDokumenta"))),
                              redak("BROJ_RACUNA"), redak("KolonaNaziv"), redak("KolonaOIB"), redak("StatusDokumenta"), redak("FILE_NAME"))
        Next
    End Sub
End Module
