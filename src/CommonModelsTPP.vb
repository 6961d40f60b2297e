''' <summary>
''' Plain data classes for a payment, consent, account, statement and transaction API. Each request
''' class inherits the shared credential fields of MerTppBaseRequest and adds its own filters. Most
''' response classes pair their payload with an ErrorResponse, and MerTppErrorResponse.ErrorString
''' turns that error into readable text. MerTppGetPaymentStatusResponse inherits PaymentStatus, and
''' MerTppDeletePaymentResponse inherits that in turn.
''' </summary>
Public Class MerTppGetTransactionsRequest
    Inherits MerTppBaseRequest

    ''' <summary>
    ''' DateTime and Integer fields here cannot be Nothing, so they are always sent; if unset, a
    ''' DateTime is DateTime.MinValue and an Integer is 0.
    ''' </summary>
    Public Property merDateFrom As DateTime
    Public Property merDateTo As DateTime
    Public Property bookingStatus As String
    Public Property ownerAccount As OwnerAccount
    Public Property merDebCre As Integer
    Public Property consentStatus As Integer
    Public Property counterAccount As PartnerAccount
    ''' <summary>
    ''' Unlike the Integer fields above, these nullable bounds can be left Nothing, so an unset
    ''' reference range is left out of the body instead of being sent as 0.
    ''' </summary>
    Public Property entryReferenceFrom As Integer?
    Public Property entryReferenceTo As Integer?
End Class

Public Class MerTppPaymentRequest
    Inherits MerTppBaseRequest

    Public Property erpRedirectURI As String
    Public Property erpNokRedirectURI As String
    Public Property payments As List(Of Payment)
End Class

Public Class MerTppGetBankStatementsRequest
    Inherits MerTppBaseRequest

    Public Property merDateFrom As DateTime
    Public Property merDateTo As DateTime
    Public Property merFormat As String
    Public Property consentStatus As Integer
    Public Property debtorAccount As BankAccount
End Class

Public Class MerTppErrorResponse
    Public Property type As String
    Public Property title As String
    Public Property detail As String
    Public Property code As String
    ''' <summary>
    ''' Builds a labelled block for each non-empty field, always in the order title, detail, code,
    ''' and each value goes on its own line indented by ten spaces. For example, title "Bad" and
    ''' code "E1" with an empty detail give "Title :", then "          Bad", then "Code :", then "
    ''' E1". If all three are empty, the result is String.Empty.
    ''' </summary>
    Public Function ErrorString() As String
        Dim result As String = String.Empty
        If Not String.IsNullOrEmpty(title) Then
            If result.Length > 0 Then result &= Environment.NewLine
            result &= "Title :" & Environment.NewLine & "          " & title
        End If
        If Not String.IsNullOrEmpty(detail) Then
            ' A newline goes in only when an earlier block was written, so the text never starts
            ' with a blank line.
            If result.Length > 0 Then result &= Environment.NewLine
            result &= "Detail :" & Environment.NewLine & "          " & detail
        End If
        If Not String.IsNullOrEmpty(code) Then
            If result.Length > 0 Then result &= Environment.NewLine
            result &= "Code :" & Environment.NewLine & "          " & code
        End If
        Return result
    End Function
End Class

Public Class MerTppGetAccountsResponse
    Public Property accounts As List(Of BankAccount)
    ''' <summary>
    ''' The error sits beside the payload as a separate property, so callers must check both.
    ''' </summary>
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class MerTppGetBankStatmentsResponse
    Public Property items As List(Of BankStatement)
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class Consent
    Public Property merConsentId As String
    Public Property vbdi As String
    Public Property bic As String
    Public Property bankName As String
    Public Property merChangeTime As DateTime
    Public Property consentStatus As String
    Public Property consentStatusDesc As String
    ''' <summary>
    ''' In Visual Basic, Date is the same type as DateTime.
    ''' </summary>
    Public Property validFrom As Date
    Public Property validThru As Date
    Public Property frequency As Integer
    Public Property scaRedirect As String
End Class


Public Class MerTppGetBasketPaymentsResponse
    Public Property merBasketId As Integer
    Public Property merChangeTime As Date
    Public Property scaRedirect As String
    Public Property basketPayments As List(Of PaymentStatus)
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class MerTppGetConsentsResponse
    Public Property Items As List(Of Consent)
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class MerTppGetConsentUrlResponse
    Public Property merConsentURL As String
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class MerTppGetPaymentDetailsResponse
    Public Property transactionStatus As String
    Public Property payment As Payment
    Public Property scaRedirect As String
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class MerTppGetPaymentsResponse
    Public Property payments As List(Of PaymentStatus)
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class MerTppGetPaymentResponse
    Public Property payment As PaymentStatus
    Public Property ErrorResponse As MerTppErrorResponse
End Class

''' <summary>
''' Shadows redeclares ErrorResponse, so this class has two separate ErrorResponse properties. Code
''' that holds the object as a MerTppGetPaymentStatusResponse reads the inherited one, not the one
''' declared here.
''' </summary>
Public Class MerTppDeletePaymentResponse
    Inherits MerTppGetPaymentStatusResponse

    Public Shadows Property ErrorResponse As MerTppErrorResponse

End Class

''' <summary>
''' Inheriting PaymentStatus puts the status fields at the top level of the object, next to
''' ErrorResponse, rather than nested.
''' </summary>
Public Class MerTppGetPaymentStatusResponse
    Inherits PaymentStatus

    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class MerTppGetTransactionsResponse
    Public Property Items As List(Of AccountTransactionReport)
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class PaymentStatus
    Public Property transactionStatus As String
    Public Property merPaymentId As String
    Public Property merERPPaymentId As String
    Public Property merChangeTime As Date
    Public Property scaRedirect As String
    Public Property psuMessage As String
End Class

''' <summary>
''' The credentials and identifiers that every request carries. Fields left Nothing drop out of
''' the JSON body, because MerTppApi serializes with NullValueHandling.Ignore.
''' </summary>
Public Class MerTppBaseRequest
    Public Property username As String
    Public Property password As String
    Public Property companyId As String
    Public Property companyBu As String
    Public Property softwareId As String
    Public Property psuCorporateId As String
    Public Property psuCorporateIdType As String
    Public Property psuId As String
    Public Property psuIdType As String
End Class

Public Class MerTppGetPaymentsRequest
    Inherits MerTppBaseRequest

    Public Property merDateFrom As DateTime
    Public Property merDateTo As DateTime
End Class

Public Class MerTppGetPaymentStatusRequest
    Inherits MerTppBaseRequest

    Public Property merPaymentId As String
    Public Property merERPPaymentId As String
End Class

Public Class MerTppGetAccountsRequest
    Inherits MerTppBaseRequest

    ''' <summary>
    ''' This consentStatus is an Integer filter, while Consent.consentStatus in responses is a
    ''' String.
    ''' </summary>
    Public Property consentStatus As Integer
End Class

Public Class MerTppGetConsentUrlRequest
    Inherits MerTppBaseRequest

    ''' <summary>
    ''' Takes a list of accounts, so one consent request can cover several debtor accounts.
    ''' </summary>
    Public Property debtorAccount As List(Of OwnerAccount)
End Class
