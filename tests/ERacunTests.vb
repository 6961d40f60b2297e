Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' Two companies, A and B, exchange e-invoices through the client stand-in (stubs/ERacunKlijent),
''' which keeps its documents and users in a store of this test's own.
''' </summary>
Public Class ERacunTests
    Private Const OibA As String = "12345678903"
    Private Const OibB As String = "98765432106"
    Private ReadOnly A As Firma
    Private ReadOnly B As Firma

    Public Sub New()
        ' Each test instance gets a new store folder named with a GUID, so tests never see each
        ' other's documents or users.
        Dim spremiste = Path.Combine(Path.GetTempPath(), "evlaRo-spremiste-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(spremiste)
        ' Each line pairs a company's user and password with its OIB; B's line has several spaces
        ' between its fields.
        File.WriteAllLines(Path.Combine(spremiste, "korisnici.txt"), {"korisnikA lozinkaA " & OibA, "korisnikB   lozinkaB " & OibB})
        ' The environment variable is process-wide, so A's and B's clients share the one store,
        ' which is how what A sends becomes what B downloads.
        Environment.SetEnvironmentVariable("ERACUN_KLIJENT_SPREMISTE", spremiste)
        A = New Firma(OibA, "Tvrtka A d.o.o.", "korisnikA", "lozinkaA",
                      "INSERT INTO Porezi (ID, XMLOznaka, StopaUkupno) VALUES (1, 'S', 25), (2, 'S', 13)",
                      "INSERT INTO Mjere (ID, Naziv, XMLOznaka) VALUES (1, 'kom', 'H87'), (2, 'm', 'MTR'), (3, 'sat', 'HUR')")
        ' B numbers its taxes and measures the other way round from A (its 13 % rate is ID 1 and
        ' MTR is ID 1) and knows only the articles V8 and K1, so a received invoice must be mapped
        ' onto B's own IDs by rate and unit code.
        B = New Firma(OibB, "Tvrtka B d.o.o.", "korisnikB", "lozinkaB",
                      "INSERT INTO Porezi (ID, XMLOznaka, StopaUkupno) VALUES (1, 'S', 13), (2, 'S', 25)",
                      "INSERT INTO Mjere (ID, Naziv, XMLOznaka) VALUES (1, 'Metar', 'MTR'), (2, 'Komad', 'H87'), (3, 'Sat', 'HUR')",
                      "INSERT INTO Artikli (ID, Sifra, IDMjera, IDGrupa, IDPorez, IDSkladiste, Cijena, MaloprodajnaCijena) VALUES (5, 'V8', 2, 4, 2, 1, 3, 3.75), (6, 'K1', 1, 4, 2, 1, 6, 7.5)")
    End Sub

    ''' <summary>
    ''' A company with its database, working folder, data folder and open document list; Aktiviraj
    ''' makes it the one acting, as the program does when it switches company.
    ''' </summary>
    Private Class Firma
        Public ReadOnly Db As TestBaza
        Public ReadOnly Podaci As String
        Public ReadOnly Z As ZendaLor
        Private ReadOnly tablice As Baza.Glavna

        ''' <summary>
        ''' Every SQL statement runs against the new company database before the working folder and
        ''' ZendaLor are set up.
        ''' </summary>
        Public Sub New(oib As String, naziv As String, korisnik As String, lozinka As String, ParamArray sql As String())
            Db = New TestBaza(oib, naziv)
            For Each naredba In sql
                Db.Izvrsi(naredba)
            Next
            ' Sending writes invoice.xml into this working directory, so the directory has to
            ' exist first.
            Directory.CreateDirectory(Db.OpcijeLokalno.RadniDirektorij)
            Podaci = Path.Combine(Db.Folder, "podaci")
            tablice = New Baza.Glavna(Db.ConnString)
            Z = New ZendaLor(korisnik, lozinka, Db.ConnString, Podaci, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ERacunKlijent.exe"), tablice, Db.OpcijeTvrtka, New Tipovi.OpcijeOperater, Db.OpcijeLokalno)
        End Sub

        ''' <summary>
        ''' kGlavna and the two option globals are shared, so any step that acts as one company must
        ''' call this first. The helpers below do so, and later reads of kGlavna see whichever
        ''' company was activated last.
        ''' </summary>
        Public Sub Aktiviraj()
            kGlavna = tablice
            kOpcijeTvrtka = Db.OpcijeTvrtka
            kOpcijeLokalno = Db.OpcijeLokalno
        End Sub

        Public Function Datoteka(ime As String, sadrzaj As String) As String
            Dim put = Path.Combine(Db.Folder, ime)
            File.WriteAllText(put, sadrzaj)
            Return put
        End Function

        ''' <summary>
        ''' Single throws unless exactly one document row has this ElectronicID.
        ''' </summary>
        Public Function Redak(electronicID As String) As DataRow
            Return Z.TablicaDokumenti.Select("ElectronicID = '" & electronicID & "'").Single
        End Function
    End Class

    ''' <summary>
    ''' parovi holds name, value, name, value and so on, so its length must be even.
    ''' </summary>
    Private Shared Function Postavi(redak As DataRow, ParamArray parovi As Object()) As DataRow
        For Ind = 0 To parovi.Length - 1 Step 2
            redak(CStr(parovi(Ind))) = parovi(Ind + 1)
        Next
        Return redak
    End Function

    ''' <summary>
    ''' Invoice R-7-1 from A to B as the invoicing program prepares it: three lines, one with a 10 %
    ''' discount, at 25 % and 13 %, with its PDF and one attachment.
    ''' </summary>
    Private Function RacunZaB(slanje As ZendaLorSlanjeRacuna) As DataRow
        ' The invoice is built as A, so A has to be the active company before the fill helpers
        ' run.
        A.Aktiviraj()
        Dim ispis As New DataTable
        ispis.Columns.Add("artikal") : ispis.Columns.Add("Sifra")
        For Each l In {New With {.Rbr = 1, .Sifra = "V8", .Naziv = "Vijak M8", .Mjera = "kom", .Porez = 1, .Kolicina = 10D, .Cijena = 2D, .Popust = 2D},
                       New With {.Rbr = 2, .Sifra = "K1", .Naziv = "Kabel", .Mjera = "m", .Porez = 1, .Kolicina = 4D, .Cijena = 5D, .Popust = 0D},
                       New With {.Rbr = 3, .Sifra = "USL", .Naziv = "Montaža", .Mjera = "sat", .Porez = 2, .Kolicina = 2D, .Cijena = 50D, .Popust = 0D}}
            Dim linija = slanje.TablicaArtikli.NewRow
            ' Filling the tax puts the rate into POREZ_STOPA, which is used for TaxAmount below;
            ' for A, tax 1 is 25 % and tax 2 is 13 %.
            Assert.True(A.Z.EDokumentPopuniPorez(linija, l.Porez))
            A.Z.EDokumentPopuniMjeru(linija, l.Mjera)
            A.Z.EDokumentPopuniGTIN(linija, ispis.Rows.Add("0", l.Sifra))
            ' The base is quantity times price less the discount: 10 × 2 − 2 = 18 for V8, 20 for
            ' the cable and 100 for the service. The V8 discount factor is 2 / 20 = 0.1 and its
            ' tax is 18 × 25 / 100 = 4.5.
            Dim osnovica = l.Kolicina * l.Cijena - l.Popust
            slanje.TablicaArtikli.Rows.Add(Postavi(linija, "IDDokument", 7, "RBR", l.Rbr, "TBP", l.Porez, "Naziv", l.Naziv, "Cijena", l.Cijena, "InvoicedQuantity", l.Kolicina,
                "AllowanceChargeAmount", l.Popust, "MultiplierFactorNumeric", l.Popust / (l.Kolicina * l.Cijena), "LineExtensionAmount", osnovica, "TaxableAmount", osnovica,
                "TaxAmount", Math.Round(osnovica * CDec(linija("POREZ_STOPA")) / 100, 2)))
        Next
        ' These are the line bases summed per rate: 18 + 20 = 38 at 25 % gives 9.5 tax, and 100 at
        ' 13 % gives 13. The document totals are therefore 138, 22.5 and 160.5.
        For Each p In {New With {.Porez = 1, .Osnovica = 38D, .Iznos = 9.5D}, New With {.Porez = 2, .Osnovica = 100D, .Iznos = 13D}}
            Dim porez = slanje.TablicaPorezi.NewRow
            A.Z.EDokumentPopuniPorez(porez, p.Porez)
            slanje.TablicaPorezi.Rows.Add(Postavi(porez, "IDDokument", 7, "TBP", p.Porez, "OPOREZIV_PROMET", p.Osnovica, "POREZ_UKUPNO", p.Iznos))
        Next
        ' No StariElectronicID is set, so this is a first send. FULL_FILE_NAME and Privitci hold
        ' full paths to files written in A's folder.
        Dim racun = Postavi(slanje.TablicaDokumenti.NewRow, "IDDokument", 7, "Vrsta", "1", "NAZIV_SENDER", "Tvrtka A d.o.o.", "OIB_SENDER", OibA, "MAIL_SENDER", "eracun@a.hr",
            "NAZIV_PRIMATELJ", "Tvrtka B d.o.o.", "OIB_PRIMATELJ", OibB, "MAIL_PRIMATELJ", "eracun@b.hr", "ADRESA_PRIMATELJ", "Riva 3", "POSTA_PRIMATELJ", "21000",
            "SJEDISTE_PRIMATELJ", "Split", "KONTAKT_PRIMATELJ", "Ivo Ivić", "BROJ_RACUNA", "R-7-1", "DATUM_RACUNA", "2026-03-05", "VRIJEME_RACUNA", "10:30:00",
            "DATUM_PLACANJA", "2026-04-04", "MODEL", "HR01", "POZIV_NA_BROJ", "7-1-2026", "VALUTA", "EUR", "KOMENTAR", "Hvala na suradnji", "RefNarudzbenica", "NAR-55",
            "RefKupac", "K-9", "DeliveryCity", "Split", "IZNOS_BEZ_POREZA", 138D, "IZNOS_POREZA", 22.5D, "IZNOS_UKUPNO", 160.5D,
            "FULL_FILE_NAME", A.Datoteka("R-7-1.pdf", "%PDF-1.4 racun R-7-1"), "Privitci", A.Datoteka("specifikacija.csv", "V8;10"))
        slanje.TablicaDokumenti.Rows.Add(racun)
        Return racun
    End Function

    ''' <summary>
    ''' RacunZaB activates A, so this works whichever company was active before.
    ''' </summary>
    Private Function PosaljiRacun() As String
        Dim slanje As New ZendaLorSlanjeRacuna(A.Z, A.Db.ConnString)
        Dim xml As String = Nothing
        Assert.True(slanje.SaljiXMLInvoice(RacunZaB(slanje), 1, xml))
        Return slanje.TrenutniElectronicID
    End Function

    Private Function PosaljiDokument(ByRef xml As String) As ZendaLorSlanjeRacuna
        A.Aktiviraj()
        Dim slanje As New ZendaLorSlanjeRacuna(A.Z, A.Db.ConnString)
        ' Only the first column is given; the same 12 is passed as the document ID, alongside kind
        ' 8.
        Dim redak = slanje.TablicaDokumenti.Rows.Add(New Object() {12})
        Assert.True(slanje.SaljiGeneralDokument("Tvrtka A d.o.o.", OibA, "eracun@a.hr", "Tvrtka B d.o.o.", OibB, "eracun@b.hr", "U-12", "2026-03-06", "",
            A.Datoteka("U-12.pdf", "%PDF-1.4 ugovor U-12"), "", 12, CInt(redak("RBR")), 8, "", xml))
        Return slanje
    End Function

    ''' <summary>
    ''' Download and processing must run as B and in this order, because processing works on the
    ''' response that the download returns.
    ''' </summary>
    Private Function Preuzmi() As Integer
        B.Aktiviraj()
        Dim odgovor As XmlDocument = Nothing
        B.Z.PreuzmiDokumente(OibB, odgovor)
        B.Z.ObradiPreuzimanjeDokumenata(odgovor)
        Return B.Z.UkupnoPreuzetoDokumenata
    End Function

    <Fact>
    Public Sub SendsAnInvoiceAndResendsIt()
        Dim slanje As New ZendaLorSlanjeRacuna(A.Z, A.Db.ConnString)
        Dim racun = RacunZaB(slanje)
        Dim xml As String = Nothing
        Assert.True(slanje.SaljiXMLInvoice(racun, 1, xml))
        Dim prvi = slanje.TrenutniElectronicID
        ' The XML handed back is the same text that was written to invoice.xml in the working
        ' directory.
        Assert.Equal(File.ReadAllText(Path.Combine(A.Db.OpcijeLokalno.RadniDirektorij, "invoice.xml")), xml)
        Dim poslani As New XmlDocument
        poslani.LoadXml(xml)
        Assert.Equal(3, poslani.GetElementsByTagName("cac:InvoiceLine").Count)
        ' A successful send marks the row with POSLANO = 1 and stores the document with status 10.
        Assert.Equal(1, racun("POSLANO"))
        Assert.Equal({"R-7-1", prvi, "10"}, {A.Redak(prvi)("BROJ_RACUNA"), A.Redak(prvi)("ElectronicID"), A.Redak(prvi)("StatusDokumenta").ToString})
        ' Popuni refills the document list and adds display columns, such as KolonaNaziv for the
        ' other party and FILE_NAME as the bare file name.
        A.Z.Popuni()
        Assert.Equal({"Tvrtka B d.o.o.", "10", "R-7-1.pdf", "2026-03-05"}, {A.Redak(prvi)("KolonaNaziv"), A.Redak(prvi)("StatusDokumenta").ToString, A.Redak(prvi)("FILE_NAME"), A.Redak(prvi)("DATUM_RACUNA")})

        ' Setting StariElectronicID turns the next send into a resend. A new ID is issued and the
        ' old one leaves both the list and the ZendaLor table, so only the new ID remains with
        ' status 10.
        racun("StariElectronicID") = prvi
        Assert.True(slanje.SaljiXMLInvoice(racun, 1, xml))
        Dim drugi = slanje.TrenutniElectronicID
        Assert.NotEqual(prvi, drugi)
        Assert.Equal(drugi, A.Z.TablicaDokumenti.Rows.Cast(Of DataRow).Single()("ElectronicID"))
        Assert.Equal(drugi, A.Db.Izvrsi("SELECT group_concat(ElectronicID) FROM ZendaLor WHERE StatusDokumenta = 10 AND VrstaDokumenta = 1"))
    End Sub

    <Fact>
    Public Sub SendsAGeneralDocument()
        Dim xml As String = Nothing
        Dim slanje = PosaljiDokument(xml)
        Dim id = slanje.TrenutniElectronicID
        Assert.Equal(File.ReadAllText(Path.Combine(A.Db.OpcijeLokalno.RadniDirektorij, "invoice.xml")), xml)
        Assert.Equal(1, slanje.TablicaDokumenti.Rows(0)("POSLANO"))
        ' The stored row keeps the number, kind 8, status 10 and only the PDF's file name; @p0 is
        ' bound to id.
        Assert.Equal("U-12|8|10|U-12.pdf", A.Db.Izvrsi("SELECT BrojDokumenta || '|' || VrstaDokumenta || '|' || StatusDokumenta || '|' || FileName FROM ZendaLor WHERE ElectronicID = @p0", id))
        A.Z.Popuni()
        Assert.Equal({"Tvrtka B d.o.o.", "10"}, {A.Redak(id)("KolonaNaziv"), A.Redak(id)("StatusDokumenta").ToString})
    End Sub

    <Fact>
    Public Sub DownloadsIncomingDocumentsOnce()
        Dim racunID = PosaljiRacun()
        Dim dokumentID = PosaljiDokument(Nothing).TrenutniElectronicID

        ' Both of A's documents reach B in a single download.
        Assert.Equal(2, Preuzmi())
        B.Z.Popuni()
        Dim racun = B.Redak(racunID)
        ' On B's side the invoice is stored with VrstaDokumenta −2 and status 40, and Iznos is the
        ' invoice total of 160.5.
        Assert.Equal({"Tvrtka A d.o.o.", OibA, "eracun@a.hr", "Tvrtka B d.o.o.", OibB, "R-7-1", "2026-03-05", "10:30:00", "160.5", "EUR", "-2", "40"},
                     {racun("NAZIV_SENDER"), racun("OIB_SENDER"), racun("MAIL_SENDER"), racun("NAZIV_PRIMATELJ"), racun("OIB_PRIMATELJ"), racun("BROJ_RACUNA"), racun("DATUM_RACUNA"),
                      racun("VRIJEME_RACUNA"), CDec(racun("Iznos")).ToString(Globalization.CultureInfo.InvariantCulture), racun("Valuta"), racun("VrstaDokumenta").ToString, racun("StatusDokumenta").ToString})
        ' Downloaded files go under Podaci/IN/<ElectronicID>, with attachments in its ATT
        ' subfolder; Privitci keeps only the attachment's file name.
        Dim mapa = Path.Combine(B.Podaci, "IN", racunID)
        Assert.Equal("%PDF-1.4 racun R-7-1", File.ReadAllText(Path.Combine(mapa, racun("FILE_NAME").ToString)))
        Assert.Equal("V8;10", File.ReadAllText(Path.Combine(mapa, "ATT", racun("Privitci").ToString)))
        Assert.Equal("specifikacija.csv", racun("Privitci"))
        Dim dokument = B.Redak(dokumentID)
        ' The document was sent without a time; it arrives at midnight.
        Assert.Equal({"Tvrtka A d.o.o.", OibA, "eracun@b.hr", "U-12", "2026-03-06", "00:00:00"},
                     {dokument("NAZIV_SENDER"), dokument("OIB_SENDER"), dokument("MAIL_PRIMATELJ"), dokument("BROJ_RACUNA"), dokument("DATUM_RACUNA"), dokument("VRIJEME_RACUNA")})
        Assert.Equal("%PDF-1.4 ugovor U-12", File.ReadAllText(Path.Combine(B.Podaci, "IN", dokumentID, "U-12.pdf")))

        ' A second download finds nothing new and adds no rows, so the table still holds two.
        Assert.Equal(0, Preuzmi())
        Assert.Equal(2L, B.Db.Izvrsi("SELECT COUNT(*) FROM ZendaLor"))
        ' DajDatumZadnjegPreuzimanja reloads the time of the last download, which must fall within
        ' the last five minutes.
        B.Z.DajDatumZadnjegPreuzimanja()
        Assert.InRange(B.Z.DatumZadnjePreuzimanje.Value, Now.AddMinutes(-5), Now)
    End Sub

    <Fact>
    Public Sub UpdatesTheStatusOfSentDocuments()
        Dim racunID = PosaljiRacun()
        Dim dokumentID = PosaljiDokument(Nothing).TrenutniElectronicID
        Dim azuriraj = Sub()
                           A.Aktiviraj()
                           Dim odgovor As XmlDocument = Nothing
                           A.Z.AzurirajDokumente(OibA, odgovor)
                           A.Z.ObradiAzuriranjeDokumenata(odgovor)
                       End Sub
        ' Before B downloads, both sent documents update to status 30; after B downloads, both
        ' update to 40.
        azuriraj()
        Assert.Equal("30,30", A.Db.Izvrsi("SELECT group_concat(StatusDokumenta) FROM ZendaLor"))

        Preuzmi()
        azuriraj()
        Assert.Equal("40,40", A.Db.Izvrsi("SELECT group_concat(StatusDokumenta) FROM ZendaLor"))
        Assert.Equal(New Object() {40, 40}, {A.Redak(racunID)("StatusDokumenta"), A.Redak(dokumentID)("StatusDokumenta")})
        ' After the second update TablicaAzurirani holds a single row, 1, 7 and 40, which matches
        ' the invoice's kind, its IDDokument and its new status.
        Assert.Equal(New Object() {1, 7, 40}, A.Z.TablicaAzurirani.Rows.Cast(Of DataRow).Single().ItemArray)
    End Sub

    <Fact>
    Public Sub TurnsADownloadedInvoiceIntoAPurchaseInvoice()
        Dim id = PosaljiRacun()
        Preuzmi()
        Dim xml As New XmlDocument
        ' The download keeps the received UBL as OutgoingInvoice.xml in the document's folder.
        xml.Load(Path.Combine(B.Podaci, "IN", id, "OutgoingInvoice.xml"))
        ' As most invoices, this one has no accounting contact: the mail comes from the supplier party's contact.
        Dim dobavljac = xml.GetElementsByTagName("cac:AccountingSupplierParty")(0)
        dobavljac.RemoveChild(dobavljac("cac:AccountingContact"))

        ' kGlavna belongs to B here because Preuzmi activated B. The call creates a partner, with
        ' a contact row, for the unknown sender from the XML.
        Dim faktura = B.Z.DodajUlazniRacun(xml.DocumentElement, id)
        Dim partner = kGlavna.TablaPartneri.Select("OIB = '" & OibA & "'").Single
        Assert.Equal({"Tvrtka A d.o.o.", "Ilica 12a", "10000", "Zagreb", "racuni@" & OibA & ".hr", "Ana Anić", "HR1210010051863000160"},
                     {partner("Naziv"), partner("Adresa"), partner("Posta"), partner("Mjesto"), partner("Mail"), partner("Kontakt"), partner("IBAN")})
        Assert.Equal(CInt(partner("ID")), faktura.PartnerID)
        Assert.Equal("Ana Anić|racuni@" & OibA & ".hr", B.Db.Izvrsi("SELECT k.Ime || '|' || k.Mail FROM Kontakti k JOIN Partneri p ON p.ID = k.IDPartner WHERE p.OIB = @p0", OibA))
        Assert.Equal({"R-7-1", "HR01", "7-1-2026", id}, {faktura.BrojDobavljaca, faktura.Model, faktura.PozivNaBroj, faktura.ElectronicID})
        ' The purchase date combines the invoice's issue date with its issue time.
        Assert.Equal(New Date(2026, 3, 5, 10, 30, 0), faktura.Datum)

        Dim stupci = {"ID_Artikla", "Sifra", "Mjera", "TBP", "TBPNabava", "Kolicina", "Kupovna", "Skonto", "SkontoPosto", "Iznos", "PorezNabava", "UkupnoNabava", "Ukupno"}
        Dim linije = faktura.TablaArtikli.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", stupci.Select(Function(s) If(TypeOf r(s) Is Decimal, CDec(r(s)).ToString("0.##", Globalization.CultureInfo.InvariantCulture), r(s).ToString))))
        ' V8 maps to article 5 with B's unit 2 (H87) and rate 2 (25 %): 10 × 2 less a 2 discount
        ' (10 %) gives base 18, tax 4.5 and gross 22.5, and Ukupno 30 matches B's price 3 × 10.
        ' The service B lacks gets article 0, an empty TBP, B's 13 % rate 1 and an empty Ukupno.
        Assert.Equal({"5|V8|2|2|2|10|2|2|10|18|4.5|22.5|30", "6|K1|1|2|2|4|5|0|0|20|5|25|24", "0|USL|3||1|2|50|0|0|100|13|113|"}, linije)
        Assert.Equal({138D, 22.5D, 160.5D}, {faktura.Iznos, faktura.Porez, faktura.Sveukupno})
        ' Backslashes are replaced so the expected path compares equal whatever separator is used.
        Assert.Equal(Path.Combine(B.Podaci, "IN", id, "R-7-1.pdf"), faktura.TablicaDatoteke.Rows.Cast(Of DataRow).Single()("Putanja").ToString.Replace("\", "/"))

        ' Now that B knows A, the next invoice from A finds it by OIB.
        Assert.Equal(faktura.PartnerID, B.Z.DodajUlazniRacun(xml.DocumentElement, id).PartnerID)
        Assert.Equal(1L, B.Db.Izvrsi("SELECT COUNT(*) FROM Partneri"))
    End Sub

    <Fact>
    Public Sub AWrongPasswordRaisesTheServicesRefusal()
        A.Aktiviraj()
        ' Only the password is wrong, and both the update call and the download call are expected
        ' to throw a plain Exception carrying the service's refusal text.
        A.Z.ePassword = "kriva"
        Dim odgovor As XmlDocument = Nothing
        For Each poziv As Action In {Sub() A.Z.AzurirajDokumente(OibA, odgovor), Sub() A.Z.PreuzmiDokumente(OibA, odgovor)}
            Dim greska = Assert.Throws(Of Exception)(poziv)
            Assert.Equal("Poslužitelj je odgovorio :" & vbNewLine & "Neispravno korisničko ime, lozinka ili OIB.", greska.Message)
        Next
    End Sub
End Class
