Imports System.Data.SQLite

Namespace Baza

    ''' <summary>
    ''' The program's main lookup tables, read from the database on construction. While Popunjavam
    ''' is False, a partner row added to TablaPartneri is stored in the Partneri table at once and
    ''' gets its new ID.
    ''' </summary>
    Public Class Glavna
        Public Property Popunjavam As Boolean
        Public Property TablaPartneri As DataTable
        Public Property TablaArtikli As DataTable
        Public Property TablaMjere As DataTable
        Public Property TablaPorezi As DataTable
        Private ReadOnly _ConnString As String

        Public Sub New(m_conn_string As String)
            _ConnString = m_conn_string
            Popunjavam = True
            TablaPartneri = Ucitaj("SELECT ID, Naziv, Adresa, Mjesto, Posta, Kontakt, OIB, IBAN, Mail, EracunMail, GDRP, Aktivan FROM Partneri")
            TablaArtikli = Ucitaj("SELECT ID, Sifra, IDMjera, IDGrupa, IDPorez, IDSkladiste, Cijena, MaloprodajnaCijena FROM Artikli")
            TablaMjere = Ucitaj("SELECT ID, Naziv, XMLOznaka FROM Mjere")
            TablaPorezi = Ucitaj("SELECT ID, XMLOznaka, StopaUkupno, XMLReason FROM Porezi")
            AddHandler TablaPartneri.RowChanged, AddressOf TablaPartneri_RowChanged
            Popunjavam = False
        End Sub

        ''' <summary>
        ''' The value of stupacRezultat in the first partner whose stupac equals vrijednost, or
        ''' Nothing when there is none.
        ''' </summary>
        Public Function DajParametarPartneri(stupac As String, vrijednost As String, stupacRezultat As String) As String
            Dim redci() As DataRow = TablaPartneri.Select(stupac & " = '" & vrijednost.Replace("'", "''") & "'")
            If redci.Length = 0 Then Return Nothing
            Return redci(0)(stupacRezultat).ToString
        End Function

        Private Function Ucitaj(sql As String) As DataTable
            Dim tablica As New DataTable
            Using cnn As New SQLiteConnection(_ConnString)
                cnn.Open()
                Using reader As SQLiteDataReader = New SQLiteCommand(sql, cnn).ExecuteReader
                    For Ind As Integer = 0 To reader.FieldCount - 1
                        tablica.Columns.Add(reader.GetName(Ind), reader.GetFieldType(Ind))
                    Next
                    While reader.Read
                        Dim vrijednosti(reader.FieldCount - 1) As Object
                        reader.GetValues(vrijednosti)
                        tablica.Rows.Add(vrijednosti)
                    End While
                End Using
            End Using
            tablica.AcceptChanges()
            Return tablica
        End Function

        Private Sub TablaPartneri_RowChanged(sender As Object, e As DataRowChangeEventArgs)
            If Popunjavam OrElse e.Action <> DataRowAction.Add Then Return
            Dim vrijednosti As New Dictionary(Of String, Object)
            For Each stupac As DataColumn In TablaPartneri.Columns
                If stupac.ColumnName <> "ID" Then vrijednosti.Add(stupac.ColumnName, e.Row(stupac))
            Next
            e.Row("ID") = UpisiRedak(_ConnString, "Partneri", vrijednosti)
        End Sub

        ''' <summary>
        ''' Inserts one row of the named table and returns its new ID.
        ''' </summary>
        Friend Shared Function UpisiRedak(connString As String, tablica As String, vrijednosti As Dictionary(Of String, Object)) As Long
            Using cnn As New SQLiteConnection(connString)
                cnn.Open()
                Dim command As New SQLiteCommand("INSERT INTO " & tablica & " (" & String.Join(", ", vrijednosti.Keys) & ") VALUES (@" & String.Join(", @", vrijednosti.Keys) & ");SELECT last_insert_rowid()", cnn)
                For Each par In vrijednosti
                    command.Parameters.AddWithValue("@" & par.Key, par.Value)
                Next
                Return CLng(command.ExecuteScalar)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' A partner's contacts. A row added to TablicaKontakti (ID, Ime, Mail, Telefon) is stored at
    ''' once for IDPartner, in the database of kOpcijeLokalno.ConnectionString.
    ''' </summary>
    Public Class KlasaKontakti
        Public Property IDPartner As Integer
        Public Property TablicaKontakti As DataTable

        Public Sub New()
            TablicaKontakti = New DataTable("Kontakti")
            With TablicaKontakti.Columns
                .Add("ID", GetType(Long))
                .Add("Ime", GetType(String))
                .Add("Mail", GetType(String))
                .Add("Telefon", GetType(String))
            End With
            AddHandler TablicaKontakti.RowChanged, AddressOf TablicaKontakti_RowChanged
        End Sub

        Private Sub TablicaKontakti_RowChanged(sender As Object, e As DataRowChangeEventArgs)
            If e.Action <> DataRowAction.Add Then Return
            e.Row("ID") = Glavna.UpisiRedak(kOpcijeLokalno.ConnectionString, "Kontakti", New Dictionary(Of String, Object) From {
                {"IDPartner", IDPartner}, {"Ime", e.Row("Ime")}, {"Mail", e.Row("Mail")}, {"Telefon", e.Row("Telefon")}})
        End Sub
    End Class

    ''' <summary>
    ''' A purchase invoice being made from an incoming e-invoice. While Mjenjam is False, every
    ''' change of a line recalculates the totals.
    ''' </summary>
    Public Class NovaUFaktura
        Public Property Datum As Date
        Public Property Model As String
        Public Property PozivNaBroj As String
        Public Property PartnerID As Integer
        Public Property BrojDobavljaca As String
        Public Property ElectronicID As String
        Public Property Mjenjam As Boolean
        ''' <summary>
        ''' The invoice's files: ID, name and path.
        ''' </summary>
        Public Property TablicaDatoteke As DataTable
        Public Property TablaArtikli As DataTable
        ''' <summary>
        ''' The totals of the lines: without tax, the tax, and with tax.
        ''' </summary>
        Public Property Iznos As Decimal
        Public Property Porez As Decimal
        Public Property Sveukupno As Decimal

        Public Sub New()
            TablicaDatoteke = New DataTable("Datoteke")
            With TablicaDatoteke.Columns
                .Add("ID", GetType(Integer))
                .Add("Naziv", GetType(String))
                .Add("Putanja", GetType(String))
            End With

            TablaArtikli = New DataTable("Artikli")
            With TablaArtikli.Columns
                .Add("rbr", GetType(Integer)).AutoIncrement = True
                .Add("ID_Artikla", GetType(Integer))
                .Add("Sifra", GetType(String))
                .Add("Naziv", GetType(String))
                .Add("Dodatno", GetType(String))
                .Add("Mjera", GetType(Integer))
                .Add("Grupa", GetType(Integer))
                .Add("TBP", GetType(Integer))
                .Add("TBPNabava", GetType(Integer))
                .Add("IDSkladiste", GetType(Integer))
                For Each stupac As String In {"Kolicina", "Cijena", "MaloprodajnaCijena", "Kupovna", "KupovnaUkupno", "Rabat", "RabatPosto", "RabatUkupno", "Ovisni", "IznosSkonto", "Skonto", "SkontoPosto", "Iznos", "nabCijena", "PorezNabava", "PorezStopaNabava", "UkupnoNabava", "Ukupno"}
                    .Add(stupac, GetType(Decimal))
                Next
                ' A line without a tax total has no tax.
                .Item("PorezNabava").DefaultValue = 0D
            End With
            AddHandler TablaArtikli.RowChanged, Sub() If Not Mjenjam Then TablaArtikliCalculate()
            AddHandler TablaArtikli.RowDeleted, Sub() If Not Mjenjam Then TablaArtikliCalculate()
        End Sub

        ''' <summary>
        ''' Sums the lines into Iznos, Porez and Sveukupno.
        ''' </summary>
        Public Sub TablaArtikliCalculate()
            Iznos = 0 : Porez = 0 : Sveukupno = 0
            For Each redak As DataRow In TablaArtikli.Rows
                If redak.RowState = DataRowState.Deleted Then Continue For
                Iznos += CDec(redak("Iznos"))
                Porez += CDec(redak("PorezNabava"))
                Sveukupno += CDec(redak("UkupnoNabava"))
            Next
        End Sub
    End Class

End Namespace
