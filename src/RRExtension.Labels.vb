' Maps a label name requested by the host to the text shown for that label in the mobile phone
' plugin. ReturnLabel lowercases the name and picks one Case. Each Case either reads a field of
' this partial class (HFP phone state, battery and signal, AVRCP track data, PAN and network
' statistics, speech and settings values), calls a helper, or forwards an "=$...$" expression to
' SDK.GetInfo so the host's own variable supplies the value. FMT is accepted but never read here,
' and an unmatched name yields an empty string. Option Strict Off is what lets the Object returned
' by IIf be assigned to the String RetStr without an explicit conversion.
Option Strict Off
Option Explicit On

Imports System.Reflection

Partial Public Class RRExtension

#Region "Mobile Phone Plugin Labels and Function / COM CLass"

    ''' <summary>
    ''' Function For Mobile Phone Plugin Labels
    ''' </summary>
    Public Function ReturnLabel(ByRef LBL As String, ByRef FMT As String) As String

        ' Starting empty means any label no Case matches comes back as "".
        Dim RetStr As String = ""

        ' LCase makes matching case-insensitive, so "MobilePhone_Model" and "mobilephone_model"
        ' reach the same Case. The Case literals are all lower case, so any new literal needs to
        ' be written in lower case too or it can never match. LBL itself is not changed, even
        ' though it is passed ByRef.
        Select Case LCase(LBL)

            ' Settings-backed labels return the current TempPluginSettings value directly, with no
            ' caching in this method.
            Case "mobilephone_language" : RetStr = TempPluginSettings.Language
            ' Gives the version of the assembly that contains the running code, as
            ' Version.ToString formats it.
            Case "mobilephone_pluginver" : RetStr = [Assembly].GetExecutingAssembly.GetName.Version.ToString
            ' GetVersionSdkDll is called again on every request for this label.
            Case "mobilephone_sdkversion" : RetStr = GetVersionSdkDll()
            '-------------------------------------------------------------------
            Case "mobilephone_dialbox" : RetStr = dialNumber
            ' The length of the dial box text as a string, so "0612" gives "4".
            Case "mobilephone_dialboxlenght" : RetStr = dialNumber.Length.ToString
            '-------------------------------------------------------------------
            Case "mobilephone_manufacturer" : RetStr = hfpManufacturerNameParsed
            Case "mobilephone_model" : RetStr = hfpModelName
            Case "mobilephone_networkname" : RetStr = hfpNetworkName
            Case "mobilephone_ownnumber" : RetStr = hfpSubscriberNo
            Case "mobilephone_ownname" : RetStr = hfpSubscriberName
            Case "mobilephone_callerid" : RetStr = hfpCallerIDno
            Case "mobilephone_callername" : RetStr = hfpCallerIDname
            ' Because IIf evaluates both arguments, SDK.GetInfo("CLDESC") runs even when
            ' PluginRunForDS is False. Only its result is thrown away, and "" is returned instead.
            Case "mobilephone_phonedescription" : RetStr = IIf(PluginRunForDS, SDK.GetInfo("CLDESC", ""), "")
            ' A model name of "-" returns "-". Otherwise PhoneCheckedIs chooses the name: 1 gives
            ' PhoneDeviceName, and any other value gives PhoneDeviceName2.
            Case "mobilephone_phonedevicename" : RetStr = IIf(hfpModelName <> "-", IIf(PhoneCheckedIs = 1, TempPluginSettings.PhoneDeviceName, TempPluginSettings.PhoneDeviceName2), "-")
            Case "mobilephone_phonedevicetype" : RetStr = hfpdevicetype
            Case "mobilephone_phonedevicemacaddress" : RetStr = hfpdevicemacaddress
            '-------------------------------------------------------------------
            Case "mobilephone_networkavail" : RetStr = hfpNetworkAvailable.ToString
            ' Two label names share this Case and both report hfpIsActive as "True" or "False".
            Case "mobilephone_connected", "mobilephone_phoneconnection" : RetStr = hfpIsActive.ToString
                '-------------------------------------------------------------------
            Case "mobilephone_hfpstatusstr" : RetStr = hfpStatusStr
            Case "mobilephone_phonestatus" : RetStr = PhoneStatus
            Case "mobilephone_oldplayerstatus" : RetStr = OldPlayerStatus
            Case "mobilephone_lockinmotioncmd" : RetStr = TempPluginSettings.LockInMotionForCMD
            ' Returns "R" while hfpIsRoaming is true and "" otherwise.
            Case "mobilephone_isroaming" : RetStr = IIf(hfpIsRoaming, "R", "")
            ' Adds a seconds suffix, so an hfpTimerInit of 5 yields "5 s".
            Case "mobilephone_timerinit" : RetStr = hfpTimerInit.ToString & " s"
            ' The IMSI label reads the field IsmiNumber exactly as it is named.
            Case "mobilephone_imsi" : RetStr = IsmiNumber
            Case "mobilephone_imei" : RetStr = ImeiNumber
                '------------------------------------------------------------------
            Case "mobilephone_info" : RetStr = SDK.GetInfo("=$MOBILEPHONE_INFO$", "")
            ' Like the info label above, this forwards the label wrapped in =$...$ to SDK.GetInfo,
            ' so the value comes from the host's variable store rather than from a field here.
            Case "mobilephone_smsinfo" : RetStr = SDK.GetInfo("=$MOBILEPHONE_SMSINFO$", "")
            Case "mobilephone_settingsinfo" : RetStr = SDK.GetInfo("=$MOBILEPHONE_SETTINGSINFO$", "")
            '-------------------------------------------------------------------
            Case "mobilephone_communicating" : RetStr = hfpCallIsActive.ToString
            Case "mobilephone_numberofphonefound" : RetStr = NumberOfDeviceFound.ToString
            Case "mobilephone_autoswapphone" : RetStr = TempPluginSettings.AutoSwapPhone.ToString
            ' Only a PhoneCheckedIs of 1 reports "1". Any other value, including 0, reports "2".
            Case "mobilephone_phoneselected" : RetStr = IIf(PhoneCheckedIs = 1, "1", "2")
                '-------------------------------------------------------------------
            Case "mobilephone_signalstrength" : RetStr = hfpSignalPct.ToString
            Case "mobilephone_batterystrength" : RetStr = hfpBatteryPct.ToString
            Case "mobilephone_batterystrengthold" : RetStr = hfpBatteryPctOld.ToString
            ' The Booleans are turned into the literal strings "True" and "False" through IIf
            ' rather than ToString.
            Case "mobilephone_batterycharging" : RetStr = IIf(ExternalPowerIsConnected, "True", "False")
            Case "mobilephone_batteryisfull" : RetStr = IIf(BatteryFullCharge, "True", "False")
                '-------------------------------------------------------------------
            Case "mobilephone_phonetime" : RetStr = PhoneTime
            Case "mobilephone_phonedate" : RetStr = PhoneDate
                '-------------------------------------------------------------------
            Case "mobilephone_smsfromnumber" : RetStr = SDK.GetInfo("=$MOBILEPHONE_SMSFROMNUMBER$", "")
            Case "mobilephone_smsfromdatetime" : RetStr = SDK.GetInfo("=$MOBILEPHONE_SMSFROMDATETIME$", "")
            ' Reports the count of new unread messages held in MsgNumberOfNewUnread.
            Case "mobilephone_numberofsmsfound" : RetStr = MsgNumberOfNewUnread.ToString
                '-------------------------------------------------------------------
            Case "mobilephone_emergencynumber" : RetStr = TempPluginSettings.EmergencyNumber
            ' The same setting is also returned under the mobilephone_msgvocalnumber label further
            ' down.
            Case "mobilephone_vocalmessagerynumber" : RetStr = TempPluginSettings.VocalMessageryNumber
                '-------------------------------------------------------------------
            Case "mobilephone_speechrecognized" : RetStr = SpeechRecognizedIs
            Case "mobilephone_speecherror" : RetStr = SpeechToNumberError
            Case "mobilephone_speechrecognition" : RetStr = TempPluginSettings.PhoneSpeechRecognition
            Case "mobilephone_speechnumbers" : RetStr = TempPluginSettings.PhoneSpeechNumbers
            ' Note that speechculture returns MyCultureInfo, while cultureinfo returns
            ' MyPhoneCultureInfo.
            Case "mobilephone_speechculture" : RetStr = MyCultureInfo
            Case "mobilephone_cultureinfo" : RetStr = MyPhoneCultureInfo
            ' Reads index 1 of PhoneCountryCodes, the second element, so the array needs at least
            ' two entries or this Case throws.
            Case "mobilephone_phoneculture" : RetStr = TempPluginSettings.PhoneCountryCodes(1)
            Case "mobilephone_blacklistcount" : RetStr = hfpContactNumberInBlackList.ToString
                '-------------------------------------------------------------------
            Case "vcardid" : RetStr = vcarIdPh.ToString
            ' If() evaluates only the branch it picks, so just one of the two localized list-type
            ' captions is fetched.
            Case "mobilephone_phonebooktype" : RetStr = If(Not pbapHistoryListIsSimplified,
                                                           SDK.GetInfo("=$l_set_BTM_NotSimplifiedList$", ""),
                                                           SDK.GetInfo("=$l_set_BTM_SimplifiedList$", "")
                                                           )
            ' The number of phonebook entries, as text.
            Case "mobilephone_contactsfromphone" : RetStr = PhoneBookEntryCount.ToString
                '-------------------------------------------------------------------
            Case "mobilephone_cardname" : RetStr = SDK.GetInfo("=$mobilephone_cardname$", "")
            ' The card labels forward to SDK.GetInfo using the label's own name, and return
            ' whatever the host holds for the current card.
            Case "mobilephone_cardnameprefix" : RetStr = SDK.GetInfo("=$mobilephone_cardnameprefix$", "")
            Case "mobilephone_cardnamesuffix" : RetStr = SDK.GetInfo("=$mobilephone_cardnamesuffix$", "")
            Case "mobilephone_cardemail" : RetStr = SDK.GetInfo("=$mobilephone_cardemail$", "")
            Case "mobilephone_cardphonenumber" : RetStr = SDK.GetInfo("=$mobilephone_cardphonenumber$", "")
            Case "mobilephone_cardphonelabel" : RetStr = SDK.GetInfo("=$mobilephone_cardphonelabel$", "")
            Case "mobilephone_cardaddrpobox" : RetStr = SDK.GetInfo("=$mobilephone_cardaddrpobox$", "")
            Case "mobilephone_cardaddrext" : RetStr = SDK.GetInfo("=$mobilephone_cardaddrext$", "")
            Case "mobilephone_cardaddrstreet" : RetStr = SDK.GetInfo("=$mobilephone_cardaddrstreet$", "")
            Case "mobilephone_cardaddrcity" : RetStr = SDK.GetInfo("=$mobilephone_cardaddrcity$", "")
            Case "mobilephone_cardaddrstate" : RetStr = SDK.GetInfo("=$mobilephone_cardaddrstate$", "")
            Case "mobilephone_cardaddrpostalcode" : RetStr = SDK.GetInfo("=$mobilephone_cardaddrpostalcode$", "")
            Case "mobilephone_cardaddrcountry" : RetStr = SDK.GetInfo("=$mobilephone_cardaddrcountry$", "")
            Case "mobilephone_cardothernumber" : RetStr = SDK.GetInfo("=$mobilephone_cardothernumber$", "")
            Case "mobilephone_cardphonecount" : RetStr = SDK.GetInfo("=$mobilephone_cardphonecount$", "")
            Case "mobilephone_cardimage" : RetStr = SDK.GetInfo("=$mobilephone_cardimage$", "")
            ' When a birthday exists, the result is the birthday followed by the age in
            ' parentheses: a birthday B with an age of 40 gives "B (40)". Since IIf evaluates both
            ' arguments, the birthday and age are always queried, and the birthday is fetched
            ' twice whenever the condition is true.
            Case "mobilephone_cardbirthday" : RetStr = IIf(SDK.GetInfo("=$mobilephone_cardbirthday$", "") <> "", SDK.GetInfo("=$mobilephone_cardbirthday$", "") & " (" & SDK.GetInfo("=$mobilephone_cardage$", "") & ")", "")
            Case "mobilephone_cardnote" : RetStr = SDK.GetInfo("=$mobilephone_cardnote$", "")
            Case "mobilephone_cardgeoposition" : RetStr = SDK.GetInfo("=$mobilephone_cardgeoposition$", "")
            Case "mobilephone_cardorganisation" : RetStr = SDK.GetInfo("=$mobilephone_cardorganisation$", "")
            Case "mobilephone_cardid" : RetStr = SDK.GetInfo("=$mobilephone_cardid$", "")
                '------------------------------------------------------------------
            Case "mobilephone_isbirthday" : RetStr = IIf(cardBirthday.Count > 0, "Contact Birthday", "No Birthday")
            ' Message labels are forwarded to the host in the same =$...$ form as the card labels.
            Case "mobilephone_msgfullname" : RetStr = SDK.GetInfo("=$mobilephone_msgfullname$", "")
            Case "mobilephone_msgphonenumber" : RetStr = SDK.GetInfo("=$mobilephone_msgphonenumber$", "")
            Case "mobilephone_msgtext" : RetStr = SDK.GetInfo("=$mobilephone_msgtext$", "")
            Case "mobilephone_msghandle" : RetStr = SDK.GetInfo("=$mobilephone_msghandle$", "")
            Case "mobilephone_msgreadstate" : RetStr = SDK.GetInfo("=$mobilephone_msgreadstate$", "")
            Case "mobilephone_msgnumberofmsg" : RetStr = SDK.GetInfo("=$mobilephone_msgnumberofmsg$", "")
            Case "mobilephone_msgdatetime" : RetStr = SDK.GetInfo("=$mobilephone_msgdatetime$", "")
            Case "mobilephone_msgid" : RetStr = SDK.GetInfo("=$mobilephone_msgid$", "")
            ' Returns the localized caption for "unread only" or "all messages", depending on
            ' SmsUnreadOnly.
            Case "mobilephone_msgunreadonly" : RetStr = IIf(SmsUnreadOnly, SDK.GetInfo("=$l_set_BTM_UnReadOnly$", ""), SDK.GetInfo("=$l_set_BTM_AllSMS$", ""))
                '------------------------------------------------------------------
                '-------------------------------------------------------------------
            Case "mobilephone_avrcp_album", "tagalbum" : RetStr = AVRCP_lblAValbum
            ' Generic tag and track names such as "tagartist" are aliases here, so they return the
            ' phone's AVRCP metadata.
            Case "mobilephone_avrcp_artist", "tagartist" : RetStr = AVRCP_lblAVartist
            ' Three names map to the same title field.
            Case "mobilephone_avrcp_title", "tagtitle", "trackname" : RetStr = AVRCP_lblAVtitle
            Case "mobilephone_avrcp_trackpos", "currenttracktime" : RetStr = AVRCP_lblAVtrackpos
            Case "mobilephone_avrcp_tracklen", "tracktime" : RetStr = AVRCP_lblAVtracklen
            ' Only an exact, case-sensitive "play" shows "PLAY". Any other status, including "",
            ' shows "PAUSE".
            Case "mobilephone_avrcp_status" : RetStr = IIf(AVRCP_status = "play", "PLAY", "PAUSE")
                '-------------------------------------------------------------------
            Case "mobilephone_panipaddress" : RetStr = panIPaddress
            ' Byte counters for the Bluetooth PAN link, as plain integer text.
            Case "mobilephone_pansentbytes" : RetStr = panGetUpDownStatsBytesSent.ToString
            Case "mobilephone_panreceivedbytes" : RetStr = panGetUpDownStatsBytesReceived.ToString
                '-------------------------------------------------------------------
            Case "mobilephone_sppcomaddress" : RetStr = sppCOMMportNum.ToString
            ' Returns the last stored AT command result string.
            Case "mobilephone_atcmdresult" : RetStr = hfpATCmdResult
                '-------------------------------------------------------------------
            Case "mobilephone_timer1" : RetStr = timerBatteryCounter.ToString
            Case "mobilephone_hfpdeviceisactive" : RetStr = hfpDeviceIsActive.ToString
            Case "mobilephone_devicelink" : RetStr = lblDeviceLink
            Case "mobilephone_devicercvd" : RetStr = lblDeviceRcvd
            Case "mobilephone_devicesent" : RetStr = lblDeviceSent
            ' Device link fields are returned as stored, with no formatting applied.
            Case "mobilephone_devicerssi" : RetStr = lblDeviceRSSI
            Case "mobilephone_deviceaddress" : RetStr = lblDeviceAddress
            '------------------------------------------------------------------
            Case "mobilephone_currentcallinfo" : RetStr = CurrentCallInfo
                '------------------------------------------------------------------
            Case "mobilephone_checkheading" : RetStr = Convert.ToString(ChechkGPSHeading())
                '------------------------------------------------------------------
            Case "mobilephone_phonebookpath" : RetStr = sPhonebookpath
            ' Returns the photo path string as held in sPhotoPath.
            Case "mobilephone_photopath" : RetStr = sPhotoPath
                '------------------------------------------------------------------
            Case "mobilephone_timeinuse" : RetStr = startPluginTimeStr
            ' The volume labels return their percentage values as numbers with no unit.
            Case "mobilephone_speakervol" : RetStr = hfpSpeakerVolumePct.ToString
            Case "mobilephone_microvol" : RetStr = hfpMicVolumePct.ToString
            Case "mobilephone_avrcpvol" : RetStr = avrcpAbsVolPct.ToString
                '------------------------------------------------------------------
            Case "mobilephone_msgvocalnumber" : RetStr = TempPluginSettings.VocalMessageryNumber
                '-------------------------------------------------------------------
            Case "mobilephone_islanconnected" : RetStr = Net_IsLANconnected().ToString
            ' Each Net_ helper runs at the moment the label is requested, so these values reflect
            ' the network state at that time.
            Case "mobilephone_iswificonnected" : RetStr = Net_IsWiFiConnected().ToString
            Case "mobilephone_isbtpanconnected" : RetStr = Net_IsBlueToothPANconnected().ToString
            Case "mobilephone_netdescription" : RetStr = Net_NetworkDescription()
            Case "mobilephone_netlanype" : RetStr = Net_LanType()
            ' panisinlist reports BluetoothPANNetworkAdapter as text.
            Case "mobilephone_panisinlist" : RetStr = BluetoothPANNetworkAdapter.ToString
            '-------------------------------------------------------------------
            Case "mobilephone_oldvolume" : RetStr = OldMainVolume
                '-------------------------------------------------------------------

        End Select

        ' Returns the matched value, or "" for a label that no Case handled.
        Return RetStr

    End Function
#End Region

End Class
