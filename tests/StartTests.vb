Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>Start-up, the start-up connection, shut-down and what the host calls beside.</summary>
Public Class StartTests
    Inherits PluginTest

    ''' <summary>
    ''' With LastVersion at "0.0" the start-up must log a new version; the test then reads back the
    ''' settings XML it wrote, expecting the default country codes 00, 44 and 0 and the device name
    ''' NONAME, and checks that the four data folders exist.
    ''' </summary>
    <Fact>
    Public Sub StartUpWritesItsFilesAndTellsAutoStartIsOff()
        LastVersion = "0.0"
        Start()
        Assert.Contains("New version is : ", File.ReadAllText(Folder & "MobilePhone.log"))
        Dim saved As New cMySettings(Folder & "MobilePhone")
        cMySettings.DeseralizeFromXML(saved)
        Assert.Equal({"00", "44", "0"}, saved.PhoneCountryCodes)
        Assert.Equal("NONAME", saved.PhoneDeviceName)
        For Each folderName In {"PhoneBook", "Obex", "Messages", "Photo"}
            Assert.True(Directory.Exists(Folder & folderName), folderName)
        Next
        Assert.Equal({"English"}, File.ReadAllLines(Folder & "Languages.txt"))
        ' The phonebook-type text is checked twice: once as the host variable read through
        ' RRSDK.GetInfo, and once as the label the plugin returns.
        Assert.Equal("Simplified list", New RRSDK().GetInfo("=$l_set_BTM_SimplifiedList$", ""))
        Assert.Equal("Simplified list", Label("mobilephone_phonebooktype"))
        ' With automatic start off, the host gets one command string that pops up the message box,
        ' clears it and sets the info text, and the phone is reported as not connected.
        Assert.Contains("POPUP;MOBILEPHONE_MESSAGEBOX.SKIN;5||CLCLEAR;ALL||SETVAR;MOBILEPHONE_INFO;Automatic start is off", Commands())
        Assert.Equal("False", Label("mobilephone_connected"))
    End Sub

    <Fact>
    Public Sub StartUpConnectsThePhoneInTheBackground()
        ' SPP and AVRCP are not among the services the phone offers here, so the indicator array
        ' below expects them False while MAP, PBAP and A2DP are True.
        StartConnected("HFP", "MAP", "PBAP", "A2DP")
        Assert.Equal("1", Label("mobilephone_phoneselected"))
        Assert.Equal("00:11:22:33:44:55", Label("mobilephone_phonedevicemacaddress"))
        Assert.Equal("MyPhone", Label("mobilephone_phonedevicename"))
        ' MAP connects after start-up has returned, so the test polls until it is up before
        ' reading the service indicators.
        WaitFor(Function() BluetoothStack.IsConnected("MAP"))
        Assert.Equal({"True", "True", "True", "False", "False"}, {Ind("mobilephone_mapok"), Ind("mobilephone_pbapok"), Ind("mobilephone_a2dpok"), Ind("mobilephone_sppok"), Ind("mobilephone_avrcpok")})
        Assert.Equal("True", Ind("mobilephone_timerrequestinfos"))
        ' A start-up that connects the phone sends no message-box popup, unlike the
        ' automatic-start-off case.
        Assert.DoesNotContain("POPUP;MOBILEPHONE_MESSAGEBOX.SKIN", Commands())
    End Sub

    <Fact>
    Public Sub StartUpWithoutMapServiceConnectsOnlyHandsFree()
        ' With the MOBILEPHONE_MAPSERVICE host variable at "0", MAP stays unconnected even though
        ' the phone offers it.
        RRSDK.Variables("MOBILEPHONE_MAPSERVICE") = "0"
        StartConnected("HFP", "MAP")
        Assert.False(BluetoothStack.IsConnected("MAP"))
    End Sub

    <Fact>
    Public Sub StartUpSwapsToTheSecondPhoneWhenTheFirstIsAbsent()
        ' Only "Spare" is paired in this test besides the base setup, so with AutoSwapPhone on,
        ' the first name "Absent" fails and the start-up must select phone 2 and take its name and
        ' address.
        BluetoothStack.Pair("Spare", "66:77:88:99:AA:BB", "HFP")
        Dim saved = Settings()
        saved.RunOnStart = True
        saved.AutoSwapPhone = True
        saved.PhoneDeviceName = "Absent"
        saved.PhoneDeviceName2 = "Spare"
        Start(saved)
        WaitFor(Function() Label("mobilephone_connected") = "True")
        Assert.Equal("2", Label("mobilephone_phoneselected"))
        Assert.Equal("Spare", Label("mobilephone_phonedevicename"))
        Assert.Equal("66:77:88:99:AA:BB", Label("mobilephone_phonedevicemacaddress"))
    End Sub

    <Fact>
    Public Sub ShutDownDisconnectsEveryServiceAndStopsListening()
        StartConnected("HFP", "MAP", "AVRCP", "FTP")
        ' AVRCP and FTP are connected by hand so that Terminate has more than the start-up
        ' services to close.
        Assert.True(BluetoothStack.Connect("MyPhone", "AVRCP"))
        Assert.True(BluetoothStack.Connect("MyPhone", "FTP"))
        Assert.Equal("True", Ind("mobilephone_avrcpisactive"))
        Plugin.Terminate()
        Assert.Empty(BluetoothStack.Connections)
        Assert.False(BluetoothStack.BluetoothOn)
        Assert.Contains("AVRCP:STOP", BluetoothStack.Sent)
        Assert.Equal({"False", "False", "False"}, {Ind("mobilephone_connected"), Ind("mobilephone_avrcpisactive"), Ind("mobilephone_ftpisactive")})
        InitHfpAndMapService() ' the stack passes the phone's events on again
        ' After shut-down, a signal-quality event of 80 must leave the strength label at "0", so
        ' the plugin no longer handles the phone's events.
        Phone("BlueSoleil_Event_HFP_SignalQuality", 80)
        Assert.Equal("0", Label("mobilephone_signalstrength"))
    End Sub

    <Fact>
    Public Sub TheLinkLostOrReleasedStopsTheTimers()
        StartConnected()
        ' The private timer2 is shortened to 50 ms so that, once the stack stops, the
        ' presence-check indicator turns False within the wait; the connected label and the
        ' info-request timer indicator must follow.
        CType(PrivateField("timer2"), Timers.Timer).Interval = 50
        BluetoothStack.StopBluetooth()
        WaitFor(Function() Ind("mobilephone_timercheckdevicepresence") = "False")
        Assert.Equal("False", Label("mobilephone_connected"))
        Assert.Equal("False", Ind("mobilephone_timerrequestinfos"))
    End Sub

    <Fact>
    Public Sub PropertiesSettingsEnabledAndAbout()
        Start()
        Assert.Equal("Phone", Plugin.Properties("category"))
        Assert.Equal("MOBILEPHONE_PLAYER.skin", Plugin.Properties("src_skin"))
        Assert.Equal(GetType(RRExtension).Assembly.GetName().Version.ToString(), Plugin.Properties("version"))
        ' A property name the plugin does not know gives an empty string, not an error.
        Assert.Equal("", Plugin.Properties("unknown"))
        Plugin.Settings(Nothing)
        Assert.EndsWith("||MOBILEPHONE_SETTINGS", Commands())
        Plugin.Enabled(True)
        Assert.True(New RRSDK().Enabled)
        Plugin.Enabled(False)
        Assert.False(New RRSDK().Enabled)

        ' About does not return until its form closes, so it runs on its own thread; the test
        ' finds the form by its title, closes it on the form's own thread through Invoke, and
        ' expects the thread to end within 5 seconds.
        Dim about As New Threading.Thread(Sub() Plugin.About(Nothing))
        about.Start()
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "About (Bluesoleil RR Plugin)")
                    Return box IsNot Nothing
                End Function)
        box.Invoke(Sub() box.Close())
        Assert.True(about.Join(5000))
    End Sub
End Class
