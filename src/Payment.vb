''' <summary>
''' Describes a payment to initiate: who pays, who receives, how much, why, and an optional
''' execution date.
''' </summary>
Public Class Payment
    Public Property merPaymentProduct As String
    Public Property merERPPaymentId As String
    Public Property endToEndIdentification As String
    Public Property debtorAccount As PartnerAccount
    Public Property debtorName As String
    Public Property instructedAmount As MERAmount
    Public Property creditorAccount As PartnerAccount
    Public Property creditorName As String 'Payment creditor
    Public Property remittanceInformationUnstructured As String 'Payment purpose
    ''' <summary>
    ''' Nullable, so Nothing means no execution date was requested.
    ''' </summary>
    Public Property requestedExecutionDate As DateTime?
End Class
