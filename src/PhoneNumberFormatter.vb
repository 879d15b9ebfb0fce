''' <summary>
''' Turns a number in international form of one country ("+44…" or "0044…") into its national form
''' ("0…"); other numbers stay as they are.
''' </summary>
Public Class PhoneNumberFormatter
    Private ReadOnly internationalPrefix, countryCode, nationalPrefix As String

    Public Sub New(ByVal internationalPrefix As String, ByVal countryCode As String, ByVal nationalPrefix As String)
        Me.internationalPrefix = internationalPrefix
        Me.countryCode = countryCode
        Me.nationalPrefix = nationalPrefix
    End Sub

    Public Function Format(ByVal number As String) As String
        For Each prefix In {"+" & countryCode, internationalPrefix & countryCode}
            If number.StartsWith(prefix) Then Return nationalPrefix & number.Substring(prefix.Length)
        Next
        Return number
    End Function
End Class
