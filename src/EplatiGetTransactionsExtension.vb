' Holds the state for fetching and filtering transactions: a date range from the first of the
' current month to today, an in-memory DataTable whose columns hold IBAN, payment and
' linked-document fields, four integer ID lists, and a filter text. Setting FilterString raises
' FilterStringChanged so listeners can rebuild a row filter through TranasakcijeFilterString. That
' method escapes the text before placing it in a LIKE expression. IsSavingVisible raises
' PropertyChanged for data binding.
Imports System.ComponentModel

Public Class EplatiGetTransactionsExtension
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property DatumOd As DateTime
    Public Property DatumDo As DateTime
    Private _FilterString As String = String.Empty
    Private _IsSavingVisible As Boolean
    Public Event FilterStringChanged()

    Public Property ListaFaktura As List(Of Integer)
    Public Property ListaFakturaMalo As List(Of Integer)
    Public Property ListaAvans As List(Of Integer)
    Public Property ListaFakturaUlazna As List(Of Integer)


    Sub New()
        ' Initialize must run first, because it creates the Transactions table and its column
        ' schema before anything can read or fill it.
        Call Initialize()

        DatumOd = New DateTime(Now.Year, Now.Month, 1)
        ' DatumDo is today's date at midnight, so on the 15th the default range runs from the 1st
        ' to the 15th.
        DatumDo = New DateTime(Now.Year, Now.Month, Now.Day)

        ListaFaktura = New List(Of Integer)
        ListaFakturaMalo = New List(Of Integer)
        ListaAvans = New List(Of Integer)
        ListaFakturaUlazna = New List(Of Integer)
    End Sub

    Public Property Transactions As DataTable
    Private Sub Initialize()
        Transactions = New DataTable("Transactions")


        With Transactions.Columns
            .Add("ParentIBAN", GetType(String))
            .Add("transactionId", GetType(String))
            .Add("entryReference", GetType(String))
            .Add("endToEndId", GetType(String))
            .Add("bookingDate", GetType(DateTime))
            .Add("valueDate", GetType(DateTime))
            .Add("transactionAmount", GetType(Decimal))
            .Add("transactionAmountCurrency", GetType(String))
            .Add("partnerName", GetType(String))
            .Add("partnerIBAN", GetType(String))
            .Add("remittanceInformationUnstructured", GetType(String))
            .Add("remittanceInformationStructured", GetType(String))
            .Add("merChangeTime", GetType(DateTime))
            .Add("ZiroId", GetType(Integer))
            .Add("DocumentId", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("VrstaDokument", GetType(Integer))
            .Add("IznosUplata", GetType(Decimal))
            .Add("IznosIsplata", GetType(Decimal))
            .Add("Poveznica", GetType(String))
        End With

    End Sub

    ''' <summary>
    ''' Returns an empty string when no filter text is set. Otherwise it builds a DataColumn
    ''' expression that ORs a substring match over the text columns and over the date and amount
    ''' columns converted to strings.
    ''' </summary>
    Public Function TranasakcijeFilterString() As String
        Dim filter As String = String.Empty
        If String.IsNullOrEmpty(_FilterString) Then
            filter = String.Empty
        Else
            Dim value As String = EscapeLikeValue(_FilterString)
            filter = "ParentIBAN LIKE '%" & value & "%' OR" &
                     " partnerName LIKE '%" & value & "%' OR" &
                     " partnerIBAN LIKE '%" & value & "%' OR" &
                     " remittanceInformationStructured LIKE '%" & value & "%' OR" &
                     " remittanceInformationUnstructured LIKE '%" & value & "%' OR" &
                     " Convert(bookingDate, 'System.String') LIKE '%" & value & "%' OR" &
                     " Convert(valueDate, 'System.String') LIKE '%" & value & "%' OR" &
                     " Convert(transactionAmount, 'System.String') LIKE '%" & value & "%'"
        End If
        Return filter

    End Function

    ''' <summary>
    ''' Brackets, asterisk and percent are wrapped in brackets so LIKE matches them literally. A
    ''' single quote is doubled so it cannot end the string literal; for example "50%" becomes
    ''' "50[%]".
    ''' </summary>
    Private Shared Function EscapeLikeValue(value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "["c, "]"c, "*"c, "%"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    Public Property FilterString As String
        Get
            Return _FilterString
        End Get
        Set(value As String)
            ' The event fires on every assignment, even when the new value equals the old one.
            _FilterString = value
            RaiseEvent FilterStringChanged()
        End Set
    End Property

    Public Property IsSavingVisible As Boolean
        Get
            Return _IsSavingVisible
        End Get
        Set(value As Boolean)
            _IsSavingVisible = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSavingVisible"))
        End Set
    End Property

    ''' <summary>
    ''' Empties the four existing lists in place rather than replacing them, so any references held
    ''' elsewhere see the empty lists.
    ''' </summary>
    Public Sub ClearLists()
        ListaFaktura.Clear()
        ListaFakturaMalo.Clear()
        ListaAvans.Clear()
        ListaFakturaUlazna.Clear()
    End Sub
End Class
