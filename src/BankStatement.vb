' Data classes describe a bank statement: the issuing bank, its format and download link,
' identifiers, sequence numbers, the covered period and the owner accounts listed by IBAN.
' PartnerAccount, MERAmount and OwnerAccount are small value holders used by the report classes.
Imports System.ComponentModel.DataAnnotations
Public Class BankStatement

    Public Property vbdi As String

    Public Property bic As String

    Public Property bankName As String

    Public Property format As String

    Public Property downloadLink As String

    ''' <summary>
    ''' MaxLength is metadata for validators, so the property itself accepts a longer value.
    ''' </summary>
    <MaxLength(35)>
    Public Property messageIdentification As String


    Public Property creationDatetime As DateTime

    <MaxLength(35)>
    Public Property identification As String

    Public Property elcSequenceNumber As Integer

    Public Property lglSequenceNumber As Integer

    Public Property fromDate As DateTime

    Public Property toDate As DateTime


    Public Property copyDuplicateIndicator As String


    Public Property filename As String


    Public Property accounts As List(Of OwnerAccount)

    Public Property merChangeTime As DateTime

End Class


Public Class PartnerAccount
    Public Property currency As String
    Public Property iban As String
End Class

Public Class MERAmount
    Public Property currency As String
    Public Property amount As Decimal
End Class

Public Class OwnerAccount
    Public Property iban As String
End Class
