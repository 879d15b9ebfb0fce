Partial Public Class RRExtension

#Region "Phone state"
    ''' <summary>
    ''' Set by CreateAllHandlers and cleared by RemoveAllHandlers, so the event subscriptions are
    ''' attached at most once at a time.
    ''' </summary>
    Dim handlersMainDone As Boolean
    ''' <summary>
    ''' Never created in this class, so the ringing and call-state code checks it for Nothing before
    ''' starting or stopping it.
    ''' </summary>
    Dim timer3 As Timers.Timer
    ''' <summary>timer1 asks the phone for battery and signal, timer2 checks that the HFP link is there.</summary>
    Dim WithEvents timer1, timer2 As Timers.Timer
    ''' <summary>
    ''' NumberOfDeviceFound grows by one on each DeviceFound event, and nothing here resets it;
    ''' timerBatteryCounter counts the ticks of timer1.
    ''' </summary>
    Dim timerBatteryCounter, NumberOfDeviceFound As Integer
    ''' <summary>
    ''' One flag per service, set and cleared by SetServiceFlag; hfpIsActive is also cleared by
    ''' bsHandler_HFP_ConnectionReleased.
    ''' </summary>
    Dim hfpIsActive, a2dpIsActive, avrcpIsActive, mapIsActive, sppIsActive, panIsActive, ftpIsActive As Boolean
    Dim hfpCallIsActive, IncomingCall, hfpNetworkAvailable, hfpIsRoaming, SpeechRecognitionIsActive, ExternalPowerIsConnected, BatteryFullCharge As Boolean
    Dim hfpStatusStr, PhoneStatus, CurrentCallInfo, hfpATCmdResult, hfpNetworkName, hfpCallerIDno, hfpCallerIDname As String
    Dim hfpSubscriberNo, hfpSubscriberName, hfpModelName, hfpManufacturerNameParsed, SpeechRecognizedIs, panIPaddress As String
    ''' <summary>
    ''' Values are stored as the events deliver them, with no range check; hfpBatteryPctOld keeps
    ''' the value from before the latest battery event.
    ''' </summary>
    Dim hfpSignalPct, hfpBatteryPct, hfpBatteryPctOld, hfpSpeakerVolumePct, hfpMicVolumePct, avrcpAbsVolPct As Integer
    Dim AVRCP_status, AVRCP_lblAVtrackpos, AVRCP_lblAVtracklen, AVRCP_lblAValbum, AVRCP_lblAVartist, AVRCP_lblAVtitle As String
    Dim avrcpIsPlaying, mapMsgReceived, PhoneBookSyncInProgress As Boolean
    Dim MsgNumberOfNewUnread, PhoneBookEntryCount As Integer
    Dim MsgReceivedType As String
    ''' <summary>
    ''' Each birthday event appends a name, duplicates included, and nothing here clears the list.
    ''' </summary>
    Dim cardBirthday As New List(Of String)
    ' Read by labels and indicators; nothing sets them yet.
    Dim IsmiNumber, ImeiNumber, PhoneTime, PhoneDate, startPluginTimeStr, OldPlayerStatus, OldMainVolume, hfpdevicetype, SpeechToNumberError As String
    Dim lblDeviceLink, lblDeviceRcvd, lblDeviceSent, lblDeviceRSSI, lblDeviceAddress As String
    Dim hfpTimerInit, sppCOMMportNum, vcarIdPh As Integer
    Dim panGetUpDownStatsBytesSent, panGetUpDownStatsBytesReceived As Long
    Dim vcardInPBList, msgAttachExist, SmsUnreadOnly, avrcpBrowsingOk, AVRCP_mute, AVRCP_repeat, AVRCP_shuffle, hfpDeviceIsActive As Boolean
#End Region

    ''' <summary>
    ''' The timers are created here but not started; SetServiceFlag starts them when HFP connects,
    ''' polling every 30 s and checking the link every 5 s, and ConnectionReleased stops them.
    ''' </summary>
    Public Sub New()
        SDK = New RRSDK
        speechrecognition = New ClassSpeechRecognition
        timer1 = New Timers.Timer(30000)
        timer2 = New Timers.Timer(5000)
    End Sub

    ''' <summary>
    ''' Each tick sends the standard AT+CBC battery-charge and AT+CSQ signal-quality queries over
    ''' the HFP link.
    ''' </summary>
    Private Sub timer1_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles timer1.Elapsed
        timerBatteryCounter += 1
        BluetoothStack.Send("HFP", "AT+CBC")
        BluetoothStack.Send("HFP", "AT+CSQ")
    End Sub

    ''' <summary>
    ''' The link check stops itself: ConnectionReleased stops both timers, so after one missed check
    ''' neither timer runs until HFP connects again.
    ''' </summary>
    Private Sub timer2_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles timer2.Elapsed
        If Not BluetoothStack.IsConnected("HFP") Then bsHandler_HFP_ConnectionReleased()
    End Sub

    ''' <summary>The contact photo of that number, "" when there is none.</summary>
    Private Function BlueSoleil_BS_PBAP_GetImageFromNumber(ByVal number As String) As String
        ' The number is used as given, so a number "0123" with extension "jpg" looks for
        ' sPhotoPath & "0123.jpg", and a number stored in another form finds no photo.
        Dim photo = sPhotoPath & number & "." & sPhotoExtension
        Return If(IO.File.Exists(photo), photo, "")
    End Function

#Region "Status handlers"
    Private Sub bsHandler_Status_Plugged()
        ToLog("Bluetooth dongle is plugged")
    End Sub

    ''' <summary>
    ''' An unplugged dongle takes every service down, and each one goes through SetServiceFlag, so
    ''' each is logged and the HFP timers stop.
    ''' </summary>
    Private Sub bsHandler_Status_Unplugged()
        ToLog("Bluetooth dongle is unplugged")
        For Each service In {"HFP", "A2DP", "AVRCP", "MAP", "SPP", "PAN", "FTP"}
            SetServiceFlag(service, False)
        Next
    End Sub

    Private Sub bsHandler_Status_DevicePaired(ByVal device As String)
        ToLog("Device is paired: " & device)
    End Sub

    Private Sub bsHandler_Status_DeviceUnpaired(ByVal device As String)
        ToLog("Device is unpaired: " & device)
    End Sub

    Private Sub bsHandler_Status_DeviceDeleted(ByVal device As String)
        ToLog("Device is deleted: " & device)
    End Sub

    Private Sub bsHandler_Status_DeviceFound(ByVal device As String)
        NumberOfDeviceFound += 1
    End Sub

    ''' <summary>
    ''' Inbound and outbound connections are handled the same way; only the service name matters.
    ''' </summary>
    Private Sub bsHandler_Status_ServiceConnectedInbound(ByVal service As String)
        SetServiceFlag(service, True)
    End Sub

    Private Sub bsHandler_Status_ServiceDisconnectedInbound(ByVal service As String)
        SetServiceFlag(service, False)
    End Sub

    Private Sub bsHandler_Status_ServiceConnectedOutbound(ByVal service As String)
        SetServiceFlag(service, True)
    End Sub

    Private Sub bsHandler_Status_ServiceDisconnectedOutbound(ByVal service As String)
        SetServiceFlag(service, False)
    End Sub

    ''' <summary>
    ''' A name outside the seven listed is only logged. For HFP, a disconnect is handed to
    ''' bsHandler_HFP_ConnectionReleased and returns early, while a connect sets the status and
    ''' starts both timers; starting a timer that already runs has no further effect.
    ''' </summary>
    Private Sub SetServiceFlag(ByVal service As String, ByVal connected As Boolean)
        ToLog(service & If(connected, " is connected", " is disconnected"))
        Select Case service
            Case "HFP"
                If Not connected Then
                    bsHandler_HFP_ConnectionReleased()
                    Exit Sub
                End If
                hfpIsActive = True
                hfpStatusStr = "Connected"
                timer1.Start()
                timer2.Start()
            Case "A2DP" : a2dpIsActive = connected
            Case "AVRCP" : avrcpIsActive = connected
            Case "MAP" : mapIsActive = connected
            Case "SPP" : sppIsActive = connected
            Case "PAN" : panIsActive = connected
            Case "FTP" : ftpIsActive = connected
        End Select
    End Sub
#End Region

#Region "HFP handlers"
    ''' <summary>
    ''' IncomingCall stays True until one of the call-state handlers below calls SetCallState.
    ''' </summary>
    Private Sub bsHandler_HFP_Ringing()
        IncomingCall = True
        PhoneStatus = "Ringing"
        If timer3 IsNot Nothing Then timer3.Start()
    End Sub

    ''' <summary>
    ''' Shared by the ongoing, outgoing, missed and standby handlers, so each of them ends the
    ''' ringing state and stops timer3 in the same way.
    ''' </summary>
    Private Sub SetCallState(ByVal callIsActive As Boolean, ByVal status As String)
        hfpCallIsActive = callIsActive
        IncomingCall = False
        PhoneStatus = status
        If timer3 IsNot Nothing Then timer3.Stop()
    End Sub

    Private Sub bsHandler_HFP_OngoingCall()
        SetCallState(True, "OngoingCall")
    End Sub

    Private Sub bsHandler_HFP_OutgoingCall()
        SetCallState(True, "OutgoingCall")
    End Sub

    Private Sub bsHandler_HFP_MissedCall()
        SetCallState(False, "MissedCall")
    End Sub

    ''' <summary>
    ''' Standby also drops the current call details, which only bsHandler_HFP_CurrentCallInfo sets
    ''' again.
    ''' </summary>
    Private Sub bsHandler_HFP_StandBy()
        SetCallState(False, "StandBy")
        CurrentCallInfo = ""
    End Sub

    Private Sub bsHandler_HFP_SignalQuality(ByVal pct As Integer)
        hfpSignalPct = pct
    End Sub

    ''' <summary>
    ''' The old value is copied first, so a reading of 80 followed by 75 leaves hfpBatteryPctOld at
    ''' 80 and hfpBatteryPct at 75.
    ''' </summary>
    Private Sub bsHandler_HFP_BatteryCharge(ByVal pct As Integer)
        hfpBatteryPctOld = hfpBatteryPct
        hfpBatteryPct = pct
    End Sub

    Private Sub bsHandler_HFP_SpeakerVolume(ByVal pct As Integer)
        hfpSpeakerVolumePct = pct
    End Sub

    Private Sub bsHandler_HFP_MicVolume(ByVal pct As Integer)
        hfpMicVolumePct = pct
    End Sub

    Private Sub bsHandler_HFP_ExtCmdInd(ByVal result As String)
        hfpATCmdResult = result
    End Sub

    Private Sub bsHandler_HFP_NetworkAvailable()
        hfpNetworkAvailable = True
    End Sub

    Private Sub bsHandler_HFP_NetworkUnavailable()
        hfpNetworkAvailable = False
    End Sub

    Private Sub bsHandler_HFP_NetworkName(ByVal name As String)
        hfpNetworkName = name
    End Sub

    Private Sub bsHandler_HFP_ConnectionReleased()
        hfpIsActive = False
        timer1.Stop()
        timer2.Stop()
    End Sub

    Private Sub bsHandler_HFP_CallerID(ByVal number As String, ByVal name As String)
        ' Only the caller number is reformatted; with a formatter made from "00", "44" and "0",
        ' "+441234" and "00441234" both become "01234". The subscriber number below is kept as
        ' received.
        hfpCallerIDno = hfpCallerIDnoFormatted.Format(number)
        hfpCallerIDname = name
    End Sub

    Private Sub bsHandler_HFP_SubscriberNo(ByVal number As String, ByVal name As String)
        hfpSubscriberNo = number
        hfpSubscriberName = name
    End Sub

    Private Sub bsHandler_HFP_ModelName(ByVal name As String)
        hfpModelName = name
    End Sub

    Private Sub bsHandler_HFP_ManufacturerName(ByVal name As String)
        hfpManufacturerNameParsed = name
    End Sub

    Private Sub bsHandler_HFP_CurrentCallInfo(ByVal info As String)
        CurrentCallInfo = info
    End Sub

    ''' <summary>
    ''' Switches between phone 1 and phone 2; any value other than 1, including 0, becomes 1.
    ''' </summary>
    Private Sub bsHandler_HFP_SecondPhoneConnected()
        PhoneCheckedIs = If(PhoneCheckedIs = 1, 2, 1)
    End Sub

    Private Sub bsHandler_HFP_StartRoaming()
        hfpIsRoaming = True
    End Sub

    Private Sub bsHandler_HFP_EndRoaming()
        hfpIsRoaming = False
    End Sub

    Private Sub voiceActivation()
        SpeechRecognitionIsActive = True
    End Sub

    Private Sub voiceDeactivation()
        SpeechRecognitionIsActive = False
    End Sub

    Private Sub alarmExternalPowerOn()
        ExternalPowerIsConnected = True
    End Sub

    Private Sub alarmExternalPowerOff()
        ExternalPowerIsConnected = False
    End Sub

    Private Sub battisFullCharge()
        BatteryFullCharge = True
    End Sub

    ''' <summary>
    ''' The indicator name is appended to the host command unchanged.
    ''' </summary>
    Private Sub BlinkIndicatorOn(ByVal indicator As String)
        SDK.Execute("BLINKON;" & indicator, False)
    End Sub

    Private Sub BlinkIndicatorOff(ByVal indicator As String)
        SDK.Execute("BLINKOFF;" & indicator, False)
    End Sub
#End Region

#Region "AVRCP handlers"
    ''' <summary>
    ''' Only the exact lowercase text "play" counts as playing; any other status, such as "pause",
    ''' leaves avrcpIsPlaying False.
    ''' </summary>
    Private Sub bsHandler_AVRCP_PlayStatusInfo(ByVal status As String, ByVal position As String, ByVal length As String)
        AVRCP_status = status
        avrcpIsPlaying = (status = "play")
        AVRCP_lblAVtrackpos = position
        AVRCP_lblAVtracklen = length
    End Sub

    Private Sub bsHandler_AVRCP_TrackAlbum(ByVal album As String)
        AVRCP_lblAValbum = album
    End Sub

    Private Sub bsHandler_AVRCP_TrackArtist(ByVal artist As String)
        AVRCP_lblAVartist = artist
    End Sub

    Private Sub bsHandler_AVRCP_TrackTitle(ByVal title As String)
        AVRCP_lblAVtitle = title
    End Sub

    ''' <summary>
    ''' A new track clears album, artist and title until their own events arrive, but keeps the last
    ''' position and length.
    ''' </summary>
    Private Sub bsHandler_AVRCP_TrackChanged()
        AVRCP_lblAValbum = ""
        AVRCP_lblAVartist = ""
        AVRCP_lblAVtitle = ""
    End Sub

    Private Sub bsHandler_AVRCP_AbsoluteVolume(ByVal pct As Integer)
        avrcpAbsVolPct = pct
    End Sub

    ''' <summary>
    ''' "FULL_CHARGE" counts as external power as well; any other status clears both flags.
    ''' </summary>
    Private Sub bsHandler_AVRCP_BatteryStatus(ByVal status As String)
        ExternalPowerIsConnected = (status = "EXTERNAL" OrElse status = "FULL_CHARGE")
        BatteryFullCharge = (status = "FULL_CHARGE")
    End Sub
#End Region

#Region "MAP, PBAP, FTP, PAN and error handlers"
    ''' <summary>
    ''' Each message adds one to the unread count, and nothing here lowers it.
    ''' </summary>
    Private Sub bsHandler_MAP_MsgIsReceived(ByVal number As String, ByVal dateTime As String, ByVal msgType As String)
        mapMsgReceived = True
        MsgNumberOfNewUnread += 1
        MsgReceivedType = msgType
        ' Two SETVAR commands go in one string, separated by "||"; the popup line chains a popup,
        ' a list clear, the message type and the sender number in the same way.
        SDK.Execute("SETVAR;MOBILEPHONE_SMSFROMNUMBER;" & number & "||SETVAR;MOBILEPHONE_SMSFROMDATETIME;" & dateTime, False)
        If Not TempPluginSettings.PhoneNoSMSPopupInfo Then SDK.Execute("POPUP;MOBILEPHONE_MESSAGEBOX.SKIN;5||CLCLEAR;ALL||SETVAR;MOBILEPHONE_INFO;" & msgType & "||CLADD;" & number, False)
    End Sub

    Private Sub bsHandler_MAP_MsgIsSend(ByVal info As String)
        SDK.Execute("SETVAR;MOBILEPHONE_SMSINFO;" & info, False)
    End Sub

    ''' <summary>
    ''' The phone-book sync is marked finished when the list becomes usable.
    ''' </summary>
    Private Sub bsHandler_PBAP_ContactsListUsable(ByVal count As Integer)
        PhoneBookSyncInProgress = False
        PhoneBookEntryCount = count
    End Sub

    Private Sub bsHandler_PBAP_IsBirthDay(ByVal name As String)
        cardBirthday.Add(name)
    End Sub

    ''' <summary>
    ''' Folders and files go into the same list file, with the name used for both entries of each
    ''' line.
    ''' </summary>
    Private Sub bsHandler_FTP_FoundFolder(ByVal name As String)
        AddCustomList(MainPath & "Obex\FTP.lst", name, name, "")
    End Sub

    Private Sub bsHandler_FTP_FoundFile(ByVal name As String)
        AddCustomList(MainPath & "Obex\FTP.lst", name, name, "")
    End Sub

    Private Sub bsHandler_PAN_IPchange(ByVal ipAddress As String)
        panIPaddress = ipAddress
    End Sub

    ''' <summary>
    ''' All six PAN, WIFI and LAN handlers go through this method, so MOBILEPHONE_INFO shows only
    ''' the latest change, while the log keeps each one.
    ''' </summary>
    Private Sub NetworkInfo(ByVal text As String)
        ToLog(text)
        SDK.Execute("SETVAR;MOBILEPHONE_INFO;" & text, False)
    End Sub

    Private Sub bsHandler_PAN_IsOn()
        NetworkInfo("PAN is on")
    End Sub

    Private Sub bsHandler_PAN_IsOff()
        NetworkInfo("PAN is off")
    End Sub

    Private Sub bsHandler_WIFI_IsOn()
        NetworkInfo("WIFI is on")
    End Sub

    Private Sub bsHandler_WIFI_IsOff()
        NetworkInfo("WIFI is off")
    End Sub

    Private Sub bsHandler_LAN_IsOn()
        NetworkInfo("LAN is on")
    End Sub

    Private Sub bsHandler_LAN_IsOff()
        NetworkInfo("LAN is off")
    End Sub

    ''' <summary>
    ''' The error is written both to this plug-in's log and to the host's log.
    ''' </summary>
    Private Sub bsHandler_ERROR_Return(ByVal errorText As String)
        ToLog("Error: " & errorText)
        SDK.RRlog("Error: " & errorText)
    End Sub
#End Region

#Region "Speech handlers"
    ''' <summary>
    ''' Raised by ClassSpeechRecognition.unload, which also sets that class's SpeechIsActive to
    ''' False.
    ''' </summary>
    Private Sub speechUnload()
        SpeechRecognitionIsActive = False
    End Sub

    ''' <summary>
    ''' The recognized number goes into dialNumber as heard, without the caller-ID formatting; the
    ''' other speech handlers only record the heard text.
    ''' </summary>
    Private Sub speechDial(ByVal number As String)
        SpeechRecognizedIs = number
        dialNumber = number
    End Sub

    Private Sub speechHangup(ByVal heard As String)
        SpeechRecognizedIs = heard
    End Sub

    Private Sub speechHelp(ByVal heard As String)
        SpeechRecognizedIs = heard
    End Sub

    Private Sub speechDialByName(ByVal heard As String)
        SpeechRecognizedIs = heard
    End Sub

    Private Sub speechSupp1(ByVal heard As String)
        SpeechRecognizedIs = heard
    End Sub

    Private Sub speechSupp2(ByVal heard As String)
        SpeechRecognizedIs = heard
    End Sub

    Private Sub speechSupp3(ByVal heard As String)
        SpeechRecognizedIs = heard
    End Sub
#End Region

End Class
