Imports Xunit

Public Class ERacunEkstenzijaTests
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so every test works on its own fresh
    ''' TestBaza.
    ''' </summary>
    Private ReadOnly baza As New TestBaza

    <Fact>
    Public Sub SavesReplacesReadsBackAndClears()
        ' The second and third arguments together form the key, so kind 2 with the same ID 7 reads
        ' nothing; DatumImaValue must be True for Datum to be stored.
        Dim ekstenzija As New ERacunEkstenzija(baza.ConnString, 1, 7) With {
            .ReferencaNarudzbenica = "NAR-1", .ReferencaOtpremnica = "OTP-2", .ReferencaProjekt = "PRJ-3",
            .DeliveryID = "3859000000004", .DeliveryCity = "Split", .DeliveryAdress = "Riva 1", .SifraFina = "F-9",
            .Datum = New Date(2026, 11, 2), .DatumImaValue = True}
        Assert.True(ekstenzija.Spremi())
        ekstenzija.ReferencaNarudzbenica = "NAR-1b"
        ' Saving again under the same key is expected to replace the row, so the count stays at
        ' one.
        Assert.True(ekstenzija.Spremi())
        Assert.Equal(1L, baza.Izvrsi("SELECT COUNT(*) FROM ZendaLorDodatno WHERE IDDokument = 7"))

        Dim procitana As New ERacunEkstenzija(baza.ConnString, 1, 7)
        Assert.Equal({"NAR-1b", "OTP-2", "PRJ-3", "Split", "Riva 1", "F-9"}, {procitana.ReferencaNarudzbenica, procitana.ReferencaOtpremnica, procitana.ReferencaProjekt, procitana.DeliveryCity, procitana.DeliveryAdress, procitana.SifraFina})
        Assert.Equal(New Date(2026, 11, 2), procitana.Datum)
        ' Another kind of document with the same ID has no data of its own.
        Assert.Null(New ERacunEkstenzija(baza.ConnString, 2, 7).ReferencaNarudzbenica)

        Dim tablica As New DataTable
        For Each stupac In {"RefNarudzbenica", "RefOtpremnica", "RefPonuda", "RefUgovor", "RefPrimka", "RefProjekt", "RefKupac", "RefDatum", "SifraFina", "DeliveryID", "DeliveryCity", "DeliveryAdress"}
            tablica.Columns.Add(stupac)
        Next
        Dim redak = tablica.Rows.Add("NAR-5")
        ' When given a DataRow, the object takes its values from that row, not from the database,
        ' so it reads NAR-5 even though NAR-1b is saved.
        Dim vezana As New ERacunEkstenzija(baza.ConnString, 1, 7, redak)
        Assert.Equal("NAR-5", vezana.ReferencaNarudzbenica)
        ' Popuni is expected to copy the stored values over the row's values. Spremi then writes
        ' changes into the row and leaves RefDatum as DBNull.
        vezana.Popuni()
        Assert.Equal({"NAR-1b", "Split"}, {redak("RefNarudzbenica"), redak("DeliveryCity")})
        vezana.ReferencaPonuda = "PON-4"
        vezana.Spremi()
        Assert.Equal("PON-4", redak("RefPonuda"))
        Assert.Equal(DBNull.Value, redak("RefDatum"))

        ' After Cisti and Spremi, the references and delivery fields read back as empty strings,
        ' SifraFina keeps its value and RefDatum becomes NULL in the table.
        vezana.Cisti()
        vezana.Spremi()
        Dim ociscena As New ERacunEkstenzija(baza.ConnString, 1, 7)
        Assert.Equal({"", "", "", "F-9"}, {ociscena.ReferencaNarudzbenica, ociscena.ReferencaPonuda, ociscena.DeliveryCity, ociscena.SifraFina})
        Assert.Equal(DBNull.Value, baza.Izvrsi("SELECT RefDatum FROM ZendaLorDodatno WHERE IDDokument = 7"))
    End Sub
End Class
