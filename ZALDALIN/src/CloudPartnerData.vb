''' <summary>
''' Public string fields holding bank, service, protocol, client, profilpay and donordre values.
''' </summary>
Public Class CloudPartnerData

    Public bank As String
    Public service As String
    Public protocol As String
    Public client As String
    Public profilpay As String
    Public donordre As String

End Class
