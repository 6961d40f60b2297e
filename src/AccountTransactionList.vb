' Plain data classes hold an account transaction report. A report pairs the partner account with
' its balances and a transaction list split into booked, pending and information entries, each of
' type AccountTransactionDetails. BankAccount carries account identity, bank and consent fields,
' plus its own list of balances.
Imports System.ComponentModel.DataAnnotations
Public Class AccountTransactionList
    Public Property booked As List(Of AccountTransactionDetails)
    Public Property pending As List(Of AccountTransactionDetails)
    Public Property information As List(Of AccountTransactionDetails)
End Class

Public Class AccountTransactionReport
    Public Property account As PartnerAccount
    Public Property balances As List(Of Balance)
    Public Property transactions As AccountTransactionList
End Class

Public Class Balance
    Public Property balanceAmount As MERAmount
    Public Property balanceType As String
End Class

Public Class BankAccount
    Public Property accountId As String
    Public Property iban As String
    ''' <summary>
    ''' The MaxLength limits here and below are annotation metadata only. Nothing in these classes
    ''' enforces them, so a longer string is stored as it is until a validator reads the attributes.
    ''' </summary>
    <MaxLength(140)>
    Public Property ownerName As String
    Public Property bban As String
    Public Property msisdn As String
    Public Property currency As String
    <MaxLength(70)>
    Public Property name As String
    <MaxLength(70)>
    Public Property displayName As String
    <MaxLength(35)>
    Public Property product As String
    Public Property cashAccountType As String
    Public Property status As String
    Public Property bic As String
    Public Property vbdi As String
    Public Property bankName As String
    <MaxLength(70)>
    Public Property linkedAccounts As String
    Public Property usage As String
    <MaxLength(500)>
    Public Property details As String
    Public Property merChangeTime As DateTime
    Public Property consentStatus As Integer
    Public Property balances As List(Of Balance)
End Class
