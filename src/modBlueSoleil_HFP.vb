''' <summary>
''' Hands-free (HFP), messages (MAP) and phone book (PBAP): the phone's events and the start-up
''' connection.
''' </summary>
Public Module modBlueSoleil_HFP
    ''' <summary>
    ''' HfpCallback raises these with the indicator name "mobilephone_incommingcall", turning it on
    ''' when the phone rings and off when it goes to standby.
    ''' </summary>
    Public Event SetIndBlinkOn(ByVal indicator As String)
    Public Event SetIndBlinkOff(ByVal indicator As String)
    Public Event BlueSoleil_Event_HFP_Ringing()
    Public Event BlueSoleil_Event_HFP_OngoingCall()
    Public Event BlueSoleil_Event_HFP_OutgoingCall()
    Public Event BlueSoleil_Event_HFP_Missedcall()
    Public Event BlueSoleil_Event_HFP_Standby()
    Public Event BlueSoleil_Event_HFP_SignalQuality(ByVal pct As Integer)
    Public Event BlueSoleil_Event_HFP_BatteryCharge(ByVal pct As Integer)
    Public Event BlueSoleil_Event_HFP_SpeakerVolume(ByVal pct As Integer)
    Public Event BlueSoleil_Event_HFP_MicVolume(ByVal pct As Integer)
    Public Event BlueSoleil_Event_HFP_ExtCmdInd(ByVal result As String)
    Public Event BlueSoleil_Event_HFP_NetworkAvailable()
    Public Event BlueSoleil_Event_HFP_NetworkUnavailable()
    Public Event BlueSoleil_Event_HFP_NetworkOperatorName(ByVal name As String)
    Public Event BlueSoleil_Event_HFP_ConnectionReleased()
    Public Event Bluesoleil_Event_HFP_CallerID(ByVal number As String, ByVal name As String)
    Public Event Bluesoleil_Event_HFP_SubscriberPhoneNo(ByVal number As String, ByVal name As String)
    Public Event BlueSoleil_Event_HFP_ModelName(ByVal name As String)
    Public Event BlueSoleil_Event_HFP_ManufacturerName(ByVal name As String)
    Public Event BlueSoleil_Event_HFP_CurrentCallInfo(ByVal info As String)
    Public Event BlueSoleil_Event_HFP_OtherPhoneConnected()
    Public Event BlueSoleil_Event_HFP_StartRoaming()
    Public Event BlueSoleil_Event_HFP_StopRoaming()
    Public Event BlueSoleil_Event_HFP_VoiceCmdActivated()
    Public Event BlueSoleil_Event_HFP_VoiceCmdDeactivated()
    Public Event BlueSoleil_Event_HFP_ExtPowerBattON()
    Public Event BlueSoleil_Event_HFP_ExtPowerBattOFF()
    Public Event BlueSoleil_Event_HFP_BatteryIsFull()
    Public Event BlueSoleil_Event_MAP_MsgIsReceived(ByVal number As String, ByVal dateTime As String, ByVal msgType As String)
    Public Event BlueSoleil_Event_MAP_MsgIsSend(ByVal info As String)
    Public Event BlueSoleil_Event_PBAP_ContactsListUsable(ByVal count As Integer)
    Public Event BlueSoleil_Event_PBAP_IsBirthDay(ByVal name As String)

    ''' <summary>1 when the first phone of the settings is connected, 2 for the second.</summary>
    Public PhoneCheckedIs As Integer = 1
    ''' <summary>
    ''' InitHfpAndMapService fills these flags from the service list of the connected phone. When no
    ''' phone connects, they keep their earlier values, which are False at first.
    ''' </summary>
    Public ServiceOPP_Usable, ServiceFTP_Usable, ServicePBAP_Usable, ServiceMAP_Usable, ServicePAN_Usable, ServiceAVRCP_Usable, ServiceA2DP_Usable, ServiceSPP_Usable As Boolean
    ''' <summary>
    ''' The address of the phone that connected. It stays unchanged when no connection is made.
    ''' </summary>
    Public hfpdevicemacaddress As String

    ''' <summary>
    ''' Starts Bluetooth and connects HFP (and MAP) to phone 1, or to phone 2 when phone 1 cannot be
    ''' reached and AutoSwapPhone is on.
    ''' </summary>
    Public Sub InitHfpAndMapService()
        BluetoothStack.Init()
        BluetoothStack.StartBluetooth()
        ' The profile callbacks are registered before any Connect call.
        For Each callback In ProfileCallbacks
            BluetoothStack.RegisterCallback(callback)
        Next
        ' Reset on each call, so a swap to phone 2 from an earlier start does not carry over.
        PhoneCheckedIs = 1
        If Not BluetoothStack.Connect(TempPluginSettings.PhoneDeviceName, "HFP") Then
            ' AndAlso short-circuits, so phone 2 is tried only when AutoSwapPhone is on and its
            ' name is not "NONAME". If that test or the connection fails, the sub exits with
            ' PhoneCheckedIs still 1 and with the service flags and address untouched. For
            ' example, with AutoSwapPhone True and PhoneDeviceName2 "NONAME", no second attempt is
            ' made.
            If Not (TempPluginSettings.AutoSwapPhone AndAlso TempPluginSettings.PhoneDeviceName2 <> "NONAME" AndAlso BluetoothStack.Connect(TempPluginSettings.PhoneDeviceName2, "HFP")) Then Exit Sub
            PhoneCheckedIs = 2
        End If
        ' The phone is looked up by the name that actually connected.
        Dim phone = BluetoothStack.Device(If(PhoneCheckedIs = 1, TempPluginSettings.PhoneDeviceName, TempPluginSettings.PhoneDeviceName2))
        ServiceOPP_Usable = phone.Services.Contains("OPP")
        ServiceFTP_Usable = phone.Services.Contains("FTP")
        ServicePBAP_Usable = phone.Services.Contains("PBAP")
        ServiceMAP_Usable = phone.Services.Contains("MAP")
        ServicePAN_Usable = phone.Services.Contains("PAN")
        ServiceAVRCP_Usable = phone.Services.Contains("AVRCP")
        ServiceA2DP_Usable = phone.Services.Contains("A2DP")
        ServiceSPP_Usable = phone.Services.Contains("SPP")
        hfpdevicemacaddress = phone.Address
        ' MAP is connected only when LoadMAPService is set and the phone lists MAP. The result of
        ' Connect is not checked.
        If LoadMAPService AndAlso ServiceMAP_Usable Then BluetoothStack.Connect(phone.Name, "MAP")
    End Sub

    Public Sub btnHandsFreeDisconnect()
        BluetoothStack.Disconnect("HFP")
    End Sub

    Public Sub btnMsgDisconnect()
        BluetoothStack.Disconnect("MAP")
    End Sub

    ''' <summary>
    ''' The MAP and PBAP notifications arrive through this HFP callback too. The caller-ID and
    ''' subscriber names begin with "Bluesoleil" and must be matched exactly as spelled.
    ''' </summary>
    Friend Sub HfpCallback(ByVal eventName As String, ByVal values As Object())
        Select Case eventName
            Case "BlueSoleil_Event_HFP_Ringing"
                ' The blink indicator event is raised after the ringing event.
                RaiseEvent BlueSoleil_Event_HFP_Ringing()
                RaiseEvent SetIndBlinkOn("mobilephone_incommingcall")
            Case "BlueSoleil_Event_HFP_Standby"
                RaiseEvent BlueSoleil_Event_HFP_Standby()
                RaiseEvent SetIndBlinkOff("mobilephone_incommingcall")
            Case "BlueSoleil_Event_HFP_OngoingCall" : RaiseEvent BlueSoleil_Event_HFP_OngoingCall()
            Case "BlueSoleil_Event_HFP_OutgoingCall" : RaiseEvent BlueSoleil_Event_HFP_OutgoingCall()
            Case "BlueSoleil_Event_HFP_Missedcall" : RaiseEvent BlueSoleil_Event_HFP_Missedcall()
            Case "BlueSoleil_Event_HFP_SignalQuality" : RaiseEvent BlueSoleil_Event_HFP_SignalQuality(values(0))
            Case "BlueSoleil_Event_HFP_BatteryCharge" : RaiseEvent BlueSoleil_Event_HFP_BatteryCharge(values(0))
            Case "BlueSoleil_Event_HFP_SpeakerVolume" : RaiseEvent BlueSoleil_Event_HFP_SpeakerVolume(values(0))
            Case "BlueSoleil_Event_HFP_MicVolume" : RaiseEvent BlueSoleil_Event_HFP_MicVolume(values(0))
            Case "BlueSoleil_Event_HFP_ExtCmdInd" : RaiseEvent BlueSoleil_Event_HFP_ExtCmdInd(values(0))
            Case "BlueSoleil_Event_HFP_NetworkAvailable" : RaiseEvent BlueSoleil_Event_HFP_NetworkAvailable()
            Case "BlueSoleil_Event_HFP_NetworkUnavailable" : RaiseEvent BlueSoleil_Event_HFP_NetworkUnavailable()
            Case "BlueSoleil_Event_HFP_NetworkOperatorName" : RaiseEvent BlueSoleil_Event_HFP_NetworkOperatorName(values(0))
            Case "BlueSoleil_Event_HFP_ConnectionReleased" : RaiseEvent BlueSoleil_Event_HFP_ConnectionReleased()
            ' The values are the number first and then the name.
            Case "Bluesoleil_Event_HFP_CallerID" : RaiseEvent Bluesoleil_Event_HFP_CallerID(values(0), values(1))
            Case "Bluesoleil_Event_HFP_SubscriberPhoneNo" : RaiseEvent Bluesoleil_Event_HFP_SubscriberPhoneNo(values(0), values(1))
            Case "BlueSoleil_Event_HFP_ModelName" : RaiseEvent BlueSoleil_Event_HFP_ModelName(values(0))
            Case "BlueSoleil_Event_HFP_ManufacturerName" : RaiseEvent BlueSoleil_Event_HFP_ManufacturerName(values(0))
            Case "BlueSoleil_Event_HFP_CurrentCallInfo" : RaiseEvent BlueSoleil_Event_HFP_CurrentCallInfo(values(0))
            Case "BlueSoleil_Event_HFP_OtherPhoneConnected" : RaiseEvent BlueSoleil_Event_HFP_OtherPhoneConnected()
            Case "BlueSoleil_Event_HFP_StartRoaming" : RaiseEvent BlueSoleil_Event_HFP_StartRoaming()
            Case "BlueSoleil_Event_HFP_StopRoaming" : RaiseEvent BlueSoleil_Event_HFP_StopRoaming()
            Case "BlueSoleil_Event_HFP_VoiceCmdActivated" : RaiseEvent BlueSoleil_Event_HFP_VoiceCmdActivated()
            Case "BlueSoleil_Event_HFP_VoiceCmdDeactivated" : RaiseEvent BlueSoleil_Event_HFP_VoiceCmdDeactivated()
            Case "BlueSoleil_Event_HFP_ExtPowerBattON" : RaiseEvent BlueSoleil_Event_HFP_ExtPowerBattON()
            Case "BlueSoleil_Event_HFP_ExtPowerBattOFF" : RaiseEvent BlueSoleil_Event_HFP_ExtPowerBattOFF()
            Case "BlueSoleil_Event_HFP_BatteryIsFull" : RaiseEvent BlueSoleil_Event_HFP_BatteryIsFull()
            ' The values arrive in the order number, date and time, message type.
            Case "BlueSoleil_Event_MAP_MsgIsReceived" : RaiseEvent BlueSoleil_Event_MAP_MsgIsReceived(values(0), values(1), values(2))
            Case "BlueSoleil_Event_MAP_MsgIsSend" : RaiseEvent BlueSoleil_Event_MAP_MsgIsSend(values(0))
            ' The first value is converted to the Integer contact count.
            Case "BlueSoleil_Event_PBAP_ContactsListUsable" : RaiseEvent BlueSoleil_Event_PBAP_ContactsListUsable(values(0))
            Case "BlueSoleil_Event_PBAP_IsBirthDay" : RaiseEvent BlueSoleil_Event_PBAP_IsBirthDay(values(0))
        End Select
    End Sub
End Module
