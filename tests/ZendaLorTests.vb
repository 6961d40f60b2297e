Imports System.IO
Imports Xunit

Public Class ZendaLorTests
    Private ReadOnly baza As New TestBaza
    ''' <summary>
    ''' The podaci folder is not created here; building a ZendaLor creates it with its IN and OUT
    ''' subfolders.
    ''' </summary>
    Private ReadOnly podaci As String = Path.Combine(baza.Folder, "podaci")

    Private Function Otvori() As ZendaLor
        ' Each call builds a new ZendaLor, and that already fills TablicaDokumenti without a call
        ' to Popuni.
        Return New ZendaLor("korisnik", "lozinka", baza.ConnString, podaci, "", New Baza.Glavna(baza.ConnString), baza.OpcijeTvrtka, New Tipovi.OpcijeOperater, baza.OpcijeLokalno)
    End Function

    ''' <summary>
    ''' A negative vrsta marks a received document. Then the partner is the sender with OIB '111'
    ''' plus the id, and IDDokument is -1. Otherwise the company is the sender, IDDokument is 7 and
    ''' the receiver's OIB is '222' plus the id. The function returns the new rowid.
    ''' </summary>
    Private Function Dokument(vrsta As Integer, status As Integer, electronicID As String, partner As String, obrada As Date) As Long
        Dim poslan As Boolean = vrsta > -1
        Return CLng(baza.Izvrsi("INSERT INTO ZendaLor (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Iznos, Valuta) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 'r.pdf', @p10, @p11, @p12, 125.5, 'EUR');SELECT last_insert_rowid()",
            If(poslan, 7, -1), vrsta, If(poslan, "Tvrtka A d.o.o.", partner), If(poslan, "12345678903", "111" & electronicID), "a@a.hr",
            If(poslan, partner, "Tvrtka A d.o.o."), If(poslan, "222" & electronicID, "12345678903"), partner & "@p.hr", "R-" & electronicID, New Date(2026, 12, 1, 9, 30, 0), electronicID, status, obrada))
    End Function

    <Fact>
    Public Sub OpensTheCompanyAndFiltersItsDocuments()
        ' Document 501 is sent, 502 is received, and 503 is sent but was processed a year ago.
        Dokument(1, 30, "501", "Kupac Jedan", Now)
        Dim idPrimljen = Dokument(-2, 40, "502", "Dobavljač Dva", Now)
        Dokument(1, 30, "503", "Kupac Tri", Now.AddYears(-1))

        Dim z = Otvori()
        Assert.True(Directory.Exists(Path.Combine(podaci, "IN")) AndAlso Directory.Exists(Path.Combine(podaci, "OUT")))
        ' The default view holds 501 and 502 in both directions; 503 is left out by its date.
        Assert.Equal(2, z.TablicaDokumenti.Rows.Count)
        Dim primljen = z.TablicaDokumenti.Select("ElectronicID = '502'")(0)
        ' For a received document, the name and OIB columns show the sender. The document date is
        ' split into a date string and a time string.
        Assert.Equal("Dobavljač Dva", primljen("KolonaNaziv"))
        Assert.Equal("111502", primljen("KolonaOIB"))
        Assert.Equal("2026-12-01", primljen("DATUM_RACUNA"))
        Assert.Equal("09:30:00", primljen("VRIJEME_RACUNA"))
        Assert.Equal(125.5D, primljen("Iznos"))
        Assert.Equal("EUR", primljen("Valuta"))

        z.FilterPrimatelj = "Jedan"
        z.Popuni()
        Assert.Equal("501", z.TablicaDokumenti.Rows(0)("ElectronicID"))
        Assert.Equal(1, z.TablicaDokumenti.Rows.Count)
        z.CistiFilter()
        z.FilterStatusDokumenta = 40
        z.Popuni()
        Assert.Equal("502", z.TablicaDokumenti.Rows(0)("ElectronicID"))
        ' A status filter of -1 turns status filtering off. VrstaPregled 0 then keeps only sent
        ' documents, and -1 keeps every type.
        z.FilterStatusDokumenta = -1
        z.VrstaPregled = 0
        z.DatumOd = Now.AddYears(-2)
        z.Popuni()
        Assert.Equal(2, z.TablicaDokumenti.Rows.Count)
        Assert.Empty(z.TablicaDokumenti.Select("VrstaDokumenta < 0"))
        z.VrstaPregled = -1
        z.Popuni()
        Assert.Equal(3, z.TablicaDokumenti.Rows.Count)

        ' The change is made in the database behind the object. Popuni with an ID or an
        ' ElectronicID reloads only that row, so 501 still shows 30 until it is reloaded itself.
        baza.Izvrsi("UPDATE ZendaLor SET StatusDokumenta = 45, Privitci = 'p.pdf'")
        z.Popuni(CInt(idPrimljen))
        Assert.Equal(45, Redak(z, "502")("StatusDokumenta"))
        Assert.Equal(30, Redak(z, "501")("StatusDokumenta"))
        z.Popuni("501")
        Assert.Equal(45, Redak(z, "501")("StatusDokumenta"))
    End Sub

    Private Shared Function Redak(z As ZendaLor, electronicID As String) As DataRow
        Return z.TablicaDokumenti.Select("ElectronicID = '" & electronicID & "'")(0)
    End Function

    <Fact>
    Public Sub PreparesLinesAndPartnerForSending()
        ' Tax 1 is standard at 25%. Tax 3 is exempt with a reason, tax 4 is O with no reason, and
        ' tax 5 has no XML code.
        baza.Izvrsi("INSERT INTO Porezi (ID, XMLOznaka, StopaUkupno, XMLReason) VALUES (1, 'S', 25, NULL), (3, 'E', 0, 'Oslobođeno po čl. 39'), (4, 'O', 0, NULL), (5, '', 5, NULL)")
        baza.Izvrsi("INSERT INTO Mjere (ID, Naziv, XMLOznaka) VALUES (1, 'kg', 'KGM'), (2, 'sat', '')")
        baza.Izvrsi("INSERT INTO Partneri (Naziv, Adresa, Mjesto, Posta, OIB, Mail, EracunMail) VALUES ('P', 'Ilica 1', 'Zagreb', '10000', '98765432106', '', 'e@p.hr')")
        Dim z = Otvori()
        Dim slanje As New ZendaLorSlanjeRacuna(z, baza.ConnString)
        Dim linija = slanje.TablicaArtikli.NewRow

        Assert.True(z.EDokumentPopuniPorez(linija, 1))
        Assert.Equal({"S", "25", "PDV", "VAT", "StandardRated"}, {linija("CategoryID"), linija("POREZ_STOPA").ToString, linija("CategoryName"), linija("SchemeName"), linija("SchemeTaxTypeCode")})
        Assert.True(z.EDokumentPopuniPorez(linija, 3))
        Assert.Equal("Oslobođeno po čl. 39", linija("XMLReason"))
        ' An O or E tax needs its reason; a tax without an XML code or an unknown one is refused.
        Assert.False(z.EDokumentPopuniPorez(linija, 4))
        Assert.False(z.EDokumentPopuniPorez(linija, 5))
        Assert.False(z.EDokumentPopuniPorez(linija, 99))
        Assert.True(z.EAvansDokumentPopuniPorez(linija, 3, True))
        Assert.False(z.EAvansDokumentPopuniPorez(linija, 4, True))

        ' A unit with its own XML code uses that code; a unit with an empty code falls back to
        ' H87.
        z.EDokumentPopuniMjeru(linija, "kg")
        Assert.Equal("KGM", linija("unitCode"))
        z.EDokumentPopuniMjeru(linija, "sat")
        Assert.Equal("H87", linija("unitCode"))

        Dim ispis As New DataTable
        ispis.Columns.Add("artikal") : ispis.Columns.Add("Sifra")
        ' The GTIN is taken from Sifra when artikal is '0' and left empty when it is '2'.
        z.EDokumentPopuniGTIN(linija, ispis.Rows.Add("0", "OL-1"))
        Assert.Equal("OL-1", linija("GTIN"))
        z.EDokumentPopuniGTIN(linija, ispis.Rows.Add("2", "OL-1"))
        Assert.Equal("", linija("GTIN"))

        ' An empty Mail is accepted. Clearing either EracunMail or Posta makes the partner fail
        ' the check.
        Dim partner = kGlavna.TablaPartneri.Rows(0)
        Assert.True(z.ProvijeraZendaLorPartner(partner))
        partner("EracunMail") = ""
        Assert.False(z.ProvijeraZendaLorPartner(partner))
        partner("EracunMail") = "e@p.hr" : partner("Posta") = ""
        Assert.False(z.ProvijeraZendaLorPartner(partner))

        Dokument(1, 30, "601", "P", Now)
        ' ImaElectronicId looks in the database, so it finds 601, which was just inserted, without
        ' a reload.
        Assert.True(z.ImaElectronicId("601"))
        Assert.False(z.ImaElectronicId("602"))
        Dim poslani = z.TablicaDokumenti.NewRow
        poslani("ElectronicID") = "601"
        Assert.False(z.ProvijeraZendaLorMozeStatus(poslani))
        Assert.Equal("Izlazni račun", z.DajVrstaDokumentString(1))

        Dim pdf = Path.Combine(baza.Folder, "racun.pdf")
        File.WriteAllText(pdf, "x")
        ' The name gets the first free '(n)' suffix, so it becomes (2) once (1) exists.
        Assert.Equal("racun(1).pdf", Path.GetFileName(z.provjeriFIleName(pdf)))
        File.WriteAllText(Path.Combine(baza.Folder, "racun(1).pdf"), "x")
        Assert.Equal("racun(2).pdf", Path.GetFileName(z.provjeriFIleName(pdf)))
    End Sub

    <Fact>
    Public Sub PopuniDodatnoCopiesTheExtraDataIntoRows()
        Dim z = Otvori()
        ' The extra data is saved for document 7 of type 1, the same pair the rows below carry.
        Dim ekstenzija As New ERacunEkstenzija(baza.ConnString, 1, 7) With {.ReferencaNarudzbenica = "NAR-1", .SifraFina = "F-9", .DeliveryCity = "Split"}
        ekstenzija.Spremi()

        Dim dokument As New DataTable
        For Each stupac In {"IDDokument", "VrstaDokumenta", "RefNarudzbenica", "SifraFina"}
            dokument.Columns.Add(stupac)
        Next
        Dim redak = dokument.Rows.Add(7, 1)
        ' This table has no DeliveryCity column, and the call still fills the two columns it does
        ' have.
        z.PopuniDodatno(redak)
        Assert.Equal({"NAR-1", "F-9"}, {redak("RefNarudzbenica"), redak("SifraFina")})

        Dim slanje As New ZendaLorSlanjeRacuna(z, baza.ConnString)
        Dim racun = slanje.TablicaDokumenti.NewRow
        racun("IDDokument") = 7 : racun("Vrsta") = "1"
        slanje.TablicaDokumenti.Rows.Add(racun)
        Dim drugi = slanje.TablicaDokumenti.Rows.Add(New Object() {8})
        drugi("Vrsta") = "1"
        ' Every row of type 1 is filled from its saved extra data. Document 8 has none, so its
        ' columns stay DBNull.
        slanje.PopuniDodatno(1)
        Assert.Equal({"NAR-1", "F-9", "Split"}, {racun("RefNarudzbenica"), racun("SifraFina"), racun("DeliveryCity")})
        Assert.Equal(DBNull.Value, drugi("RefNarudzbenica"))
    End Sub
End Class
