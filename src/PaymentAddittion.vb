''' <summary>
''' Adds a status, two timestamps and a structured reference to Payment.
''' </summary>
Public Class PaymentAddittion
    Inherits Payment

    ''' <summary>
    ''' Shadows hides the base debtorName, so code typed as Payment reads and writes a separate
    ''' value.
    ''' </summary>
    Public Shadows Property debtorName As String
    Public Property remittanceInformationStructured As PaymentReference
    Public Property transactionStatus As String
    Public Property merInitDate As Date
    Public Property merChangeTime As Date
End Class
