Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Xunit

''' <summary>The ring timer, the system-information list, and the rules of settings and numbers.</summary>
Public Class SystemTests
    Inherits PluginTest

    <Fact>
    Public Sub WithoutARingToneNoRingTimerIsBuilt()
        ' With the ring tone file gone before start, the private timer3 is never built and stays
        ' Nothing.
        File.Delete(Folder & "RingTone/ringin.wav")
        Start()
        Assert.Null(PrivateField("timer3"))
    End Sub

    <Fact>
    Public Sub SystemInformationListIsBuiltAndLoaded()
        Start()
        Plugin.GetVersionFromRegistry()
        ' Section lines are those not starting with a space, and the section name is the text
        ' before the first '|'; the sections must come in this fixed order.
        Dim sections = File.ReadAllLines(Folder & "SysInfo.lst").Where(Function(l) Not l.StartsWith(" ")).Select(Function(l) l.Split("|"c)(0))
        Assert.Equal({"Computer", "Processor", "Memory", "Hard Drives", "Screens", ".Net Framework installed"}, sections)
        ' The host is told to load the list from the extension folder under the application
        ' start-up path.
        Assert.EndsWith("CLLOAD;" & Application.StartupPath & "\Extentions\MobilePhone\SysInfo.lst", Commands())
        Assert.Equal("-", Label("mobilephone_settingsinfo"))
    End Sub

    <Fact>
    Public Sub Framework35IsReadyOnlyWithItsRegistryKey()
        Const ndp = "SOFTWARE\Microsoft\NET Framework Setup\NDP"
        ' The NDP tree is cleared first and last so the result depends only on the keys this test
        ' makes; a key named v3.5.1 alone is not enough, only v3.5 makes the check pass.
        Registry.LocalMachine.DeleteSubKeyTree(ndp, False)
        Assert.False(Plugin.CheckFramework35Ready())
        Registry.LocalMachine.CreateSubKey(ndp & "\v3.5.1").Close()
        Assert.False(Plugin.CheckFramework35Ready())
        Registry.LocalMachine.CreateSubKey(ndp & "\v3.5").Close()
        Assert.True(Plugin.CheckFramework35Ready())
        Registry.LocalMachine.DeleteSubKeyTree(ndp, False)
    End Sub

    <Fact>
    Public Sub OperatingSystemArchitectureIsTheSystemsEvenForA32BitProcess()
        ' A 32-bit process on a 64-bit system sees x86 here; the machine that runs the tests is 64-bit.
        Dim saved = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        ' x86 is what a 32-bit process sees, yet the result must still be "64 Bits", so the method
        ' cannot go by this variable alone; it is restored so other tests are unaffected.
        Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", "x86")
        Assert.Equal("64 Bits", Plugin.GetOSArchitecture())
        Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", saved)
    End Sub

    <Fact>
    Public Sub SettingsSurviveTheirXmlAndCompareByEverySetting()
        Dim saved = Settings()
        saved.PhoneDeviceName = "MyPhone"
        saved.RunOnStart = True
        cMySettings.SerializeToXML(saved)
        Dim loaded As New cMySettings(Folder & "MobilePhone")
        cMySettings.DeseralizeFromXML(loaded)
        ' Compare must notice a single changed country code and a changed EmergencyNumber, and a
        ' settings object made by the copy constructor must hold its own list: changing the copy's
        ' second code to 44 leaves the source's at 33.
        Assert.True(cMySettings.Compare(saved, loaded))
        loaded.PhoneCountryCodes(1) = "33"
        Assert.False(cMySettings.Compare(saved, loaded))
        Dim copy As New cMySettings(loaded)
        Assert.True(cMySettings.Compare(loaded, copy))
        copy.PhoneCountryCodes(1) = "44"
        Assert.Equal("33", loaded.PhoneCountryCodes(1))
        ' After Copy the two settings compare equal again.
        cMySettings.Copy(saved, loaded)
        Assert.True(cMySettings.Compare(saved, loaded))
        loaded.EmergencyNumber = "911"
        Assert.False(cMySettings.Compare(saved, loaded))
    End Sub

    <Fact>
    Public Sub AVersionChangeDeletesTheSettingsOnce()
        Dim saved = Settings()
        saved.PhoneDeviceName = "MyPhone"
        LastVersion = "0.0"
        Start(saved)
        ' The first start after a version change discards the saved settings, so the name is back
        ' to NONAME; the settings are then written again, and a second start with no version reset
        ' keeps "MyPhone".
        Assert.Equal("NONAME", TempPluginSettings.PhoneDeviceName)
        Plugin.Terminate()
        Dim again As New RRExtension
        cMySettings.SerializeToXML(saved)
        again.Initialize(Root)
        again.Terminate()
        Assert.Equal("MyPhone", TempPluginSettings.PhoneDeviceName)
    End Sub

    <Fact>
    Public Sub EmptyCountryCodesBringBackTheDefaults()
        Dim saved = Settings()
        saved.PhoneDeviceName = "MyPhone"
        ' An emptied country-code list is refilled with the defaults on start, so the culture
        ' label reads 44 and the XML on disk holds 44 again.
        saved.PhoneCountryCodes.Clear()
        Start(saved)
        Assert.Equal({"44", "NONAME"}, {Label("mobilephone_phoneculture"), TempPluginSettings.PhoneDeviceName})
        Assert.Contains("<string>44</string>", File.ReadAllText(Folder & "MobilePhone.xml"))
        Assert.True(cMySettings.Compare(PluginSettings, TempPluginSettings))
    End Sub

    <Fact>
    Public Sub BlacklistedNumbersAreCounted()
        Start()
        Assert.Equal("0", Label("mobilephone_blacklistcount"))
        Plugin.Terminate()
        ' Of the three lines, the empty one is not counted, giving 2; the file is written before a
        ' new Initialize because the count is read at start-up.
        File.WriteAllLines(Folder & "PhoneBook/MobilePhone_BlackList.txt", {"0612345678", "", "+447700900123"})
        Dim again As New RRExtension
        again.Initialize(Root)
        Assert.Equal("2", again.ReturnLabel("mobilephone_blacklistcount", ""))
        again.Terminate()
    End Sub

    <Fact>
    Public Sub CountryCallingCodeFromTheCultureName()
        ' The United Kingdom culture name gives 44, while the invariant culture name gives an
        ' empty string.
        Assert.Equal("44", CountryToPhoneIndicatif("English (United Kingdom)"))
        Assert.Equal("", CountryToPhoneIndicatif("Invariant Language (Invariant Country)"))
    End Sub
End Class
