Imports System.IO
Imports System.Management
Imports Microsoft.Win32

''' <summary>
''' What the system-information list shows of this computer. The CPU's details and the battery
''' come through System.Management, and are empty (no battery) where it answers nothing.
''' </summary>
Public Class cSystemInfo
    Public Shared ReadOnly Property IsLaptop As Boolean
        Get
            ' Query returns "" when WMI fails, and "" is not "True", so an error reads as not a
            ' laptop.
            Return Query("Win32_Battery", Function(batteries) (batteries.Count > 0).ToString()) = "True"
        End Get
    End Property

    ''' <summary>
    ''' Initialized once, when the class is first used, so later calls return that first count.
    ''' </summary>
    Public Shared ReadOnly Property NumberOfCPUsLogical As Integer = Environment.ProcessorCount

    Public Shared ReadOnly Property NumberOfCPUsPhysical As String
        Get
            ' Counts the Win32_Processor instances. The result is "" when WMI cannot answer.
            Return Query("Win32_Processor", Function(cpus) cpus.Count.ToString())
        End Get
    End Property

    ''' <summary>
    ''' These initializers run once, when the class is first touched. Each of them runs its own WMI
    ''' query, and later reads return the cached text, so ClockSpeedCurrent stays at the speed read
    ''' then.
    ''' </summary>
    Public Shared ReadOnly Property CPUManufacturer As String = ProcessorValue("Manufacturer")
    Public Shared ReadOnly Property CPUName As String = ProcessorValue("Name")
    Public Shared ReadOnly Property CPUDescription As String = ProcessorValue("Description")
    Public Shared ReadOnly Property AddressWidth As String = ProcessorValue("AddressWidth")
    Public Shared ReadOnly Property ClockSpeedMax As String = ProcessorValue("MaxClockSpeed")
    Public Shared ReadOnly Property ClockSpeedCurrent As String = ProcessorValue("CurrentClockSpeed")

    Public Shared ReadOnly Property DiskSpace As List(Of String)
        Get
            ' Drives that are not ready are skipped before their sizes are read. Each line looks
            ' like "C:\ = 12,345,678 free of 99,999,999".
            Return DriveInfo.GetDrives().Where(Function(d) d.IsReady).Select(Function(d) d.Name & " = " & d.AvailableFreeSpace.ToString("#,##0") & " free of " & d.TotalSize.ToString("#,##0")).ToList()
        End Get
    End Property

    Public Shared ReadOnly Property Screens As List(Of String)
        Get
            ' One line for each screen, giving its device name and its full bounds, e.g. "name =
            ' 1920 x 1080".
            Return Screen.AllScreens.Select(Function(s) s.DeviceName & " = " & s.Bounds.Width & " x " & s.Bounds.Height).ToList()
        End Get
    End Property

    ''' <summary>The versions under the registry key NDP, without their leading "v".</summary>
    Public Shared ReadOnly Property ListFrameworkVersions As List(Of String)
        Get
            Using ndp = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP")
                ' A missing key gives an empty list instead of an exception.
                If ndp Is Nothing Then Return New List(Of String)
                ' TrimStart removes every leading "v", so "v4" becomes "4". Subkey names that are
                ' not versions are passed on unchanged.
                Return ndp.GetSubKeyNames().Select(Function(k) k.TrimStart("v"c)).ToList()
            End Using
        End Get
    End Property

    Public Shared ReadOnly Property HighestFrameworkVersion As String
        Get
            ' Val sorts the names as numbers: "3.5" gives 3.5 and "4.0.30319" gives 4, because
            ' parsing stops at the second point. Names that are not numbers give 0 and sort first,
            ' and an empty list yields Nothing, which becomes "".
            Return If(ListFrameworkVersions.OrderBy(Function(v) Val(v)).LastOrDefault(), "")
        End Get
    End Property

    Private Shared Function ProcessorValue(ByVal name As String) As String
        ' First() throws when there is no processor instance, and Query then turns that into "".
        ' Convert.ToString turns a Nothing property value into "".
        Return Query("Win32_Processor", Function(cpus) Convert.ToString(cpus.Cast(Of ManagementObject)().First()(name)))
    End Function

    ''' <summary>What read makes of the instances of a WMI class, "" when WMI answers nothing.</summary>
    Private Shared Function Query(ByVal wmiClass As String, ByVal read As Func(Of ManagementObjectCollection, String)) As String
        Try
            Using searcher As New ManagementObjectSearcher("SELECT * FROM " & wmiClass)
                ' read runs inside the Try, so an exception thrown by read also gives "". Using
                ' disposes the searcher once the text is built.
                Return read(searcher.Get())
            End Using
        Catch
            Return ""
        End Try
    End Function
End Class
