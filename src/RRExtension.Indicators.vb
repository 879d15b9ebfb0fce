' Maps a skin indicator name to the text the skin uses to switch subpage captions and pictures,
' reading only state that other code in the class keeps up to date. Most names give "True" or
' "False" from connection flags, service-usable flags, edited settings or the presence of
' phonebook files. A few give image paths or SDK values instead. The result depends on shared
' fields such as TempPluginSettings and PluginRunForDS, so it reflects whatever those hold at the
' moment of the call.
Imports System.IO

Partial Public Class RRExtension

#Region "Set Ind file"
    '-----------------------------------------------------------------------
    'set Indicator list.  Buttons change the subpage by linking paging="Set(Indicator list name)".
    'A subpage changes when the indicator result matchs the value of IND no
    'Return a value to the subpage
    'This provides dynamic Xtml caption and picture changes for (indicator list change does not effect) checklist
    '=====
    Public Function ReturnIndicatorEx( _
                                        ByRef IND As String) As String

        ' The empty string is kept for any name that no case below matches, so an unknown
        ' indicator gives "" rather than "False".
        Dim ReturnValue = ""
        ' LCase makes the match case-insensitive, so "MobilePhone_InCall" and "mobilephone_incall"
        ' give the same result; every case label is written in lower case to match.
        Select Case LCase(IND)
            ' GPSSAT is compared as text against "0", so any other value, including an empty one,
            ' counts as valid.
            Case "gpsvalid2" : ReturnValue = IIf(SDK.GetInfo("GPSSAT", "") <> "0", "True", "False")
            ' Gives "True" when cMySettings.Compare returns False for the saved and the edited
            ' settings, which lets the skin show that there are unsaved changes.
            Case "mobilephone_settings_changed" : ReturnValue = IIf(cMySettings.Compare(PluginSettings, TempPluginSettings) = False, "True", "False")
            Case "mobilephone_networkavail" : ReturnValue = hfpNetworkAvailable.ToString
            ' Two indicator names share this case and both report hfpIsActive.
            Case "mobilephone_connected", "phone_connected_phoco" : ReturnValue = IIf(hfpIsActive = True, "True", "False")
            Case "mobilephone_avrcpisactive" : ReturnValue = IIf(avrcpIsActive = True, "True", "False")
            Case "mobilephone_sppisactive" : ReturnValue = IIf(sppIsActive, "True", "False")
            Case "mobilephone_panisactive" : ReturnValue = IIf(panIsActive, "True", "False")
            Case "mobilephone_a2dpisactive" : ReturnValue = IIf(a2dpIsActive, "True", "False")
            Case "mobilephone_ftpisactive" : ReturnValue = IIf(ftpIsActive, "True", "False")
            Case "mobilephone_incall" : ReturnValue = hfpCallIsActive.ToString
            ' Both names report only the result of BlueSoleil_IsInstalled, not whether a link is
            ' up.
            Case "mobilephone_sdkfound", "bt_connected" : ReturnValue = BlueSoleil_IsInstalled().ToString
            ' Each phonebook and call-history indicator only tests whether its file exists under
            ' MainPath plus "PhoneBook\". The path is joined without a separator, so MainPath must
            ' already end with one.
            Case "mobilephone_phonecch" : ReturnValue = IIf(File.Exists(MainPath & "PhoneBook\" & "MobilePhone_CCH.txt") = True, "True", "False")
            Case "mobilephone_phonemch" : ReturnValue = IIf(File.Exists(MainPath & "PhoneBook\" & "MobilePhone_MCH.txt") = True, "True", "False")
            Case "mobilephone_phoneoch" : ReturnValue = IIf(File.Exists(MainPath & "PhoneBook\" & "MobilePhone_OCH.txt") = True, "True", "False")
            Case "mobilephone_phoneich" : ReturnValue = IIf(File.Exists(MainPath & "PhoneBook\" & "MobilePhone_ICH.txt") = True, "True", "False")
            Case "mobilephone_phonepb" : ReturnValue = IIf(File.Exists(MainPath & "PhoneBook\" & "MobilePhone_PB.txt") = True, "True", "False")
            ' Gives "True" as soon as cardBirthday holds at least one entry.
            Case "mobilephone_isbirthday" : ReturnValue = IIf(cardBirthday.Count > 0, "True", "False")
            ' The percentage is divided by 20 and truncated to pick one of six slider images. For
            ' example, 67 gives 3.35, which becomes MOBILEPHONE_SLIDER_3.png, and 100 gives
            ' MOBILEPHONE_SLIDER_5.png. SkinPath must end with a separator.
            Case "mobilephone_batterystrength" : ReturnValue = SkinPath & "Sliders\" & "MOBILEPHONE_SLIDER_" & Convert.ToString(Math.Truncate(hfpBatteryPct / 20)) & ".png"
            ' Uses the same 20-percent steps as the battery slider, applied to hfpSignalPct.
            Case "mobilephone_signalstrength" : ReturnValue = SkinPath & "Sliders\" & "MOBILEPHONE_SLIDER_" & Convert.ToString(Math.Truncate(hfpSignalPct / 20)) & ".png"
            Case "mobilephone_isroaming" : ReturnValue = IIf(hfpIsRoaming, "True", "False")
            Case "mobilephone_batterycharging" : ReturnValue = IIf(ExternalPowerIsConnected, "True", "False")
            Case "mobilephone_batteryisfull" : ReturnValue = IIf(BatteryFullCharge, "True", "False")
            Case "mobilephone_incommingcall" : ReturnValue = IncomingCall.ToString
            Case "mobilephone_messagereceived" : ReturnValue = mapMsgReceived.ToString
            Case "mobilephone_messagereceivedtype" : ReturnValue = MsgReceivedType
            Case "mobilephone_synchronizing" : ReturnValue = IIf(PhoneBookSyncInProgress, "True", "False")
            ' The caller picture comes from a different source depending on PluginRunForDS.
            Case "mobilephone_phonebookpicture"
                If PluginRunForDS = False Then
                    ' When PluginRunForDS is False, the picture is read from the SDK's CLIMG info.
                    ReturnValue = SDK.GetInfo("CLIMG", "")
                Else
                    ' When PluginRunForDS is True, the image is looked up by dialNumber through
                    ' the PBAP helper, so dialNumber must already hold the current number.
                    ReturnValue = BlueSoleil_BS_PBAP_GetImageFromNumber(dialNumber)
                End If
            ' These three pass a "=$...$" variable expression to SDK.GetInfo and return its text
            ' unchanged.
            Case "mobilephone_newphotopath" : ReturnValue = SDK.GetInfo("=$MOBILEPHONE_NEWPHOTOPATH$", "")
            Case "mobilephone_cardimage" : ReturnValue = SDK.GetInfo("=$MOBILEPHONE_CARDIMAGE$", "")
            Case "mobilephone_msgimage" : ReturnValue = SDK.GetInfo("=$MOBILEPHONE_MSGIMAGE$", "")
            Case "mobilephone_communicating" : ReturnValue = hfpCallIsActive.ToString
            Case "mobilephone_speechrecognition" : ReturnValue = IIf(SpeechRecognitionIsActive, "True", "False")
            ' The settings indicators read TempPluginSettings rather than PluginSettings, so
            ' checkbox states on a settings page show edits that have not yet been saved.
            Case "mobilephone_runonstart" : ReturnValue = IIf(TempPluginSettings.RunOnStart = True, "True", "False")
            Case "mobilephone_phonebookupdate" : ReturnValue = IIf(TempPluginSettings.PhoneBookAutoUpdate = True, "True", "False")
            Case "mobilephone_vcardsupplement" : ReturnValue = IIf(TempPluginSettings.PhoneBookUseVcardSupplement = True, "True", "False")
            Case "mobilephone_autoswapphone" : ReturnValue = IIf(TempPluginSettings.AutoSwapPhone = True, "True", "False")
            Case "mobilephone_speech_recognition" : ReturnValue = IIf(TempPluginSettings.PhoneSpeechRecognition = True, "True", "False")
            Case "mobilephone_debuglog" : ReturnValue = IIf(TempPluginSettings.PhoneDebugLog = True, "True", "False")
            Case "mobilephone_lockinmotion" : ReturnValue = IIf(TempPluginSettings.LockInMotion = True, "True", "False")
            Case "mobilephone_phoneexecatcmd" : ReturnValue = IIf(TempPluginSettings.PhoneExecATCmd = True, "True", "False")
            Case "mobilephone_autonotanswercallin" : ReturnValue = IIf(TempPluginSettings.AutoNotAnswerCallIn = True, "True", "False")
            Case "mobilephone_panautoconnect" : ReturnValue = IIf(TempPluginSettings.PhonePANAutoRun = True, "True", "False")
            Case "mobilephone_noaddcontact" : ReturnValue = IIf(TempPluginSettings.PhoneNoAddContact = True, "True", "False")
            Case "mobilephone_nosmspopup" : ReturnValue = IIf(TempPluginSettings.PhoneNoSMSPopupInfo = True, "True", "False")
            ' The translator state comes from another indicator fetched through SDK.GetInd and is
            ' normalised to "True" or "False".
            Case "mobilephone_translatorison" : ReturnValue = IIf(SDK.GetInd("GTRANSLATOR", "") = "True", "True", "False")
            ' IIf evaluates both branches, so GetInd for the language is called even when the
            ' translator is off. In that case the path to error.gif under Languages is returned
            ' instead.
            Case "mobilephone_translatorfromlang" : ReturnValue = IIf(SDK.GetInd("GTRANSLATOR", "") = "True", SDK.GetInd("GTRANSLATOR_ind_from", ""), MainPath & "Languages\" & "error.gif")
            Case "mobilephone_translatortolang" : ReturnValue = IIf(SDK.GetInd("GTRANSLATOR", "") = "True", SDK.GetInd("GTRANSLATOR_ind_to", ""), MainPath & "Languages\" & "error.gif")
            ' The service indicators report the Service*_Usable flags, which are separate from the
            ' *IsActive connection flags used above.
            Case "mobilephone_oppok" : ReturnValue = IIf(ServiceOPP_Usable = True, "True", "False")
            Case "mobilephone_ftpok" : ReturnValue = IIf(ServiceFTP_Usable = True, "True", "False")
            Case "mobilephone_pbapok" : ReturnValue = IIf(ServicePBAP_Usable = True, "True", "False")
            Case "mobilephone_mapok" : ReturnValue = IIf(ServiceMAP_Usable = True, "True", "False")
            Case "mobilephone_panok" : ReturnValue = IIf(ServicePAN_Usable = True, "True", "False")
            Case "mobilephone_avrcpok" : ReturnValue = IIf(ServiceAVRCP_Usable = True, "True", "False")
            Case "mobilephone_a2dpok" : ReturnValue = IIf(ServiceA2DP_Usable = True, "True", "False")
            Case "mobilephone_sppok" : ReturnValue = IIf(ServiceSPP_Usable = True, "True", "False")
            Case "mobilephone_avrstatus" : ReturnValue = IIf(avrcpIsPlaying, "True", "False")
            Case "mobilephone_avrmute" : ReturnValue = IIf(AVRCP_mute, "True", "False")
            Case "mobilephone_avrrepeat" : ReturnValue = IIf(AVRCP_repeat, "True", "False")
            Case "mobilephone_avrshuffle" : ReturnValue = IIf(AVRCP_shuffle, "True", "False")
            Case "mobilephone_avrbrowsingok" : ReturnValue = IIf(avrcpBrowsingOk, "True", "False")
            ' The timer indicators report only whether timer1 and timer2 are enabled.
            Case "mobilephone_timerrequestinfos" : ReturnValue = IIf(timer1.Enabled, "True", "False")
            Case "mobilephone_timercheckdevicepresence" : ReturnValue = IIf(timer2.Enabled, "True", "False")
            Case "mobilephone_msgunreadonly" : ReturnValue = IIf(SmsUnreadOnly, "True", "False")
            Case "mobilephone_msgattachexist" : ReturnValue = IIf(msgAttachExist, "True", "False")
            Case "mobilephone_vcardinlist" : ReturnValue = IIf(vcardInPBList, "True", "False")
            ' The favorite indicator changes its kind of result with PluginRunForDS.
            Case "mobilephone_favoriteto"
                If PluginRunForDS = False Then
                    ' When PluginRunForDS is False, FAVORITETO equal to "1" gives "True"; any
                    ' other value gives "False".
                    ReturnValue = IIf(SDK.GetInfo("FAVORITETO", "") = "1", "True", "False")
                Else
                    ' When PluginRunForDS is True, an image path under favoriteSkinindicatorsPath
                    ' is returned instead of True or False. The SMS image is used when the value
                    ' is "1", the phone image otherwise.
                    ReturnValue = IIf(SDK.GetInfo("=$FAVORITETO$", "") = "1", favoriteSkinindicatorsPath & "ind_sms_on.png", favoriteSkinindicatorsPath & "ind_PHONE_CONNECTED_phoco_on.png")
                End If
            ' Reports the same TempPluginSettings.PhoneNoSMSPopupInfo flag as
            ' mobilephone_nosmspopup, but as the Boolean's own ToString text.
            Case "mobilephone_stopallcheck" : ReturnValue = TempPluginSettings.PhoneNoSMSPopupInfo.ToString
        End Select

        ' The text is returned even when it is empty, so callers must treat "" as an unmatched
        ' name.
        Return ReturnValue
    End Function
    '-----------------------------------------------------------------------
#End Region

End Class
