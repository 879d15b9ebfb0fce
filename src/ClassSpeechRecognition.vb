''' <summary>
''' The phone's speech commands, as events. No recognition engine runs here, so nothing raises
''' them but unload.
''' </summary>
Public Class ClassSpeechRecognition
    Public Event MobilePhoneSeepchRecognitionIsOFF()
    Public Event MobilePhoneSeepchDial(ByVal number As String)
    Public Event MobilePhoneSeepchHangup(ByVal heard As String)
    Public Event MobilePhoneSeepchHelp(ByVal heard As String)
    Public Event MobilePhoneSeepchDialByName(ByVal heard As String)
    Public Event MobilePhoneSeepchSupp1(ByVal heard As String)
    Public Event MobilePhoneSeepchSupp2(ByVal heard As String)
    Public Event MobilePhoneSeepchSupp3(ByVal heard As String)

    Public Property SpeechIsActive As Boolean

    Public Sub unload()
        SpeechIsActive = False
        RaiseEvent MobilePhoneSeepchRecognitionIsOFF()
    End Sub
End Class
