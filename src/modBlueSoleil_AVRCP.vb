''' <summary>
''' Media: the phone's player (AVRCP) and its sound (A2DP).
''' </summary>
Public Module modBlueSoleil_AVRCP
    ''' <summary>
    ''' Raised only from AvrcpCallback, with the status, position and length all passed as text.
    ''' </summary>
    Public Event BlueSoleil_Event_AVRCP_PlayStatus(ByVal status As String, ByVal position As String, ByVal length As String)
    Public Event BlueSoleil_Event_AVRCP_TrackAlbum(ByVal album As String)
    Public Event BlueSoleil_Event_AVRCP_TrackArtist(ByVal artist As String)
    Public Event BlueSoleil_Event_AVRCP_TrackTitle(ByVal title As String)
    Public Event BlueSoleil_Event_AVRCP_TrackChanged()
    Public Event BlueSoleil_Event_AVRCP_AbsoluteVolume(ByVal pct As Integer)
    ''' <summary>The status is one of NORMAL, WARNING, CRITICAL, EXTERNAL, FULL_CHARGE.</summary>
    Public Event BlueSoleil_Event_AVRCP_BatteryStatusChanged(ByVal status As String)

    Public Sub btnMediaStop()
        ' Sends the STOP command over the AVRCP connection. It does not close that connection.
        BluetoothStack.Send("AVRCP", "STOP")
    End Sub

    Public Sub btnMediaDisconnect()
        ' Closing the AVRCP control does not close the A2DP audio stream, and btnA2DPDisconnect
        ' does not close AVRCP.
        BluetoothStack.Disconnect("AVRCP")
    End Sub

    Public Sub btnA2DPDisconnect()
        BluetoothStack.Disconnect("A2DP")
    End Sub

    Friend Sub AvrcpCallback(ByVal eventName As String, ByVal values As Object())
        Select Case eventName
            ' The values arrive in the order status, position, length.
            Case "BlueSoleil_Event_AVRCP_PlayStatus" : RaiseEvent BlueSoleil_Event_AVRCP_PlayStatus(values(0), values(1), values(2))
            Case "BlueSoleil_Event_AVRCP_TrackAlbum" : RaiseEvent BlueSoleil_Event_AVRCP_TrackAlbum(values(0))
            Case "BlueSoleil_Event_AVRCP_TrackArtist" : RaiseEvent BlueSoleil_Event_AVRCP_TrackArtist(values(0))
            Case "BlueSoleil_Event_AVRCP_TrackTitle" : RaiseEvent BlueSoleil_Event_AVRCP_TrackTitle(values(0))
            Case "BlueSoleil_Event_AVRCP_TrackChanged" : RaiseEvent BlueSoleil_Event_AVRCP_TrackChanged()
            ' The first value is converted to the Integer percentage.
            Case "BlueSoleil_Event_AVRCP_AbsoluteVolume" : RaiseEvent BlueSoleil_Event_AVRCP_AbsoluteVolume(values(0))
            ' The status text from the stack is passed on as it is.
            Case "BlueSoleil_Event_AVRCP_BatteryStatusChanged" : RaiseEvent BlueSoleil_Event_AVRCP_BatteryStatusChanged(values(0))
        End Select
    End Sub
End Module
