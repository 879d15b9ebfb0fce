Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays the plug-in's folder below the test host's, as the host does, resets the host and the
''' Bluetooth stack, and terminates the plug-in after each test.
''' </summary>
Public MustInherit Class PluginTest
    Implements IDisposable

    ''' <summary>
    ''' The plug-in's Initialize gets Root, and its own folder lies in Root as "MobilePhone". Folder
    ''' ends with "/", so tests can append relative paths.
    ''' </summary>
    Protected Shared ReadOnly Root As String = Path.Combine(Application.StartupPath, "Extentions")
    Protected Shared ReadOnly Folder As String = Path.Combine(Root, "MobilePhone") & "/"
    Protected ReadOnly Plugin As New RRExtension
    ''' <summary>
    ''' Dispose calls Terminate only when Start ran.
    ''' </summary>
    Private started As Boolean

    Protected Sub New()
        ' The whole tree is deleted and copied again, so files a previous test wrote, such as a
        ' phonebook, do not carry over.
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        Dim shipped = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Extentions", "MobilePhone")
        For Each shippedFile In Directory.GetFiles(shipped, "*", SearchOption.AllDirectories)
            ' The +1 drops the separator after the shipped folder, leaving the path relative to
            ' it.
            Dim target = Folder & shippedFile.Substring(shipped.Length + 1)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(shippedFile, target)
        Next
        ' RRSDK guards Commands and Log with this same lock, so resetting under it does not race
        ' with plug-in threads still writing.
        SyncLock RRSDK.Variables
            RRSDK.Variables.Clear()
            RRSDK.Commands.Clear()
            RRSDK.Log.Clear()
        End SyncLock
        ' StopBluetooth empties the connections but leaves registered callbacks in place.
        BluetoothStack.StopBluetooth()
        BluetoothStack.Devices.Clear()
        BluetoothStack.Sent.Clear()
        ' The running assembly's version is stored as the last-started version before every test.
        LastVersion = GetType(RRExtension).Assembly.GetName().Version.ToString()
    End Sub

    ''' <summary>The version that the plug-in saved at its last start (My.Settings).</summary>
    Protected Shared WriteOnly Property LastVersion As String
        Set(value As String)
            ' The settings class of the plug-in's assembly is reached by reflection, and Default
            ' is shared, so its getter takes Nothing.
            Dim settings = GetType(RRExtension).Assembly.GetType("MobilePhone.My.MySettings")
            settings.GetProperty("LastVersion").SetValue(settings.GetProperty("Default").GetValue(Nothing), value)
        End Set
    End Property

    Protected Shared Function Settings() As cMySettings
        Dim saved As New cMySettings(Folder & "MobilePhone")
        ' Tests change fields of these defaults and hand the object to Start.
        cMySettings.SetToDefault(saved, True)
        Return saved
    End Function

    ''' <summary>Starts the plug-in as the host does, with these settings saved first.</summary>
    Protected Sub Start(Optional saved As cMySettings = Nothing)
        ' The settings are saved before Initialize so the plug-in reads them when it starts. With
        ' Nothing, whatever settings file is already in Folder is used.
        If saved IsNot Nothing Then cMySettings.SerializeToXML(saved)
        Plugin.Initialize(Root)
        started = True
    End Sub

    ''' <summary>Starts with RunOnStart and a paired phone, and waits until HFP is connected.</summary>
    Protected Sub StartConnected(ParamArray services As String())
        ' HFP and MAP are offered when no services are given. A connect to a service the phone
        ' lacks fails after a one-second sleep.
        BluetoothStack.Pair("MyPhone", "00:11:22:33:44:55", If(services.Length = 0, {"HFP", "MAP"}, services))
        Dim saved = Settings()
        saved.RunOnStart = True
        saved.PhoneDeviceName = "MyPhone"
        Start(saved)
        ' Connecting happens after Initialize returns, so the test waits for the label instead of
        ' asserting at once.
        WaitFor(Function() Label("mobilephone_connected") = "True")
    End Sub

    Protected Function Label(ByVal name As String) As String
        Return Plugin.ReturnLabel(name, "")
    End Function

    Protected Function Ind(ByVal name As String) As String
        Return Plugin.ReturnIndicatorEx(name)
    End Function

    ''' <summary>
    ''' PhoneSends calls every registered callback on the test thread before returning, so asserts
    ''' right after see the event's effect.
    ''' </summary>
    Protected Shared Sub Phone(ByVal eventName As String, ByVal ParamArray values As Object())
        BluetoothStack.PhoneSends(eventName, values)
    End Sub

    Protected Shared Function Commands() As String
        SyncLock RRSDK.Variables
            ' Joining with "||" turns the commands into one string, so Assert.Contains and
            ' DoesNotContain search it as a substring.
            Return String.Join("||", RRSDK.Commands)
        End SyncLock
    End Function

    ''' <summary>A private field of the plug-in (a WithEvents field is a property).</summary>
    Protected Function PrivateField(ByVal name As String) As Object
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' If returns the field's value when a field of that name exists, and otherwise the
        ' property's. It gives Nothing when neither exists.
        Return If(GetType(RRExtension).GetField(name, flags)?.GetValue(Plugin), GetType(RRExtension).GetProperty(name, flags)?.GetValue(Plugin))
    End Function

    Protected Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until = DateTime.Now.AddSeconds(10)
        ' This polls every 50 ms for up to 10 seconds. The final assert evaluates the condition
        ' once more, so a timeout fails the test.
        Do Until condition() OrElse DateTime.Now > until
            Threading.Thread.Sleep(50)
        Loop
        Assert.True(condition())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The plug-in is terminated before its folder is deleted.
        If started Then Plugin.Terminate()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub
End Class
