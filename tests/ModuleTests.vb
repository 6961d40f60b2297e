Imports Xunit

Public Class ModuleTests
    <Fact>
    Public Sub SchemaLoadsIntoGlavna()
        Dim baza As New TestBaza
        baza.Izvrsi("INSERT INTO Partneri (Naziv, OIB) VALUES ('P', '1')")
        Dim glavna As New Baza.Glavna(baza.ConnString)
        Assert.Equal("1", glavna.DajParametarPartneri("Naziv", "P", "ID"))
    End Sub
End Class
