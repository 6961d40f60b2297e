Imports System.Globalization

''' <summary>
''' The shared option and database objects of the program, and the small text helpers that the
''' e-invoice, export and payment classes share. ZendaLor, MerTppApi, MerTppApiExtension and
''' MerTppInitPayment set the objects from their constructors; the others read them.
''' </summary>
Public Module Module1

    Public kOpcijeTvrtka As Tipovi.OpcijeTvrtka
    Public kOpcijeLokalno As Tipovi.OpcijeLokalno
    Public kOpcijeOperater As Tipovi.OpcijeOperater
    Public kGlavna As Baza.Glavna

    ''' <summary>
    ''' The payment statuses that end a payment without paying it, the same codes as
    ''' MerTppApi.ePaymentRejectedStatuses.
    ''' </summary>
    Public ePaymentRejectedStatuses As String() = {"BLCK", "CANC", "RJCT"}

    ''' <summary>
    ''' Splits one address text at its last word: "Ilica 12a" gives "Ilica" for the street (True)
    ''' and "12a" for the building number (False). When the last word does not start with a digit
    ''' the whole text is the street and the number is empty.
    ''' </summary>
    Public Function DajAdresaSubstring(adresa As String, ulica As Boolean) As String
        Dim vAdresa As String = (adresa & "").Trim
        Dim vRazmak As Integer = vAdresa.LastIndexOf(" "c)
        Dim vBroj As String = vAdresa.Substring(vRazmak + 1)
        If vRazmak < 0 OrElse Not Char.IsDigit(vBroj(0)) Then
            Return If(ulica, vAdresa, String.Empty)
        End If
        Return If(ulica, vAdresa.Substring(0, vRazmak).Trim, vBroj)
    End Function

    ''' <summary>
    ''' The one-line address "Ulica 1, 10000 Grad"; empty parts and their separators are left out.
    ''' </summary>
    Public Function TDUAdresaOneLine(adresa As String, posta As String, sjediste As String) As String
        Return ((adresa & "").Trim & ", " & ((posta & "").Trim & " " & (sjediste & "").Trim).Trim).Trim(","c, " "c)
    End Function

    ''' <summary>
    ''' The name of a document kind, as ZendaLor lists them in TablicaVrstaDokumenta.
    ''' </summary>
    Public Function VrstaDokumentString(vrsta As Integer) As String
        Select Case vrsta
            Case -3 : Return "Ulazni dokument - račun"
            Case -2 : Return "Ulazni dokument"
            Case 0 : Return "Ulazni račun"
            Case 1 : Return "Izlazni račun"
            Case 2 : Return "Izlazni račun (maloprodaja)"
            Case 3 : Return "Račun za primljeni predujam"
            Case 4 : Return "Ponuda"
            Case 5 : Return "Otpremnice"
            Case 6 : Return "Otpremnice (maloprodaja)"
            Case 7 : Return "Narudžbenice"
            Case 8 : Return "Izlazni dokument"
            Case Else : Return "Nepoznato"
        End Select
    End Function

    ''' <summary>
    ''' The list that follows IN in a query: {3, 5} gives "(3,5)".
    ''' </summary>
    Public Function DajIndexiSqlIn(indexi As Integer()) As String
        Return "(" & String.Join(",", indexi) & ")"
    End Function

    ''' <summary>
    ''' The list that follows IN, made of one column of the rows: numbers as they are, any other
    ''' value quoted with its apostrophes doubled.
    ''' </summary>
    Public Function DajDataRowsSqlIn(redci As DataRow(), stupac As String) As String
        Dim vrijednosti As New List(Of String)
        For Each redak As DataRow In redci
            Dim vrijednost As Object = redak(stupac)
            If TypeOf vrijednost Is String OrElse TypeOf vrijednost Is Date Then
                vrijednosti.Add("'" & Convert.ToString(vrijednost, CultureInfo.InvariantCulture).Replace("'", "''") & "'")
            ElseIf vrijednost IsNot DBNull.Value Then
                vrijednosti.Add(Convert.ToString(vrijednost, CultureInfo.InvariantCulture))
            End If
        Next
        Return "(" & String.Join(",", vrijednosti) & ")"
    End Function

End Module
