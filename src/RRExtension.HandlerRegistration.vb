' Connects events raised by the BlueSoleil modules (adapter and device status, FTP, MAP, PAN,
' WIFI/LAN, AVRCP, HFP, PBAP, battery alarms and errors), plus the class's own blink-indicator
' events, to handler methods of this class, and disconnects them again. CreateAllHandlers and
' RemoveAllHandlers share the handlersMainDone flag, so the whole set is attached once and
' detached once, and the two must be called as a pair for the flag to stay true to the real
' subscriptions. RemoveSpeechHandlers detaches a separate group of speech-recognition events and
' does not check or change that flag. GetOSArchitecture reports whether the operating system is
' 32-bit or 64-bit.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Sockets
Imports System.Xml 'to read and write XML bloc
Imports System.Xml.XPath

Partial Public Class RRExtension

#Region "Classes instances"

#End Region

#Region "Global Handlers, always listenning"
    ''' <summary>
    ''' Attaches every main handler in one pass. The flag check matters because AddHandler does not
    ''' refuse duplicates: a second call without the guard would attach each method again, and every
    ''' event would then run its handler twice.
    ''' </summary>
    Private Sub CreateAllHandlers()
        If handlersMainDone Then
            Exit Sub
        End If

        ' The flag is set before any AddHandler runs, and RemoveAllHandlers reads the same flag. A
        ' call made while it is already true returns at once, so repeated calls to this method are
        ' harmless.
        handlersMainDone = True

        ' The blink indicator events are named without a module prefix, so they resolve against
        ' this class or an imported module. They are paired with BlinkIndicatorOn and
        ' BlinkIndicatorOff.
        AddHandler SetIndBlinkOn, AddressOf BlinkIndicatorOn
        AddHandler SetIndBlinkOff, AddressOf BlinkIndicatorOff

        'BlueSoleil status handlers
        AddHandler modBlueSoleil.BlueSoleil_Status_Plugged, AddressOf bsHandler_Status_Plugged
        ' Adapter plug and unplug plus the four device-level events (paired, unpaired, deleted,
        ' found) each get their own handler. A new status event needs a matching line here and in
        ' RemoveAllHandlers.
        AddHandler modBlueSoleil.BlueSoleil_Status_Unplugged, AddressOf bsHandler_Status_Unplugged
        AddHandler modBlueSoleil.BlueSoleil_Status_DevicePaired, AddressOf bsHandler_Status_DevicePaired
        AddHandler modBlueSoleil.BlueSoleil_Status_DeviceUnpaired, AddressOf bsHandler_Status_DeviceUnpaired
        AddHandler modBlueSoleil.BlueSoleil_Status_DeviceDeleted, AddressOf bsHandler_Status_DeviceDeleted
        AddHandler modBlueSoleil.BlueSoleil_Status_DeviceFound, AddressOf bsHandler_Status_DeviceFound

        ' Service connections are tracked separately by direction, so an inbound connect and an
        ' outbound connect reach different handlers even for the same service.
        AddHandler modBlueSoleil.BlueSoleil_Status_ServiceConnectedInbound, AddressOf bsHandler_Status_ServiceConnectedInbound
        AddHandler modBlueSoleil.BlueSoleil_Status_ServiceDisconnectedInbound, AddressOf bsHandler_Status_ServiceDisconnectedInbound
        AddHandler modBlueSoleil.BlueSoleil_Status_ServiceConnectedOutbound, AddressOf bsHandler_Status_ServiceConnectedOutbound
        AddHandler modBlueSoleil.BlueSoleil_Status_ServiceDisconnectedOutbound, AddressOf bsHandler_Status_ServiceDisconnectedOutbound

        'Blue_SoleilFTP
        AddHandler modBlueSoleil_FTP.BlueSoleil_Event_FTP_FoundFolder, AddressOf bsHandler_FTP_FoundFolder
        ' FTP browsing reports folders and files as separate events, so a listing arrives as a
        ' stream of single items to two handlers.
        AddHandler modBlueSoleil_FTP.BlueSoleil_Event_FTP_FoundFile, AddressOf bsHandler_FTP_FoundFile

        'BlueSoleil MAP handlers
        AddHandler BlueSoleil_Event_MAP_MsgIsReceived, AddressOf bsHandler_MAP_MsgIsReceived
        ' The MAP events, like several others below, are written without a module qualifier. The
        ' matching RemoveHandler lines must name them in the same way.
        AddHandler BlueSoleil_Event_MAP_MsgIsSend, AddressOf bsHandler_MAP_MsgIsSend

        'BlueSoleil PAN handlers
        AddHandler modBlueSoleil_PAN.BlueSoleil_Event_PAN_IPchanged, AddressOf bsHandler_PAN_IPchange
        ' PAN has an IP-change event from modBlueSoleil_PAN as well as on/off events, which are
        ' bound to three different handlers.
        AddHandler BlueSoleil_Event_PAN_IsOn, AddressOf bsHandler_PAN_IsOn
        AddHandler BlueSoleil_Event_PAN_IsOff, AddressOf bsHandler_PAN_IsOff

        'BlueSoleil otherprofiles
        AddHandler BlueSoleil_Event_WIFI_IsOn, AddressOf bsHandler_WIFI_IsOn
        ' WIFI and LAN on/off events are bound in the same way as PAN on/off, one handler per
        ' state change.
        AddHandler BlueSoleil_Event_WIFI_IsOff, AddressOf bsHandler_WIFI_IsOff
        AddHandler BlueSoleil_Event_LAN_IsOn, AddressOf bsHandler_LAN_IsOn
        AddHandler BlueSoleil_Event_LAN_IsOff, AddressOf bsHandler_LAN_IsOff

        'BlueSoleil AVRCP
        AddHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_PlayStatus, AddressOf bsHandler_AVRCP_PlayStatusInfo
        ' Album, artist and title arrive as separate AVRCP events, apart from TrackChanged. A
        ' handler for one field sees only that field.
        AddHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackAlbum, AddressOf bsHandler_AVRCP_TrackAlbum
        AddHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackArtist, AddressOf bsHandler_AVRCP_TrackArtist
        AddHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackTitle, AddressOf bsHandler_AVRCP_TrackTitle
        AddHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackChanged, AddressOf bsHandler_AVRCP_TrackChanged
        AddHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_AbsoluteVolume, AddressOf bsHandler_AVRCP_AbsoluteVolume
        AddHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_BatteryStatusChanged, AddressOf bsHandler_AVRCP_BatteryStatus

        'BlueSoleil HFP handlers
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_Ringing, AddressOf bsHandler_HFP_Ringing
        ' Ongoing, outgoing and ringing call states come from modBlueSoleil_HFP. The missed-call
        ' event on the next line is named without that qualifier.
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_OngoingCall, AddressOf bsHandler_HFP_OngoingCall
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_OutgoingCall, AddressOf bsHandler_HFP_OutgoingCall
        AddHandler BlueSoleil_Event_HFP_Missedcall, AddressOf bsHandler_HFP_MissedCall

        ' Phone indicators such as standby, signal, battery and volumes each have their own event.
        ' This keeps each handler small, but any new indicator must be added in both the attach
        ' and the detach lists.
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_Standby, AddressOf bsHandler_HFP_StandBy
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_SignalQuality, AddressOf bsHandler_HFP_SignalQuality
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_BatteryCharge, AddressOf bsHandler_HFP_BatteryCharge
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_SpeakerVolume, AddressOf bsHandler_HFP_SpeakerVolume
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_MicVolume, AddressOf bsHandler_HFP_MicVolume
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ExtCmdInd, AddressOf bsHandler_HFP_ExtCmdInd
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_NetworkAvailable, AddressOf bsHandler_HFP_NetworkAvailable
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_NetworkUnavailable, AddressOf bsHandler_HFP_NetworkUnavailable
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_NetworkOperatorName, AddressOf bsHandler_HFP_NetworkName
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ConnectionReleased, AddressOf bsHandler_HFP_ConnectionReleased
        ' Visual Basic identifiers are not case-sensitive, so Bluesoleil_Event_HFP_CallerID binds
        ' to the same event whatever its declared casing. The matching RemoveHandler line spells
        ' it the same way.
        AddHandler modBlueSoleil_HFP.Bluesoleil_Event_HFP_CallerID, AddressOf bsHandler_HFP_CallerID
        AddHandler modBlueSoleil_HFP.Bluesoleil_Event_HFP_SubscriberPhoneNo, AddressOf bsHandler_HFP_SubscriberNo
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ModelName, AddressOf bsHandler_HFP_ModelName
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ManufacturerName, AddressOf bsHandler_HFP_ManufacturerName
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_CurrentCallInfo, AddressOf bsHandler_HFP_CurrentCallInfo

        ' Roaming start and stop go to separately named handlers (StartRoaming and EndRoaming).
        ' Voice command activation binds to voiceActivation and voiceDeactivation, not to
        ' bsHandler_ methods.
        AddHandler BlueSoleil_Event_HFP_OtherPhoneConnected, AddressOf bsHandler_HFP_SecondPhoneConnected
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_StartRoaming, AddressOf bsHandler_HFP_StartRoaming
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_StopRoaming, AddressOf bsHandler_HFP_EndRoaming
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_VoiceCmdActivated, AddressOf voiceActivation
        AddHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_VoiceCmdDeactivated, AddressOf voiceDeactivation

        'BlueSoleil PBAP handlers
        AddHandler BlueSoleil_Event_PBAP_ContactsListUsable, AddressOf bsHandler_PBAP_ContactsListUsable
        ' PBAP signals both when the contact list can be used and a birthday event. Each is bound
        ' to its own handler.
        AddHandler BlueSoleil_Event_PBAP_IsBirthDay, AddressOf bsHandler_PBAP_IsBirthDay

        'BlueSoleil alarm handlers

        AddHandler BlueSoleil_Event_HFP_ExtPowerBattON, AddressOf alarmExternalPowerOn
        ' The external-power and battery-full alarms are HFP events, but they go to alarm handlers
        ' rather than bsHandler_HFP methods.
        AddHandler BlueSoleil_Event_HFP_ExtPowerBattOFF, AddressOf alarmExternalPowerOff
        AddHandler BlueSoleil_Event_HFP_BatteryIsFull, AddressOf battisFullCharge

        'BlueSoleil error handler
        AddHandler BlueSoleil_Event_ERROR_Return, AddressOf bsHandler_ERROR_Return

    End Sub

    ''' <summary>
    ''' No flag guards this method. For a standard event, RemoveHandler with a delegate that is not
    ''' attached does nothing, so calling it more than once does not throw. RemoveAllHandlers does
    ''' not call it, so detaching the main set leaves any speech handlers attached.
    ''' </summary>
    Private Sub RemoveSpeechHandlers()
        RemoveHandler speechrecognition.MobilePhoneSeepchRecognitionIsOFF, AddressOf speechUnload
        RemoveHandler speechrecognition.MobilePhoneSeepchDial, AddressOf speechDial
        RemoveHandler speechrecognition.MobilePhoneSeepchHangup, AddressOf speechHangup
        RemoveHandler speechrecognition.MobilePhoneSeepchHelp, AddressOf speechHelp
        RemoveHandler speechrecognition.MobilePhoneSeepchDialByName, AddressOf speechDialByName
        RemoveHandler speechrecognition.MobilePhoneSeepchSupp1, AddressOf speechSupp1
        RemoveHandler speechrecognition.MobilePhoneSeepchSupp2, AddressOf speechSupp2
        RemoveHandler speechrecognition.MobilePhoneSeepchSupp3, AddressOf speechSupp3

    End Sub

    ''' <summary>
    ''' Mirrors CreateAllHandlers line for line. Every RemoveHandler must name the same event and
    ''' method as its AddHandler; if a pair is missed, that handler stays attached, and the next
    ''' CreateAllHandlers adds a second copy of it.
    ''' </summary>
    Private Sub RemoveAllHandlers()
        If Not handlersMainDone Then Exit Sub

        ' The flag is cleared before detaching, so a later CreateAllHandlers can attach the full
        ' set again. Clearing it here, instead of only at the end, also stops a second call from
        ' running this list again.
        handlersMainDone = False

        'Handers removal
        RemoveHandler SetIndBlinkOn, AddressOf BlinkIndicatorOn
        ' Same event and method pairs as in CreateAllHandlers. A different method name here would
        ' leave the original handler attached.
        RemoveHandler SetIndBlinkOff, AddressOf BlinkIndicatorOff

        'BlueSoleil status handlers
        RemoveHandler modBlueSoleil.BlueSoleil_Status_Plugged, AddressOf bsHandler_Status_Plugged
        RemoveHandler modBlueSoleil.BlueSoleil_Status_Unplugged, AddressOf bsHandler_Status_Unplugged
        RemoveHandler modBlueSoleil.BlueSoleil_Status_DevicePaired, AddressOf bsHandler_Status_DevicePaired
        RemoveHandler modBlueSoleil.BlueSoleil_Status_DeviceUnpaired, AddressOf bsHandler_Status_DeviceUnpaired
        RemoveHandler modBlueSoleil.BlueSoleil_Status_DeviceDeleted, AddressOf bsHandler_Status_DeviceDeleted
        RemoveHandler modBlueSoleil.BlueSoleil_Status_DeviceFound, AddressOf bsHandler_Status_DeviceFound

        ' Inbound and outbound service handlers are removed in the same order they were added. The
        ' order itself is not required, only that each pair is present.
        RemoveHandler modBlueSoleil.BlueSoleil_Status_ServiceConnectedInbound, AddressOf bsHandler_Status_ServiceConnectedInbound
        RemoveHandler modBlueSoleil.BlueSoleil_Status_ServiceDisconnectedInbound, AddressOf bsHandler_Status_ServiceDisconnectedInbound
        RemoveHandler modBlueSoleil.BlueSoleil_Status_ServiceConnectedOutbound, AddressOf bsHandler_Status_ServiceConnectedOutbound
        RemoveHandler modBlueSoleil.BlueSoleil_Status_ServiceDisconnectedOutbound, AddressOf bsHandler_Status_ServiceDisconnectedOutbound

        'Blue_SoleilFTP
        RemoveHandler modBlueSoleil_FTP.BlueSoleil_Event_FTP_FoundFolder, AddressOf bsHandler_FTP_FoundFolder
        RemoveHandler modBlueSoleil_FTP.BlueSoleil_Event_FTP_FoundFile, AddressOf bsHandler_FTP_FoundFile

        'BlueSoleil MAP handlers
        RemoveHandler BlueSoleil_Event_MAP_MsgIsReceived, AddressOf bsHandler_MAP_MsgIsReceived
        RemoveHandler BlueSoleil_Event_MAP_MsgIsSend, AddressOf bsHandler_MAP_MsgIsSend

        'BlueSoleil PAN handlers
        RemoveHandler modBlueSoleil_PAN.BlueSoleil_Event_PAN_IPchanged, AddressOf bsHandler_PAN_IPchange
        RemoveHandler BlueSoleil_Event_PAN_IsOn, AddressOf bsHandler_PAN_IsOn
        RemoveHandler BlueSoleil_Event_PAN_IsOff, AddressOf bsHandler_PAN_IsOff

        'BlueSoleil otherprofiles
        RemoveHandler BlueSoleil_Event_WIFI_IsOn, AddressOf bsHandler_WIFI_IsOn
        RemoveHandler BlueSoleil_Event_WIFI_IsOff, AddressOf bsHandler_WIFI_IsOff
        RemoveHandler BlueSoleil_Event_LAN_IsOn, AddressOf bsHandler_LAN_IsOn
        RemoveHandler BlueSoleil_Event_LAN_IsOff, AddressOf bsHandler_LAN_IsOff

        'BlueSoleil AVRCP
        RemoveHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_PlayStatus, AddressOf bsHandler_AVRCP_PlayStatusInfo
        RemoveHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackAlbum, AddressOf bsHandler_AVRCP_TrackAlbum
        RemoveHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackArtist, AddressOf bsHandler_AVRCP_TrackArtist
        RemoveHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackTitle, AddressOf bsHandler_AVRCP_TrackTitle
        RemoveHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_TrackChanged, AddressOf bsHandler_AVRCP_TrackChanged
        RemoveHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_AbsoluteVolume, AddressOf bsHandler_AVRCP_AbsoluteVolume
        RemoveHandler modBlueSoleil_AVRCP.BlueSoleil_Event_AVRCP_BatteryStatusChanged, AddressOf bsHandler_AVRCP_BatteryStatus

        'BlueSoleil HFP handlers
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_Ringing, AddressOf bsHandler_HFP_Ringing
        ' HFP call-state handlers are detached here, so no call events reach this class after this
        ' method runs, until CreateAllHandlers is called again.
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_OngoingCall, AddressOf bsHandler_HFP_OngoingCall
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_OutgoingCall, AddressOf bsHandler_HFP_OutgoingCall
        RemoveHandler BlueSoleil_Event_HFP_Missedcall, AddressOf bsHandler_HFP_MissedCall

        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_Standby, AddressOf bsHandler_HFP_StandBy
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_SignalQuality, AddressOf bsHandler_HFP_SignalQuality
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_BatteryCharge, AddressOf bsHandler_HFP_BatteryCharge
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_SpeakerVolume, AddressOf bsHandler_HFP_SpeakerVolume
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_MicVolume, AddressOf bsHandler_HFP_MicVolume
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ExtCmdInd, AddressOf bsHandler_HFP_ExtCmdInd
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_NetworkAvailable, AddressOf bsHandler_HFP_NetworkAvailable
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_NetworkUnavailable, AddressOf bsHandler_HFP_NetworkUnavailable
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_NetworkOperatorName, AddressOf bsHandler_HFP_NetworkName
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ConnectionReleased, AddressOf bsHandler_HFP_ConnectionReleased
        ' Same mixed-case event names as in CreateAllHandlers. They resolve to the same events, so
        ' these removals match those additions.
        RemoveHandler modBlueSoleil_HFP.Bluesoleil_Event_HFP_CallerID, AddressOf bsHandler_HFP_CallerID
        RemoveHandler modBlueSoleil_HFP.Bluesoleil_Event_HFP_SubscriberPhoneNo, AddressOf bsHandler_HFP_SubscriberNo
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ModelName, AddressOf bsHandler_HFP_ModelName
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_ManufacturerName, AddressOf bsHandler_HFP_ManufacturerName
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_CurrentCallInfo, AddressOf bsHandler_HFP_CurrentCallInfo

        RemoveHandler BlueSoleil_Event_HFP_OtherPhoneConnected, AddressOf bsHandler_HFP_SecondPhoneConnected
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_StartRoaming, AddressOf bsHandler_HFP_StartRoaming
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_StopRoaming, AddressOf bsHandler_HFP_EndRoaming
        ' The voice command handlers are detached together with the main set. The
        ' speech-recognition handlers are detached only by RemoveSpeechHandlers.
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_VoiceCmdActivated, AddressOf voiceActivation
        RemoveHandler modBlueSoleil_HFP.BlueSoleil_Event_HFP_VoiceCmdDeactivated, AddressOf voiceDeactivation

        'BlueSoleil PBAP handlers
        RemoveHandler BlueSoleil_Event_PBAP_ContactsListUsable, AddressOf bsHandler_PBAP_ContactsListUsable
        RemoveHandler BlueSoleil_Event_PBAP_IsBirthDay, AddressOf bsHandler_PBAP_IsBirthDay

        'BlueSoleil alarm handlers
        RemoveHandler BlueSoleil_Event_HFP_ExtPowerBattON, AddressOf alarmExternalPowerOn
        RemoveHandler BlueSoleil_Event_HFP_ExtPowerBattOFF, AddressOf alarmExternalPowerOff
        RemoveHandler BlueSoleil_Event_HFP_BatteryIsFull, AddressOf battisFullCharge

        'BlueSoleil error handler
        RemoveHandler BlueSoleil_Event_ERROR_Return, AddressOf bsHandler_ERROR_Return

    End Sub

#End Region

    ''' <summary>
    ''' Only two strings can be returned. For example, when Is64BitOperatingSystem is True, the
    ''' result is "64 Bits"; otherwise it is "32 Bits".
    ''' </summary>
    Public Function GetOSArchitecture() As String
        ' The operating system is asked, not the process, so a 32-bit process on a 64-bit system
        ' still gets "64 Bits".
        Return If(System.Environment.Is64BitOperatingSystem, "64 Bits", "32 Bits")
    End Function

End Class
