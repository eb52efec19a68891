''' <summary>
''' Public fields holding one account's name, country, BIC, type, IBAN parts and number.
''' </summary>
Public Class BenefOtherAccount

    Public name As String
    Public country As String
    Public BIC As String
    Public type As String
    Public IBAN_key As String
    Public IBAN_country As String
    Public account As String

End Class
