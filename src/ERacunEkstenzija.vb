' Holds the extra reference data for one document: seven reference strings, a code, delivery
' details and an optional date. The document is identified by the pair IDDokument and
' VrstaDokument. Values are loaded from and saved to the ZendaLorDodatno table in SQLite, or taken
' from a supplied DataRow, and a successful save writes them back into that row. Most property
' setters raise PropertyChanged, so bound controls follow every load or clear. Whether the date is
' stored depends on the DatumImaValue flag, not on Datum, and both queries match on the ID pair,
' so it must be set before Popuni or Spremi.
Imports System.Data.SQLite
Imports System.ComponentModel

Public Class ERacunEkstenzija
    Implements INotifyPropertyChanged
#Region "Declarations"
    Private _ConnString As String
    ''' <summary>
    ''' -1 means no document; the constructor reads the database only when both this and
    ''' _VrstaDokument are above -1.
    ''' </summary>
    Private _IDDokument As Integer = -1
    Private _redak As DataRow
    Private _SifraFina As String
    Private _VrstaDokument As Integer = -1
    Private _ReferencaNarudzbenica As String
    Private _ReferencaOtpremnica As String
    Private _ReferencaPonuda As String
    Private _ReferencaUgovor As String
    Private _ReferencaPrimka As String
    Private _ReferencaKupac As String
    Private _ReferencaProjekt As String
    Private _DeliveryID As String
    Private _DeliveryCity As String
    Private _DeliveryAdress As String
    ''' <summary>
    ''' Starts at the current time, but loading overwrites it, and it is written out only while
    ''' DatumImaValue is True.
    ''' </summary>
    Private _Datum As Date = Now
    ''' <summary>
    ''' Gate for Datum: Spremi and SpremiDataRow store Datum only when this is True; otherwise they
    ''' store DBNull.
    ''' </summary>
    Private _DatumImaValue = False

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Chooses one source: a supplied row wins, otherwise the database is read when both IDs are
    ''' valid. For example, New(cs, 3, 15) loads the record with VrstaDokument 3 and IDDokument 15,
    ''' while New(cs, 3, -1) loads nothing and leaves every string Nothing.
    ''' </summary>
    Public Sub New(ByVal m_conn_string As String, ByVal m_vrsta_dokument As Integer, ByVal m_id_dokument As Integer, Optional m_redak As DataRow = Nothing)
        _ConnString = m_conn_string
        _VrstaDokument = m_vrsta_dokument
        IDDokument = m_id_dokument
        _redak = m_redak
        ' Starts with no date, so a later Spremi stores NULL unless a caller sets the flag to
        ' True.
        DatumImaValue = False
        ' On this path Redak is Nothing, so the row-copy step inside Popuni does nothing when
        ' called from here.
        If Redak Is Nothing Then
            If (IDDokument > -1 AndAlso VrstaDokument > -1) Then
                Popuni()
            End If
        Else
            PopuniDataRow()
        End If
    End Sub

#End Region

#Region "Properties"
    Private Property ConnString As String
        Get
            Return _ConnString
        End Get
        Set(value As String)
            _ConnString = value
        End Set
    End Property

    ''' <summary>
    ''' The IDDokument, VrstaDokument and Redak setters raise no PropertyChanged, and changing them
    ''' does not reload data; call Popuni or PopuniDataRow afterwards.
    ''' </summary>
    Public Property IDDokument As Integer
        Get
            Return _IDDokument
        End Get
        Set(value As Integer)
            _IDDokument = value
        End Set
    End Property
    Public Property Redak As DataRow
        Get
            Return _redak
        End Get
        Set(value As DataRow)
            _redak = value
        End Set
    End Property
    Public Property SifraFina As String
        Get
            Return _SifraFina
        End Get
        Set(value As String)
            _SifraFina = value
            NotifyPropertyChanged("SifraFina")
        End Set
    End Property
    Public Property VrstaDokument As Integer
        Get
            Return _VrstaDokument
        End Get
        Set(value As Integer)
            _VrstaDokument = value
        End Set
    End Property
    Public Property ReferencaNarudzbenica As String
        Get
            Return _ReferencaNarudzbenica
        End Get
        Set(value As String)
            _ReferencaNarudzbenica = value
            NotifyPropertyChanged("ReferencaNarudzbenica")
        End Set
    End Property
    Public Property ReferencaOtpremnica As String
        Get
            Return _ReferencaOtpremnica
        End Get
        Set(value As String)
            _ReferencaOtpremnica = value
            NotifyPropertyChanged("ReferencaOtpremnica")
        End Set
    End Property
    Public Property ReferencaPonuda As String
        Get
            Return _ReferencaPonuda
        End Get
        Set(value As String)
            _ReferencaPonuda = value
            NotifyPropertyChanged("ReferencaPonuda")
        End Set
    End Property
    Public Property ReferencaUgovor As String
        Get
            Return _ReferencaUgovor
        End Get
        Set(value As String)
            _ReferencaUgovor = value
            NotifyPropertyChanged("ReferencaUgovor")
        End Set
    End Property
    Public Property ReferencaPrimka As String
        Get
            Return _ReferencaPrimka
        End Get
        Set(value As String)
            _ReferencaPrimka = value
            NotifyPropertyChanged("ReferencaPrimka")
        End Set
    End Property
    Public Property ReferencaKupac As String
        Get
            Return _ReferencaKupac
        End Get
        Set(value As String)
            _ReferencaKupac = value
            NotifyPropertyChanged("ReferencaKupac")
        End Set
    End Property
    Public Property ReferencaProjekt As String
        Get
            Return _ReferencaProjekt
        End Get
        Set(value As String)
            _ReferencaProjekt = value
            NotifyPropertyChanged("ReferencaProjekt")
        End Set
    End Property
    Public Property DeliveryID As String
        Get
            Return _DeliveryID
        End Get
        Set(value As String)
            _DeliveryID = value
            NotifyPropertyChanged("DeliveryID")
        End Set
    End Property
    Public Property DeliveryCity As String
        Get
            Return _DeliveryCity
        End Get
        Set(value As String)
            _DeliveryCity = value
            NotifyPropertyChanged("DeliveryCity")
        End Set
    End Property
    Public Property DeliveryAdress As String
        Get
            Return _DeliveryAdress
        End Get
        Set(value As String)
            _DeliveryAdress = value
            NotifyPropertyChanged("DeliveryAdress")
        End Set
    End Property
    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(value As Date)
            _Datum = value
            NotifyPropertyChanged("Datum")
        End Set
    End Property

    Public Property DatumImaValue As Boolean
        Get
            Return _DatumImaValue
        End Get
        Set(value As Boolean)
            _DatumImaValue = value
            NotifyPropertyChanged("DatumImaValue")
        End Set
    End Property

#End Region

#Region "Event I Metode"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setters pass their own name as a literal, so renaming a property also means changing its
    ''' string here or bindings stop updating.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Reads the single record for the current IDDokument and VrstaDokument into the properties,
    ''' raising one PropertyChanged per field. If Redak is set, it also copies the raw column values
    ''' into the row.
    ''' </summary>
    Public Sub Popuni()
        Using conn As New SQLiteConnection(_ConnString)
            Try
                conn.Open()
                Dim cmndData As New SQLiteCommand("SELECT RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, DeliveryAdress FROM ZendaLorDodatno WHERE IDDokument = @IDDokument AND VrstaDokument=@VrstaDokument", conn)
                cmndData.Parameters.AddWithValue("@IDDokument", IDDokument)
                cmndData.Parameters.AddWithValue("@VrstaDokument", VrstaDokument)
                Dim readerData As SQLiteDataReader = cmndData.ExecuteReader(CommandBehavior.Default)
                ' When no record matches, the properties keep whatever values they had before;
                ' nothing is cleared.
                If readerData.Read Then
                    ReferencaNarudzbenica = readerData("RefNarudzbenica").ToString
                    ReferencaOtpremnica = readerData("RefOtpremnica").ToString
                    ReferencaPonuda = readerData("RefPonuda").ToString
                    ReferencaUgovor = readerData("RefUgovor").ToString
                    ReferencaPrimka = readerData("RefPrimka").ToString
                    ReferencaProjekt = readerData("RefProjekt").ToString
                    ReferencaKupac = readerData("RefKupac").ToString
                    SifraFina = readerData("SifraFina").ToString
                    DeliveryID = readerData("DeliveryID").ToString
                    DeliveryCity = readerData("DeliveryCity").ToString
                    DeliveryAdress = readerData("DeliveryAdress").ToString
                    ' A NULL RefDatum gives an empty string here, so Datum becomes the default
                    ' Date value. DatumImaValue is left as it was, so loading does not turn date
                    ' storage on.
                    If readerData("RefDatum").ToString.Length > 0 Then
                        Datum = CDate(readerData("RefDatum"))
                    Else
                        Datum = Nothing
                    End If

                    ' Copies every reader column whose name also exists in the row's table, by
                    ' name; columns the table lacks are skipped. RefDatum is copied raw, so DBNull
                    ' stays DBNull.
                    If Not Redak Is Nothing Then
                        For i = 0 To readerData.FieldCount - 1
                            If Redak.Table.Columns.Contains(readerData.GetName(i)) Then
                                Redak(readerData.GetName(i)) = readerData(i)
                            End If
                        Next
                    End If

                End If
                readerData.Close()
            Catch ex As Exception
                ' Errors are shown to the user and not rethrown, so properties assigned before the
                ' failure keep their new values.
                MsgBox("Došlo je do greške kod popunjavanja podataka !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                conn.Close()
            End Try

        End Using
    End Sub

    ''' <summary>
    ''' Replaces rather than updates: the delete and the insert keep a single record per IDDokument
    ''' and VrstaDokument. Both run in one transaction, so a failed insert keeps the old record.
    ''' </summary>
    Public Function Spremi() As Boolean
        Using conn As New SQLiteConnection(_ConnString)
            Dim trans As SQLiteTransaction = Nothing
            Try
                conn.Open()
                trans = conn.BeginTransaction
                Dim cmnd As New SQLiteCommand("DELETE FROM ZendaLorDodatno WHERE IDDokument = @IDDokument AND VrstaDokument = @VrstaDokument;INSERT INTO ZendaLorDodatno  (" &
                                              "RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, IDDokument, VrstaDokument, DeliveryID, DeliveryCity, DeliveryAdress)" &
                                              " VALUES (@RefNarudzbenica, @RefOtpremnica, @RefPonuda, @RefUgovor, @RefPrimka, @RefProjekt, @RefKupac, @RefDatum, @SifraFina, @IDDokument, @VrstaDokument, @DeliveryID, @DeliveryCity, @DeliveryAdress)", conn)
                ' These parameters serve both statements: the DELETE and the INSERT match the same
                ' ID pair.
                cmnd.Parameters.AddWithValue("@IDDokument", IDDokument)
                cmnd.Parameters.AddWithValue("@VrstaDokument", VrstaDokument)
                cmnd.Parameters.AddWithValue("@RefNarudzbenica", ReferencaNarudzbenica)
                cmnd.Parameters.AddWithValue("@RefOtpremnica", ReferencaOtpremnica)
                cmnd.Parameters.AddWithValue("@RefPonuda", ReferencaPonuda)
                cmnd.Parameters.AddWithValue("@RefUgovor", ReferencaUgovor)
                cmnd.Parameters.AddWithValue("@RefPrimka", ReferencaPrimka)
                cmnd.Parameters.AddWithValue("@RefProjekt", ReferencaProjekt)
                cmnd.Parameters.AddWithValue("@RefKupac", ReferencaKupac)
                cmnd.Parameters.AddWithValue("@SifraFina", SifraFina)
                ' For example, with DatumImaValue False and Datum holding a loaded date, the
                ' column is still saved as NULL.
                If Me.DatumImaValue Then
                    cmnd.Parameters.AddWithValue("@RefDatum", Me.Datum)
                Else
                    cmnd.Parameters.AddWithValue("@RefDatum", DBNull.Value)
                End If
                cmnd.Parameters.AddWithValue("@DeliveryID", DeliveryID)
                cmnd.Parameters.AddWithValue("@DeliveryCity", DeliveryCity)
                cmnd.Parameters.AddWithValue("@DeliveryAdress", DeliveryAdress)
                ' True when the combined command reports affected rows; the value is kept as the
                ' function result unless the catch overrides it.
                Spremi = cmnd.ExecuteNonQuery > 0
                trans.Commit()
            Catch ex As Exception
                ' trans is still Nothing when Open or BeginTransaction failed, so there is nothing
                ' to roll back.
                If trans IsNot Nothing Then trans.Rollback()
                Spremi = False
                MsgBox("Došlo je do greške kod popunjavanja podataka !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                conn.Close()
            End Try
        End Using

        ' Runs after the connection is closed and only on success, so a failed save leaves the row
        ' untouched.
        If Spremi AndAlso Not Redak Is Nothing Then
            SpremiDataRow()
        End If

    End Function

    ''' <summary>
    ''' Blanks the reference and delivery strings and turns date storage off, raising
    ''' PropertyChanged for each. SifraFina and Datum keep their values. With no Return statement
    ''' the result is always 0.
    ''' </summary>
    Public Function Cisti() As Byte
        ReferencaNarudzbenica = String.Empty
        ReferencaOtpremnica = String.Empty
        ReferencaPonuda = String.Empty
        ReferencaUgovor = String.Empty
        ReferencaPrimka = String.Empty
        ReferencaProjekt = String.Empty
        ReferencaKupac = String.Empty
        DatumImaValue = False
        DeliveryID = String.Empty
        DeliveryCity = String.Empty
        DeliveryAdress = String.Empty

    End Function

    ''' <summary>
    ''' Loads the properties from Redak using the same column names and date rule as Popuni; always
    ''' returns 0.
    ''' </summary>
    Public Function PopuniDataRow() As Byte
        If Not Redak Is Nothing Then
            ' A missing column or an unconvertible date stops the copy at that field; earlier
            ' fields keep their new values and the error is swallowed silently.
            Try
                ReferencaNarudzbenica = Redak("RefNarudzbenica").ToString
                ReferencaOtpremnica = Redak("RefOtpremnica").ToString
                ReferencaPonuda = Redak("RefPonuda").ToString
                ReferencaUgovor = Redak("RefUgovor").ToString
                ReferencaPrimka = Redak("RefPrimka").ToString
                ReferencaProjekt = Redak("RefProjekt").ToString
                ReferencaKupac = Redak("RefKupac").ToString
                SifraFina = Redak("SifraFina").ToString
                DeliveryID = Redak("DeliveryID").ToString
                DeliveryCity = Redak("DeliveryCity").ToString
                DeliveryAdress = Redak("DeliveryAdress").ToString
                ' A DBNull or empty RefDatum sets Datum to the default Date value; DatumImaValue
                ' is not changed here either.
                If Redak("RefDatum").ToString.Length > 0 Then
                    Datum = CDate(Redak("RefDatum"))
                Else
                    Datum = Nothing
                End If
            Catch ex As Exception

            End Try
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Writes the current properties into Redak and returns False only when there is no row.
    ''' Nothing here is caught, so a missing column raises an exception to the caller.
    ''' </summary>
    Public Function SpremiDataRow() As Boolean
        Dim dogodilo = True

        If Not Redak Is Nothing Then
            Redak("RefNarudzbenica") = ReferencaNarudzbenica
            Redak("RefOtpremnica") = ReferencaOtpremnica
            Redak("RefPonuda") = ReferencaPonuda
            Redak("RefUgovor") = ReferencaUgovor
            Redak("RefPrimka") = ReferencaPrimka
            Redak("RefProjekt") = ReferencaProjekt
            Redak("RefKupac") = ReferencaKupac
            Redak("SifraFina") = SifraFina
            Redak("DeliveryID") = DeliveryID
            Redak("DeliveryCity") = DeliveryCity
            Redak("DeliveryAdress") = DeliveryAdress
            ' Mirrors the rule in Spremi, so the row and the database hold the same date value
            ' after a save.
            If Me.DatumImaValue Then
                Redak("RefDatum") = Me.Datum
            Else
                Redak("RefDatum") = DBNull.Value
            End If
        Else
            dogodilo = False
        End If

        Return dogodilo
    End Function

#End Region

End Class
