' Holds one account transaction as a plain data record: its identifiers, booking and value dates,
' amount, both parties with their accounts, remittance text and the balance after it. The
' MaxLength attributes only cap string lengths when a DataAnnotations validator checks them; the
' class enforces nothing itself.
Imports System.ComponentModel.DataAnnotations

Public Class AccountTransactionDetails
    Public Property transactionId As String
    <MaxLength(35)> Public Property entryReference As String
    <MaxLength(35)> Public Property endToEndId As String
    Public Property batchIndicator As Boolean
    ''' <summary>
    ''' This is a plain Integer, so it reads 0 when unset, whatever batchIndicator holds.
    ''' </summary>
    Public Property batchNumberOfTransactions As Integer
    <MaxLength(35)> Public Property mandateId As String
    <MaxLength(35)> Public Property checkId As String
    <MaxLength(35)> Public Property creditorId As String 'Unique identifier

    ''' <summary>
    ''' Both dates are non-nullable, so an unset one holds Date's default rather than Nothing.
    ''' </summary>
    Public Property bookingDate As Date
    Public Property valueDate As Date

    Public Property transactionAmount As MERAmount
    <MaxLength(70)> Public Property creditorName As String
    Public Property creditorAccount As PartnerAccount
    <MaxLength(70)> Public Property ultimateCreditor As String

    <MaxLength(70)> Public Property debtorName As String
    Public Property debtorAccount As PartnerAccount
    <MaxLength(70)> Public Property ultimateDebtor As String

    <MaxLength(140)> Public Property remittanceInformationUnstructured As String
    <MaxLength(140)> Public Property remittanceInformationStructured As String

    Public Property balanceAfterTransaction As Balance

    Public Property merChangeTime As Date
End Class
