Imports System.IO
Imports System.Data.SQLite

' The library keeps its options and lookup tables in Module1, shared by the whole process, so
' the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A company for one test: its own folder, a database made from the shipped schema, and the
''' options the library reads.
''' </summary>
Public Class TestBaza
    Public ReadOnly Folder As String
    Public ReadOnly ConnString As String
    Public ReadOnly OpcijeTvrtka As New Tipovi.OpcijeTvrtka
    Public ReadOnly OpcijeLokalno As New Tipovi.OpcijeLokalno

    Public Sub New(Optional oib As String = "12345678903", Optional naziv As String = "Tvrtka A d.o.o.")
        Folder = Path.Combine(Path.GetTempPath(), "evlaRo-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        ConnString = "Data Source=" & Path.Combine(Folder, "firma.db")
        Izvrsi(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        With OpcijeTvrtka
            .OIB = oib
            .NazivTvrtke = naziv
            .Adresa = "Ilica 12a"
            .Posta = "10000"
            .Sjediste = "Zagreb"
            .Mail = "racuni@" & oib & ".hr"
            .OdgovornaOsoba = "Ana Anić"
            .IBAN = "HR12 1001 0051 8630 0016 0"
            .zendaLorTaxSchemeId = "VAT"
            .zendaLorCountryCode = "HR"
            .zendaLorEANArtikliKolona = "Sifra"
        End With
        OpcijeLokalno.ConnectionString = ConnString
        OpcijeLokalno.RadniDirektorij = Path.Combine(Folder, "rad")
    End Sub

    ''' <summary>
    ''' Runs SQL with values as @p0, @p1 and onward; returns the first column of the first row.
    ''' </summary>
    Public Function Izvrsi(sql As String, ParamArray vrijednosti As Object()) As Object
        Using cnn As New SQLiteConnection(ConnString)
            cnn.Open()
            Dim command As New SQLiteCommand(sql, cnn)
            For Ind As Integer = 0 To vrijednosti.Length - 1
                command.Parameters.AddWithValue("@p" & Ind, vrijednosti(Ind))
            Next
            Return command.ExecuteScalar
        End Using
    End Function
End Class
