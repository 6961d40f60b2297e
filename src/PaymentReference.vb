''' <summary>
''' Wraps a single reference string, used as a payment's structured remittance information.
''' </summary>
Public Class PaymentReference
    Public Property reference As String
End Class
