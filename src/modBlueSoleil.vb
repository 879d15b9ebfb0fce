''' <summary>
''' The Bluetooth stack's status (dongle, devices, services) and its start and stop.
''' </summary>
Public Module modBlueSoleil
    ''' <summary>
    ''' These module events are raised only by StatusCallback, which turns the stack's string-named
    ''' notifications into typed events.
    ''' </summary>
    Public Event BlueSoleil_Status_Plugged()
    Public Event BlueSoleil_Status_Unplugged()
    Public Event BlueSoleil_Status_DevicePaired(ByVal device As String)
    Public Event BlueSoleil_Status_DeviceUnpaired(ByVal device As String)
    Public Event BlueSoleil_Status_DeviceDeleted(ByVal device As String)
    Public Event BlueSoleil_Status_DeviceFound(ByVal device As String)
    Public Event BlueSoleil_Status_ServiceConnectedInbound(ByVal service As String)
    Public Event BlueSoleil_Status_ServiceDisconnectedInbound(ByVal service As String)
    Public Event BlueSoleil_Status_ServiceConnectedOutbound(ByVal service As String)
    Public Event BlueSoleil_Status_ServiceDisconnectedOutbound(ByVal service As String)
    Public Event BlueSoleil_Event_ERROR_Return(ByVal errorText As String)

    ''' <summary>The callbacks of the profile modules, registered by InitHfpAndMapService.</summary>
    Friend ReadOnly ProfileCallbacks As Action(Of String, Object())() = {AddressOf HfpCallback, AddressOf AvrcpCallback, AddressOf FtpCallback, AddressOf PanCallback}

    Public Function BlueSoleil_IsInstalled() As Boolean
        ' Passes the stack's answer through unchanged.
        Return BluetoothStack.IsInstalled()
    End Function

    Public Sub BlueSoleil_StopBlueTooth()
        BluetoothStack.StopBluetooth()
    End Sub

    Public Sub btnSppDisConnect()
        ' Closes only the SPP profile and leaves the other connections as they are.
        BluetoothStack.Disconnect("SPP")
    End Sub

    Public Sub btnDeInitBlueSoleil()
        ' The status callback is removed first, and then every profile callback from the same
        ' ProfileCallbacks array that InitHfpAndMapService registered, before Done is called.
        BluetoothStack.UnregisterCallback(AddressOf StatusCallback)
        For Each callback In ProfileCallbacks
            BluetoothStack.UnregisterCallback(callback)
        Next
        BluetoothStack.Done()
    End Sub

    Friend Sub StatusCallback(ByVal eventName As String, ByVal values As Object())
        ' An event name that is not listed here is ignored. The name must match exactly, including
        ' its capitalization.
        Select Case eventName
            Case "BlueSoleil_Status_Plugged" : RaiseEvent BlueSoleil_Status_Plugged()
            Case "BlueSoleil_Status_Unplugged" : RaiseEvent BlueSoleil_Status_Unplugged()
            ' Events that carry a payload read only the first value, so the stack must supply at
            ' least one element for them.
            Case "BlueSoleil_Status_DevicePaired" : RaiseEvent BlueSoleil_Status_DevicePaired(values(0))
            Case "BlueSoleil_Status_DeviceUnpaired" : RaiseEvent BlueSoleil_Status_DeviceUnpaired(values(0))
            Case "BlueSoleil_Status_DeviceDeleted" : RaiseEvent BlueSoleil_Status_DeviceDeleted(values(0))
            Case "BlueSoleil_Status_DeviceFound" : RaiseEvent BlueSoleil_Status_DeviceFound(values(0))
            Case "BlueSoleil_Status_ServiceConnectedInbound" : RaiseEvent BlueSoleil_Status_ServiceConnectedInbound(values(0))
            Case "BlueSoleil_Status_ServiceDisconnectedInbound" : RaiseEvent BlueSoleil_Status_ServiceDisconnectedInbound(values(0))
            Case "BlueSoleil_Status_ServiceConnectedOutbound" : RaiseEvent BlueSoleil_Status_ServiceConnectedOutbound(values(0))
            Case "BlueSoleil_Status_ServiceDisconnectedOutbound" : RaiseEvent BlueSoleil_Status_ServiceDisconnectedOutbound(values(0))
            Case "BlueSoleil_Event_ERROR_Return" : RaiseEvent BlueSoleil_Event_ERROR_Return(values(0))
        End Select
    End Sub
End Module
