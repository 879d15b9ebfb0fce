Imports System.IO
Imports Xunit

''' <summary>Labels and indicators, and what the phone's events change in them.</summary>
Public Class PhoneTests
    Inherits PluginTest

    <Fact>
    Public Sub LabelsAndIndicatorsShowThePluginState()
        ' Slider image paths start with this host variable, as the indicator assert near the end
        ' shows.
        RRSDK.Variables("SKINPATH") = "/skin/"
        Dim saved = Settings()
        saved.PhoneDeviceName = "First"
        saved.PhoneDeviceName2 = "Second"
        Start(saved)
        dialNumber = "0612"
        ' The length label counts characters, so "0612" gives "4".
        Assert.Equal({"0612", "4"}, {Label("mobilephone_dialbox"), Label("mobilephone_dialboxlenght")})
        Assert.Equal("First", Label("mobilephone_phonedevicename"))
        ' Setting the selected-phone number to 2 makes the device-name label follow
        ' PhoneDeviceName2 instead of PhoneDeviceName.
        PhoneCheckedIs = 2
        Assert.Equal("Second", Label("mobilephone_phonedevicename"))
        Assert.Equal("False", Ind("mobilephone_settings_changed"))
        ' Changing one value in TempPluginSettings flips the changed indicator, which read False
        ' right after start.
        TempPluginSettings.RunOnStart = True
        Assert.Equal({"True", "True"}, {Ind("mobilephone_settings_changed"), Ind("mobilephone_runonstart")})
        Assert.Equal("False", Ind("mobilephone_phonepb"))
        ' The indicator depends only on the file existing, so even an empty phonebook file turns
        ' it True.
        File.WriteAllText(Folder & "PhoneBook/MobilePhone_PB.txt", "")
        Assert.Equal("True", Ind("mobilephone_phonepb"))
        ' Before any battery report, the battery indicator points to slider 0.
        Assert.Equal("/skin/Sliders\MOBILEPHONE_SLIDER_0.png", Ind("mobilephone_batterystrength"))
        ' Unknown label and indicator names both give "" rather than failing.
        Assert.Equal({"", ""}, {Label("no_such_label"), Ind("no_such_indicator")})
    End Sub

    <Fact>
    Public Sub TheTimerAsksThePhoneForBatteryAndSignal()
        RRSDK.Variables("SKINPATH") = "/skin/"
        StartConnected()
        Dim phone = BluetoothStack.Device("MyPhone")
        phone.Battery = 65
        phone.Signal = 100
        ' timer1 is reached by reflection, and its interval is cut to 50 ms so the poll fires well
        ' within WaitFor's 10 seconds. The stack answers AT+CBC and AT+CSQ sent over HFP with the
        ' phone's Battery and Signal.
        Dim timer1 = CType(PrivateField("timer1"), Timers.Timer)
        timer1.Interval = 50
        ' The answers arrive on the timer's thread, so the test polls the signal label instead of
        ' asserting at once.
        WaitFor(Function() Label("mobilephone_signalstrength") = "100")
        Assert.Equal("65", Label("mobilephone_batterystrength"))
        ' A battery of 65 maps to slider 3 and a signal of 100 to slider 5.
        Assert.Equal("/skin/Sliders\MOBILEPHONE_SLIDER_3.png", Ind("mobilephone_batterystrength"))
        Assert.Equal("/skin/Sliders\MOBILEPHONE_SLIDER_5.png", Ind("mobilephone_signalstrength"))
        Assert.NotEqual("0", Label("mobilephone_timer1"))
    End Sub

    <Fact>
    Public Sub ACallRingsIsAnsweredAndEnds()
        StartConnected()
        Dim ring = CType(PrivateField("timer3"), Timers.Timer)
        ' timer3, the ring timer, runs at 3000 ms and is enabled by the ringing event.
        Assert.Equal(3000.0, ring.Interval)
        Phone("BlueSoleil_Event_HFP_Ringing")
        Assert.Equal({"True", "Ringing"}, {Ind("mobilephone_incommingcall"), Label("mobilephone_phonestatus")})
        Assert.True(ring.Enabled)
        Assert.Contains("BLINKON;mobilephone_incommingcall", Commands())
        ' Both "+44" and "0044" numbers are shown with the prefix replaced by a leading 0, while
        ' the "+33" number further down stays as sent.
        Phone("Bluesoleil_Event_HFP_CallerID", "+447700900123", "Alice")
        Assert.Equal({"07700900123", "Alice"}, {Label("mobilephone_callerid"), Label("mobilephone_callername")})
        Phone("Bluesoleil_Event_HFP_CallerID", "00447700900123", "Alice")
        Assert.Equal("07700900123", Label("mobilephone_callerid"))
        Phone("Bluesoleil_Event_HFP_CallerID", "+33612345678", "Bob")
        Assert.Equal("+33612345678", Label("mobilephone_callerid"))
        ' An ongoing call stops the ring timer and clears the incoming-call indicator. The
        ' call-info label holds the raw string sent with the event.
        Phone("BlueSoleil_Event_HFP_OngoingCall")
        Phone("BlueSoleil_Event_HFP_CurrentCallInfo", "1,1,0,0,0")
        Assert.Equal({"True", "False", "1,1,0,0,0"}, {Ind("mobilephone_incall"), Ind("mobilephone_incommingcall"), Label("mobilephone_currentcallinfo")})
        Assert.False(ring.Enabled)
        ' Standby resets the communicating label and empties the call info.
        Phone("BlueSoleil_Event_HFP_Standby")
        Assert.Equal({"False", "StandBy", ""}, {Label("mobilephone_communicating"), Label("mobilephone_phonestatus"), Label("mobilephone_currentcallinfo")})
        Assert.Contains("BLINKOFF;mobilephone_incommingcall", Commands())
    End Sub

    <Fact>
    Public Sub NetworkSignalBatteryAndRoaming()
        StartConnected()
        Phone("BlueSoleil_Event_HFP_NetworkAvailable")
        Phone("BlueSoleil_Event_HFP_NetworkOperatorName", "Carrier")
        ' Two battery reports in a row keep both values: 50 then 40 leaves "40" as current and
        ' "50" as the previous value.
        Phone("BlueSoleil_Event_HFP_SignalQuality", 80)
        Phone("BlueSoleil_Event_HFP_BatteryCharge", 50)
        Phone("BlueSoleil_Event_HFP_BatteryCharge", 40)
        Phone("BlueSoleil_Event_HFP_StartRoaming")
        Assert.Equal({"True", "Carrier", "80", "40", "50", "R"}, {Label("mobilephone_networkavail"), Label("mobilephone_networkname"), Label("mobilephone_signalstrength"),
                     Label("mobilephone_batterystrength"), Label("mobilephone_batterystrengthold"), Label("mobilephone_isroaming")})
        Phone("BlueSoleil_Event_HFP_NetworkUnavailable")
        Phone("BlueSoleil_Event_HFP_StopRoaming")
        Assert.Equal({"False", ""}, {Label("mobilephone_networkavail"), Label("mobilephone_isroaming")})
        ' FULL_CHARGE sets both the charging and full labels, and NORMAL clears both.
        Phone("BlueSoleil_Event_AVRCP_BatteryStatusChanged", "FULL_CHARGE")
        Assert.Equal({"True", "True"}, {Label("mobilephone_batterycharging"), Label("mobilephone_batteryisfull")})
        Phone("BlueSoleil_Event_AVRCP_BatteryStatusChanged", "NORMAL")
        Assert.Equal({"False", "False"}, {Label("mobilephone_batterycharging"), Label("mobilephone_batteryisfull")})
    End Sub

    <Fact>
    Public Sub MediaPlaysAndChangesTrack()
        StartConnected()
        ' The play-status values are status, position and length. The status label shows them
        ' upper-cased, and the indicator is True only while playing.
        Phone("BlueSoleil_Event_AVRCP_PlayStatus", "play", "10", "200")
        Phone("BlueSoleil_Event_AVRCP_TrackTitle", "Song")
        Phone("BlueSoleil_Event_AVRCP_TrackArtist", "Band")
        Assert.Equal({"PLAY", "True", "10", "200", "Song", "Band"}, {Label("mobilephone_avrcp_status"), Ind("mobilephone_avrstatus"),
                     Label("currenttracktime"), Label("tracktime"), Label("trackname"), Label("tagartist")})
        ' A track change empties the title and artist labels until new tags arrive.
        Phone("BlueSoleil_Event_AVRCP_TrackChanged")
        Phone("BlueSoleil_Event_AVRCP_PlayStatus", "pause", "0", "180")
        Assert.Equal({"PAUSE", "False", "", ""}, {Label("mobilephone_avrcp_status"), Ind("mobilephone_avrstatus"), Label("trackname"), Label("tagartist")})
    End Sub

    <Fact>
    Public Sub MessagesContactsAndBirthdays()
        StartConnected()
        ' The values are the sender's number, the time and the message type. The found counter
        ' rises by one for each message.
        Phone("BlueSoleil_Event_MAP_MsgIsReceived", "+447700900123", "20261214T1200", "SMS")
        Assert.Equal({"True", "SMS"}, {Ind("mobilephone_messagereceived"), Ind("mobilephone_messagereceivedtype")})
        Assert.Equal({"1", "+447700900123", "20261214T1200"}, {Label("mobilephone_numberofsmsfound"), Label("mobilephone_smsfromnumber"), Label("mobilephone_smsfromdatetime")})
        Assert.Contains("POPUP;MOBILEPHONE_MESSAGEBOX.SKIN;5", Commands())
        ' The popup setting suppresses only the popup; the counter still rises. Commands are
        ' cleared first so DoesNotContain sees only what this message produced.
        TempPluginSettings.PhoneNoSMSPopupInfo = True
        RRSDK.Commands.Clear()
        Phone("BlueSoleil_Event_MAP_MsgIsReceived", "+447700900124", "20261214T1300", "SMS")
        Assert.Equal("2", Label("mobilephone_numberofsmsfound"))
        Assert.DoesNotContain("POPUP", Commands())
        Phone("BlueSoleil_Event_MAP_MsgIsSend", "Sent to Alice")
        Assert.Equal("Sent to Alice", Label("mobilephone_smsinfo"))
        ' The contact count from the phonebook transfer goes to the label, and the synchronizing
        ' indicator drops to False.
        Phone("BlueSoleil_Event_PBAP_ContactsListUsable", 42)
        Assert.Equal({"42", "False"}, {Label("mobilephone_contactsfromphone"), Ind("mobilephone_synchronizing")})
        ' The birthday label reads "No Birthday" until an IsBirthDay event arrives.
        Assert.Equal("No Birthday", Label("mobilephone_isbirthday"))
        Phone("BlueSoleil_Event_PBAP_IsBirthDay", "Alice")
        Assert.Equal({"Contact Birthday", "True"}, {Label("mobilephone_isbirthday"), Ind("mobilephone_isbirthday")})
    End Sub
End Class
