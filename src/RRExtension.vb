' Partial plugin class that the host calls to start, configure, describe and stop the phone
' extension. Initialize works out the paths, clears the session log, drops the stored XML when the
' assembly version changes, loads or defaults the settings, creates the data folders and handlers,
' and, when RunOnStart is set and a first device is named, starts a BackgroundWorker that runs
' InitHfpAndMapService. The worker's completion handler starts it again while hfpIsActive stays
' false, so initialization is retried until HFP is up. Terminate cancels the worker, disconnects
' the profiles in a fixed order, shuts the stack down and then removes the handlers.
Imports System.ComponentModel


Partial Public Class RRExtension
    Dim SDK As RRSDK
    ''' <summary>
    ''' Filled in by Initialize; favoriteSkinindicatorsPath and ThemeIconsPath are set only on the
    ''' PluginRunForDS branch.
    ''' </summary>
    Dim sPhonebookpath, sPhotoPath, favoriteSkinindicatorsPath, ThemeIconsPath, sPhotoExtension As String
    Private WithEvents speechrecognition As ClassSpeechRecognition
    Private WithEvents bgw As BackgroundWorker
    ''' <summary>
    ''' Returned to the host by Properties for the "src_skin" key.
    ''' </summary>
    Const SRCActiveScreen As String = "MOBILEPHONE_PLAYER.skin"

    ''' <summary>
    ''' Holds either a percentage such as "40%" from bgw_ProgressChanged or the ready message from
    ''' bgw_RunWorkerCompleted.
    ''' </summary>
    Dim tbProgress_Text As String             'Variable to hold the progress meter data


#Region " Methods "
    Public Sub About(ByRef frm As Object)
        MessageBox.Show("Created By John Doe (jdoe)" & vbCrLf & vbCrLf & _
                        "Modify by:" & vbCrLf & _
                        "Jane Roe for phonebook feature" & vbCrLf & _
                        "TickTock for HFP, PBAP, MAP, PAN, SPP and AVRCP features" & vbCrLf & _
                        "Sam Poe", _
                        "About (Bluesoleil RR Plugin)", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Sub Settings(ByRef frm As Object)
        SDK.Execute("MOBILEPHONE_SETTINGS", False)
    End Sub

    Public Sub Enabled(ByRef state As Boolean)
        SDK.Enabled = state
    End Sub

    Public Sub Initialize(ByRef pluginDataPath As String)

        ' Any step that throws is skipped and the next statement runs, so later steps can run with
        ' paths or settings left unset.
        On Error Resume Next

        ' Because this is set to True here, the DS branches are the ones taken in this method.
        PluginRunForDS = True

        If PluginRunForDS Then
            ' The trailing backslash matters because the later concatenations such as MainPath &
            ' "Photo\" add no separator of their own.
            MainPath = Application.StartupPath & "\Extentions\MobilePhone\"
            SDK.Execute("SETVAR;PLUGINPATH;" & Application.StartupPath & "\Extentions\", False)
        Else
            MainPath = pluginDataPath
            SDK.Execute("SETVARBYCODE;PLUGINPATH;PLUGINSPATH", False)
        End If
        SkinPath = SDK.GetInfo("=$SKINPATH$", "")

        If PluginRunForDS Then
            ThemeIconsPath = SDK.GetInfo("=$ThemeIcons$", "")
            favoriteSkinindicatorsPath = SkinPath & "Theme\" & ThemeIconsPath & "\MenuIcons\"
        End If

        sPhotoPath = MainPath & "Photo\"
        sPhotoExtension = "jpg"
        sPhonebookpath = MainPath & "Phonebook\"

        dialNumber = ""


        ' The log is deleted at each start, so it only covers the current session.
        DebuglogPath = MainPath & "MobilePhone.log"

        If System.IO.File.Exists(DebuglogPath) Then
            System.IO.File.Delete(DebuglogPath)
        End If

        SDK.RRlog("MOBILEPHONE is started")

        ' On a version change the stored MobilePhone.xml is deleted and the new version is saved,
        ' so this happens once per upgrade.
        If My.Settings.LastVersion <> Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString Then
            ToLog("Old version was : " & My.Settings.LastVersion)
            ToLog("New version is : " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
            If System.IO.File.Exists(MainPath & "MobilePhone.xml") Then
                System.IO.File.Delete(MainPath & "MobilePhone.xml")
                ToLog("MobilePhone.xml file is updated")
            End If
            My.Settings.LastVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
            My.Settings.Save()
        End If

        ' The language list is rebuilt only when Languages.txt is absent.
        If Not System.IO.File.Exists(MainPath & "Languages.txt") Then ListeDirectoriesIntoDirectory(MainPath & "Languages")

        If Not PluginRunForDS Then
            PluginSettings = New cMySettings(IO.Path.Combine(pluginDataPath, "MobilePhone"))
        Else
            PluginSettings = New cMySettings(IO.Path.Combine(MainPath, "MobilePhone"))
        End If

        ' Settings are loaded into PluginSettings and then copied into TempPluginSettings, which
        ' the rest of this method reads.
        cMySettings.DeseralizeFromXML(PluginSettings)
        TempPluginSettings = New cMySettings(PluginSettings)

        ' An empty PhoneCountryCodes list is treated as having no usable settings: defaults are
        ' applied, copied into the working copy and saved. The formatter below reads entries 0, 1
        ' and 2 of this list.
        If TempPluginSettings.PhoneCountryCodes.Count = 0 Then
            cMySettings.SetToDefault(PluginSettings, True)

            cMySettings.Copy(PluginSettings, TempPluginSettings)
            cMySettings.SerializeToXML(PluginSettings)
        End If

        ' Windows paths are case-insensitive, so "PhoneBook" here is the same folder as
        ' sPhonebookpath.
        If Not IO.Directory.Exists(MainPath & "PhoneBook") Then IO.Directory.CreateDirectory(MainPath & "PhoneBook")
        If Not IO.Directory.Exists(MainPath & "Obex") Then IO.Directory.CreateDirectory(MainPath & "Obex")
        If Not IO.Directory.Exists(MainPath & "Messages") Then IO.Directory.CreateDirectory(MainPath & "Messages")
        If Not IO.Directory.Exists(MainPath & "Photo") Then IO.Directory.CreateDirectory(MainPath & "Photo")

        Call ReadLanguageVars()

        pbapHistoryListIsSimplified = True

        If Not PluginRunForDS Then
            ' Mirrors the GTRANSLATOR indicator into a variable, as 1 when the indicator is true
            ' and 0 otherwise.
            If CBool(SDK.GetInd("GTRANSLATOR", "")) = True Then
                SDK.Execute("SETVAR;GTRANSLATOR;1", False)
            Else
                SDK.Execute("SETVAR;GTRANSLATOR;0", False)
            End If
        End If

        ' DisplayName gives text such as "English (United States)", which is then mapped to a
        ' phone prefix.
        MyCultureInfo = System.Globalization.CultureInfo.InstalledUICulture.DisplayName

        MyPhoneCultureInfo = CountryToPhoneIndicatif(MyCultureInfo)

        hfpContactNumberInBlackList = CountContactsInBlacklist()        'Count the numbers of contacts in the blacklist

        hfpCallerIDnoFormatted = New PhoneNumberFormatter(CStr(TempPluginSettings.PhoneCountryCodes(0)), CStr(TempPluginSettings.PhoneCountryCodes(1)), CStr(TempPluginSettings.PhoneCountryCodes(2)))

        CreateAllHandlers()

        If TempPluginSettings.AutoSwapPhone Then
            ' Both device names set means swap mode is ready. Only the first set logs a warning.
            ' When the first is "NONAME", nothing is logged.
            If Not TempPluginSettings.PhoneDeviceName = "NONAME" AndAlso Not TempPluginSettings.PhoneDeviceName2 = "NONAME" Then
                SDK.RRlog("Phone SWAP mode is ready to use")
                ToLog("Phone SWAP mode is ready to use")
            ElseIf Not TempPluginSettings.PhoneDeviceName = "NONAME" AndAlso TempPluginSettings.PhoneDeviceName2 = "NONAME" Then
                SDK.RRlog("Phone SWAP mode isn't ready to use (second phone isn't defined in settings)")
                ToLog("Phone SWAP mode isn't ready to use (second phone isn't defined in settings)")
            End If
        End If

        TimerRinggingBuild()

        ' An empty or "1" value loads the MAP service and "0" does not. Any other value leaves
        ' LoadMAPService as it was.
        If SDK.GetInfo("=$MOBILEPHONE_MAPSERVICE$", "") = "" Or SDK.GetInfo("=$MOBILEPHONE_MAPSERVICE$", "") = "1" Then
            LoadMAPService = True
        ElseIf SDK.GetInfo("=$MOBILEPHONE_MAPSERVICE$", "") = "0" Then
            LoadMAPService = False
        End If

        If TempPluginSettings.RunOnStart Then
            If Not PluginRunForDS Then
                ToLog("MOBILEPHONE is ready for RideRunner")
            Else
                ToLog("MOBILEPHONE is ready for iCarDS")
            End If
            RunUSBWatcher()
            If Not TempPluginSettings.PhoneDeviceName = "NONAME" Then
                ' A new worker is created on each start. Its events are wired with AddHandler,
                ' since no Handles clauses are used.
                bgw = New BackgroundWorker()
                bgw.WorkerReportsProgress = True
                bgw.WorkerSupportsCancellation = True

                AddHandler bgw.DoWork, AddressOf bgw_DoWork
                AddHandler bgw.ProgressChanged, AddressOf bgw_ProgressChanged
                AddHandler bgw.RunWorkerCompleted, AddressOf bgw_RunWorkerCompleted

                If Not bgw.IsBusy Then
                    bgw.RunWorkerAsync()
                    SDK.RRlog("MOBILEPHONE run a BackroundWorker")
                    ToLog("MOBILEPHONE run a BackroundWorker")
                End If
            Else
                ToLog("RunOnStart isn't possible (Device name 1 = NONAME")
            End If
        Else
            If Not PluginRunForDS Then
                ' When auto start is off, a localized notice is shown for 5 seconds. Commands in
                ' one Execute string are separated by "||".
                SDK.Execute("WAIT;5||SetErrorScr;MobilePhone Info;" & SDK.GetInfo("=$l_set_BTM_StartAutoIsOffInfo$", "") & ";" & SDK.GetInfo("=$l_set_BTM_StartAutoIsOffText$", "") & ";5", False)
            Else
                SDK.Execute("POPUP;MOBILEPHONE_MESSAGEBOX.SKIN;5||CLCLEAR;ALL||SETVAR;MOBILEPHONE_INFO;" & SDK.GetInfo("=$l_set_BTM_StartAutoIsOffInfo$", "") & "||CLADD;" & SDK.GetInfo("=$l_set_BTM_StartAutoIsOffText$", ""), False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' CancelAsync only raises CancellationPending on the worker; it does not stop a running DoWork
    ''' by itself.
    ''' </summary>
    Private Sub bgw_Cancel()
        If bgw.WorkerSupportsCancellation Then
            bgw.CancelAsync()
            SDK.RRlog("BackroundWorker is stopped")
            ToLog("BackroundWorker is stopped")
        End If
    End Sub

    Private Sub bgw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Runs on a thread-pool thread and skips initialization when HFP is already active.
        If Not hfpIsActive Then
            SDK.RRlog("BackroundWorker run InitHfpAndMapService()")
            ToLog("BackroundWorker run InitHfpAndMapService()")
            InitHfpAndMapService()
        End If
    End Sub

    ''' <summary>
    ''' While HFP is still inactive, each completion starts another run before logging the outcome,
    ''' so InitHfpAndMapService is retried until hfpIsActive turns true. Once it is true, this
    ''' handler does nothing.
    ''' </summary>
    Private Sub bgw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not hfpIsActive Then
            If Not bgw.IsBusy Then
                bgw.RunWorkerAsync()
            End If
            If e.Cancelled Then
                SDK.RRlog("MOBILEPHONE BackgroundWorker Canceled")
                ToLog("MOBILEPHONE BackgroundWorker Canceled")
            ElseIf e.Error IsNot Nothing Then
                SDK.RRlog("MOBILEPHONE BackgroundWorker Error: " & e.Error.Message)
                ToLog("MOBILEPHONE BackgroundWorker Error: " & e.Error.Message)
            Else
                SDK.RRlog("MOBILEPHONE is Ready :-)")
                ToLog("MOBILEPHONE is Ready :-)")
                tbProgress_Text = "MOBILEPHONE is Ready :-)"
            End If
            bgw_Cancel()
        End If
    End Sub

    Private Sub bgw_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' For example, a report of 40 gives "40%".
        tbProgress_Text = e.ProgressPercentage.ToString() + "%"
    End Sub

    Public Sub Terminate()

        ' The worker is only cancelled and disposed when it exists and is still running.
        If bgw IsNot Nothing AndAlso bgw.IsBusy Then
            If bgw.WorkerSupportsCancellation Then
                bgw.CancelAsync()
                bgw.Dispose()
                ToLog("BackgroundWorker is stopped")
            End If
        End If

        ' Profiles are closed first: hands-free, then media when AVRCP is active, then messages
        ' when MAP is active, then FTP, SPP and A2DP. Only after that are BlueSoleil
        ' de-initialized and the stack stopped.
        btnHandsFreeDisconnect()

        If avrcpIsActive Then
            btnMediaStop()
            btnMediaDisconnect()
        End If

        If mapIsActive Then btnMsgDisconnect()

        btnFTPdisconnect()
        btnSppDisConnect()
        btnA2DPDisconnect()

        btnDeInitBlueSoleil()
        BlueSoleil_StopBlueTooth()

        ' Speech recognition is unloaded only when it is active.
        If speechrecognition.SpeechIsActive Then speechrecognition.unload()

        If debugFrm.Visible Then
            debugFrm.Hide()
            debugFrm.Dispose()
        End If

        ' Handlers are removed last, matching CreateAllHandlers in Initialize.
        RemoveAllHandlers()

    End Sub

    ''' <summary>
    ''' Maps a host query key to a string. Unknown keys return an empty string. Only "supporturl"
    ''' depends on PluginRunForDS.
    ''' </summary>
    Public Function Properties(ByRef item As String) As String
        Dim parameterValue As String = ""

        Select Case item
            Case "version"
                parameterValue = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
            Case "author"
                parameterValue = "John Doe (jdoe) / Modified by spoe42"
            Case "category"
                parameterValue = "Phone"
            Case "description"
                parameterValue = "BTMobilephone"
            Case "src_guid"
                parameterValue = "{2A459B0B-6EBD-4977-B933-3EEF99668187}"
            Case "src_activesource"
                parameterValue = "AVRCP"
            Case "src_skin"
                parameterValue = SRCActiveScreen
            Case "supporturl"
                If Not PluginRunForDS Then
                    parameterValue = "http://www.mp3car.com/forum/mp3car-technical-software/front-ends/road-runner/rr-plugins/rr-plugins-in-progress/2579831-new-bt-mobilephone-plugin"
                Else
                    parameterValue = "http://pccar.ru/showthread.php?t=24142"
                End If
            Case "menuitem"
                ' A comma-separated menu entry whose first field is quoted.
                parameterValue = """MOBILEPHONE"",PHONE,Icons\Phone.png,MobilePhone,MobilePhone is selected"
        End Select

        Return parameterValue

    End Function
#End Region


End Class
