''' <summary>
''' File transfer (FTP): the folders and files found on the phone.
''' </summary>
Public Module modBlueSoleil_FTP
    Public Event BlueSoleil_Event_FTP_FoundFolder(ByVal name As String)
    Public Event BlueSoleil_Event_FTP_FoundFile(ByVal name As String)

    Public Sub btnFTPdisconnect()
        BluetoothStack.Disconnect("FTP")
    End Sub

    ''' <summary>
    ''' Raises one event for each folder or file the stack reports. Any other event name is ignored.
    ''' </summary>
    Friend Sub FtpCallback(ByVal eventName As String, ByVal values As Object())
        Select Case eventName
            Case "BlueSoleil_Event_FTP_FoundFolder" : RaiseEvent BlueSoleil_Event_FTP_FoundFolder(values(0))
            Case "BlueSoleil_Event_FTP_FoundFile" : RaiseEvent BlueSoleil_Event_FTP_FoundFile(values(0))
        End Select
    End Sub
End Module
