Imports System.Net.NetworkInformation

''' <summary>
''' Networks: the phone's PAN, and the system's Wi-Fi and LAN coming and going.
''' </summary>
Public Module modBlueSoleil_PAN
    ''' <summary>
    ''' Nothing in this module raises this event from a network check; it fires only when a caller
    ''' passes its name to PanCallback, with the new address as the first value.
    ''' </summary>
    Public Event BlueSoleil_Event_PAN_IPchanged(ByVal ipAddress As String)
    Public Event BlueSoleil_Event_PAN_IsOn()
    Public Event BlueSoleil_Event_PAN_IsOff()
    Public Event BlueSoleil_Event_WIFI_IsOn()
    Public Event BlueSoleil_Event_WIFI_IsOff()
    Public Event BlueSoleil_Event_LAN_IsOn()
    Public Event BlueSoleil_Event_LAN_IsOff()

    ''' <summary>
    ''' These hold the last state seen for each link, and NetworkChanged compares fresh checks
    ''' against them. As a result an event fires only when a link actually turns on or off, not on
    ''' every address change.
    ''' </summary>
    Private wifiIsOn, lanIsOn, panIsOn As Boolean

    ''' <summary>Listens to the stack's status and to the system's network changes.</summary>
    Public Sub RunUSBWatcher()
        ' RegisterCallback skips a callback that is already in its list, so calling RunUSBWatcher
        ' again does not make StatusCallback run twice per stack event.
        BluetoothStack.RegisterCallback(AddressOf StatusCallback)
        ' The baseline is taken before subscribing, so the first address change reports only the
        ' links whose state differs from this moment.
        wifiIsOn = Net_IsWiFiConnected()
        lanIsOn = Net_IsLANconnected()
        panIsOn = Net_IsBlueToothPANconnected()
        ' Removing the handler before adding it keeps one subscription when RunUSBWatcher runs
        ' more than once, so each change raises its event once.
        RemoveHandler NetworkChange.NetworkAddressChanged, AddressOf NetworkChanged
        AddHandler NetworkChange.NetworkAddressChanged, AddressOf NetworkChanged
    End Sub

    ''' <summary>
    ''' Every check enumerates the adapters again. One address change can raise several events, for
    ''' example Wi-Fi off and LAN on. The checks run in a fixed order: Wi-Fi, then LAN, then PAN.
    ''' </summary>
    Private Sub NetworkChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Net_IsWiFiConnected() <> wifiIsOn Then
            wifiIsOn = Not wifiIsOn
            PanCallback(If(wifiIsOn, "BlueSoleil_Event_WIFI_IsOn", "BlueSoleil_Event_WIFI_IsOff"), Nothing)
        End If
        If Net_IsLANconnected() <> lanIsOn Then
            lanIsOn = Not lanIsOn
            PanCallback(If(lanIsOn, "BlueSoleil_Event_LAN_IsOn", "BlueSoleil_Event_LAN_IsOff"), Nothing)
        End If
        If Net_IsBlueToothPANconnected() <> panIsOn Then
            panIsOn = Not panIsOn
            PanCallback(If(panIsOn, "BlueSoleil_Event_PAN_IsOn", "BlueSoleil_Event_PAN_IsOff"), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' A name that matches no case is ignored. For the IP-changed case, values must hold at least
    ''' one element, or values(0) throws.
    ''' </summary>
    Friend Sub PanCallback(ByVal eventName As String, ByVal values As Object())
        Select Case eventName
            Case "BlueSoleil_Event_PAN_IPchanged" : RaiseEvent BlueSoleil_Event_PAN_IPchanged(values(0))
            Case "BlueSoleil_Event_PAN_IsOn" : RaiseEvent BlueSoleil_Event_PAN_IsOn()
            Case "BlueSoleil_Event_PAN_IsOff" : RaiseEvent BlueSoleil_Event_PAN_IsOff()
            Case "BlueSoleil_Event_WIFI_IsOn" : RaiseEvent BlueSoleil_Event_WIFI_IsOn()
            Case "BlueSoleil_Event_WIFI_IsOff" : RaiseEvent BlueSoleil_Event_WIFI_IsOff()
            Case "BlueSoleil_Event_LAN_IsOn" : RaiseEvent BlueSoleil_Event_LAN_IsOn()
            Case "BlueSoleil_Event_LAN_IsOff" : RaiseEvent BlueSoleil_Event_LAN_IsOff()
        End Select
    End Sub
End Module
