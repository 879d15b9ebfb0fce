Imports System.IO
Imports System.Net.NetworkInformation

''' <summary>
''' Plug-in-wide values set by Initialize, and the helpers that every part uses.
''' </summary>
Public Module modMain
    ''' <summary>
    ''' MainPath is joined directly with subfolder names such as "Languages\" and "PhoneBook\", so
    ''' it must end with a separator. ToLog needs DebuglogPath set before its first call.
    ''' </summary>
    Public MainPath, SkinPath, DebuglogPath, dialNumber, MyCultureInfo, MyPhoneCultureInfo As String
    Public PluginRunForDS, pbapHistoryListIsSimplified, LoadMAPService As Boolean
    Public PluginSettings, TempPluginSettings As cMySettings
    Public hfpContactNumberInBlackList As Integer
    Public hfpCallerIDnoFormatted As PhoneNumberFormatter

    ''' <summary>Country names found in a culture's display name, with their calling codes.</summary>
    Private ReadOnly CountryCodes As New Dictionary(Of String, String) From {
        {"United States", "1"}, {"Canada", "1"}, {"Russia", "7"}, {"Netherlands", "31"}, {"Belgium", "32"},
        {"France", "33"}, {"Spain", "34"}, {"Italy", "39"}, {"Switzerland", "41"}, {"United Kingdom", "44"},
        {"Germany", "49"}, {"Australia", "61"}}
    ''' <summary>
    ''' Each append takes this lock, so log lines written from different threads land whole, one
    ''' after another.
    ''' </summary>
    Private ReadOnly logLock As New Object

    Public Sub ToLog(ByVal text As String)
        SyncLock logLock
            ' Each line is a 24-hour timestamp, a space, the text and CRLF. AppendAllText creates
            ' the file on the first write.
            File.AppendAllText(DebuglogPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & vbCrLf)
        End SyncLock
    End Sub

    ''' <summary>Appends one entry to a list file that the host loads with CLLOAD.</summary>
    Public Sub AddCustomList(ByVal listFile As String, ByVal text As String, ByVal value As String, ByVal image As String)
        ' The three fields are joined with "|" without escaping, so a "|" inside text or value
        ' shifts the fields the host reads.
        File.AppendAllText(listFile, text & "|" & value & "|" & image & vbCrLf)
    End Sub

    ''' <summary>Writes the names of the folder's subfolders, one a line, to folder & ".txt".</summary>
    Public Sub ListeDirectoriesIntoDirectory(ByVal folder As String)
        ' The list goes to a sibling file, so folder "C:\X\Skins" writes "C:\X\Skins.txt" and
        ' overwrites any earlier list. GetFileName keeps only each subfolder's last name segment.
        File.WriteAllLines(folder & ".txt", Directory.GetDirectories(folder).Select(Function(d) Path.GetFileName(d)).ToArray())
    End Sub

    ''' <summary>Sets each name=value line of the language file as a host variable.</summary>
    Public Sub ReadLanguageVars()
        Dim host As New RRSDK
        ' The language folder comes from TempPluginSettings, so the settings must be loaded before
        ' this runs.
        For Each line In File.ReadAllLines(MainPath & "Languages\" & TempPluginSettings.Language & "\Language.txt")
            ' The line is split at its first "=", so "A=b=c" sets A to "b=c". Lines without "="
            ' are skipped.
            If line.Contains("=") Then host.Execute("SETVAR;" & line.Substring(0, line.IndexOf("=")) & ";" & line.Substring(line.IndexOf("=") + 1), False)
        Next
    End Sub

    ''' <summary>
    ''' The first key found inside the display name wins, with case-sensitive matching. For example,
    ''' "English (United States)" gives "1". A name containing none of the keys gives "".
    ''' </summary>
    Public Function CountryToPhoneIndicatif(ByVal cultureDisplayName As String) As String
        For Each country In CountryCodes
            If cultureDisplayName.Contains(country.Key) Then Return country.Value
        Next
        Return ""
    End Function

    Public Function CountContactsInBlacklist() As Integer
        Dim blacklist = MainPath & "PhoneBook\MobilePhone_BlackList.txt"
        If Not File.Exists(blacklist) Then Return 0
        ' Blank and whitespace-only lines are not counted, and a missing file counts as 0.
        Return File.ReadAllLines(blacklist).Count(Function(l) l.Trim() <> "")
    End Function

    ''' <summary>The length of a WAV file in milliseconds: its data chunk's size over its byte rate.</summary>
    Public Function GetDuration(ByVal wavFile As String) As Double
        Using reader As New BinaryReader(File.OpenRead(wavFile))
            ' Offset 28 is where the byte rate sits in a canonical WAV header. For example, 44100
            ' Hz, 16-bit stereo gives 176400 bytes per second.
            reader.BaseStream.Position = 28
            Dim byteRate = reader.ReadInt32()
            ' Offset 12 skips the RIFF id, its size and "WAVE". The loop then walks id+size chunk
            ' headers until it reaches "data", stopping when fewer than 8 bytes remain.
            reader.BaseStream.Position = 12
            Do While reader.BaseStream.Position + 8 <= reader.BaseStream.Length
                Dim chunk As New String(reader.ReadChars(4))
                Dim size = reader.ReadInt32()
                ' A data size of 352800 at 176400 bytes per second gives 2000 ms. A byte rate of 0
                ' yields Infinity, or NaN when the size is also 0.
                If chunk = "data" Then Return size * 1000.0 / byteRate
                reader.BaseStream.Position += size
            Loop
        End Using
        ' This is reached when no "data" chunk header is found before the end of the stream.
        Return 0
    End Function

    Public Function GetVersionSdkDll() As String
        Return BluetoothStack.Version
    End Function

    Public Function ChechkGPSHeading() As Double
        ' Val parses only the leading numeric part, so an unset or non-numeric GPSHEADING gives 0.
        Return Val(New RRSDK().GetInfo("GPSHEADING", ""))
    End Function

    Private Function UpInterfaces() As IEnumerable(Of NetworkInterface)
        ' Every Net_ check below starts from this list, so adapters that are down and the loopback
        ' adapter never count.
        Return NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.OperationalStatus = OperationalStatus.Up AndAlso n.NetworkInterfaceType <> NetworkInterfaceType.Loopback)
    End Function

    Private Function IsBluetooth(ByVal adapter As NetworkInterface) As Boolean
        ' The match is case-insensitive on description and name together. That is how a Bluetooth
        ' adapter reporting itself as Ethernet is told apart from a wired LAN.
        Return (adapter.Description & adapter.Name).ToLower().Contains("bluetooth")
    End Function

    Public Function Net_IsLANconnected() As Boolean
        ' A Bluetooth PAN adapter of type Ethernet is excluded here, so it counts only toward the
        ' PAN check.
        Return UpInterfaces().Any(Function(n) n.NetworkInterfaceType = NetworkInterfaceType.Ethernet AndAlso Not IsBluetooth(n))
    End Function

    Public Function Net_IsWiFiConnected() As Boolean
        Return UpInterfaces().Any(Function(n) n.NetworkInterfaceType = NetworkInterfaceType.Wireless80211)
    End Function

    Public Function Net_IsBlueToothPANconnected() As Boolean
        ' Any Bluetooth adapter that is up counts as PAN, whatever its interface type.
        Return UpInterfaces().Any(AddressOf IsBluetooth)
    End Function

    Public Function Net_NetworkDescription() As String
        ' This is the first up adapter in enumeration order, not necessarily the one carrying
        ' traffic. It gives "" when none is up.
        Return If(UpInterfaces().FirstOrDefault()?.Description, "")
    End Function

    Public Function Net_LanType() As String
        Return If(UpInterfaces().FirstOrDefault()?.NetworkInterfaceType.ToString(), "")
    End Function

    Public Function BluetoothPANNetworkAdapter() As Boolean
        ' Unlike Net_IsBlueToothPANconnected, this ignores operational status, so an adapter that
        ' is present but down still gives True.
        Return NetworkInterface.GetAllNetworkInterfaces().Any(AddressOf IsBluetooth)
    End Function
End Module
