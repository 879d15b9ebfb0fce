' Gathers computer, processor, memory, drive, screen and .NET Framework details into a list file
' and asks the host through SDK.Execute to show it in a menu, and also prepares a repeating timer
' that plays a ring tone. GetVersionFromRegistry writes the whole SysInfo.lst before its final
' command loads it, so the file must be complete before that call. TimerRinggingBuild creates
' timer3 once and wires it to TimerRingin. CheckFramework35Ready reads the same framework list
' used in the report.
Imports System.Management

Partial Public Class RRExtension

    Public Sub GetVersionFromRegistry()
        ' Shows a waiting message first, because reading the processor, drive and framework
        ' details can take a moment.
        SDK.Execute("SETVAR;MOBILEPHONE_SETTINGSINFO;Please, wait !!!", False)
        ' Deletes any earlier file so each call rebuilds the list from scratch.
        If IO.File.Exists(MainPath & "SysInfo.lst") = True Then IO.File.Delete(MainPath & "SysInfo.lst")
        ' Each row passes the same text twice with an empty third argument. Headings have no
        ' indent, values have four spaces and framework versions have eight, so the list reads as
        ' nested groups.
        AddCustomList(MainPath & "SysInfo.lst", "Computer", "Computer", "")
        AddCustomList(MainPath & "SysInfo.lst", "    Name = " & My.Computer.Name, "    Name = " & My.Computer.Name, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Is a Laptop = " & cSystemInfo.IsLaptop.ToString, "    Is a Laptop = " & cSystemInfo.IsLaptop.ToString, "")
        AddCustomList(MainPath & "SysInfo.lst", "    UI Culture = " & My.Computer.Info.InstalledUICulture.ToString, "    UI Culture = " & My.Computer.Info.InstalledUICulture.ToString, "")
        AddCustomList(MainPath & "SysInfo.lst", "    OS FullName = " & My.Computer.Info.OSFullName.ToString, "    OS FullName = " & My.Computer.Info.OSFullName.ToString, "")
        AddCustomList(MainPath & "SysInfo.lst", "    OS Platform = " & GetOSArchitecture(), "    OS Platform = " & GetOSArchitecture(), "")
        AddCustomList(MainPath & "SysInfo.lst", "    OS Version = " & My.Computer.Info.OSVersion.ToString, "    OS Version = " & My.Computer.Info.OSVersion.ToString, "")
        AddCustomList(MainPath & "SysInfo.lst", "Processor", "Processor", "")
        AddCustomList(MainPath & "SysInfo.lst", "    Number Physical = " & cSystemInfo.NumberOfCPUsPhysical, "    Number Physical = " & cSystemInfo.NumberOfCPUsPhysical, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Number Logical = " & cSystemInfo.NumberOfCPUsLogical, "    Number Logical = " & cSystemInfo.NumberOfCPUsLogical, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Manufacturer = " & cSystemInfo.CPUManufacturer, "    Manufacturer = " & cSystemInfo.CPUManufacturer, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Name = " & cSystemInfo.CPUName, "    Name = " & cSystemInfo.CPUName, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Description = " & cSystemInfo.CPUDescription, "    Description = " & cSystemInfo.CPUDescription, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Address Width = " & cSystemInfo.AddressWidth, "    Address Width = " & cSystemInfo.AddressWidth, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Clock Speed Max = " & cSystemInfo.ClockSpeedMax, "    Clock Speed Max = " & cSystemInfo.ClockSpeedMax, "")
        AddCustomList(MainPath & "SysInfo.lst", "    Clock Speed Current = " & cSystemInfo.ClockSpeedCurrent, "    Clock Speed Current = " & cSystemInfo.ClockSpeedCurrent, "")
        AddCustomList(MainPath & "SysInfo.lst", "Memory", "Memory", "")
        ' "#,##0" adds group separators with no decimals. For example, 8589934592 bytes becomes
        ' "8,589,934,592", using the current culture's separator.
        AddCustomList(MainPath & "SysInfo.lst", "    Total Physical = " & My.Computer.Info.TotalPhysicalMemory.ToString("#,##0"), "    Total Physical = " & My.Computer.Info.TotalPhysicalMemory.ToString("#,##0"), "")
        AddCustomList(MainPath & "SysInfo.lst", "    Available Physical = " & My.Computer.Info.AvailablePhysicalMemory.ToString("#,##0"), "    Available Physical = " & My.Computer.Info.AvailablePhysicalMemory.ToString("#,##0"), "")
        AddCustomList(MainPath & "SysInfo.lst", "    Total Virtual = " & My.Computer.Info.TotalVirtualMemory.ToString("#,##0"), "    Total Virtual = " & My.Computer.Info.TotalVirtualMemory.ToString("#,##0"), "")
        AddCustomList(MainPath & "SysInfo.lst", "    Available Virtual = " & My.Computer.Info.AvailableVirtualMemory.ToString("#,##0"), "    Available Virtual = " & My.Computer.Info.AvailableVirtualMemory.ToString("#,##0"), "")
        AddCustomList(MainPath & "SysInfo.lst", "Hard Drives", "Hard Drives", "")
        'Get the drives() info
        For Each Item In cSystemInfo.DiskSpace
            AddCustomList(MainPath & "SysInfo.lst", "    " & Item, "    " & Item, "")
        Next

        AddCustomList(MainPath & "SysInfo.lst", "Screens", "Screens", "")
        For Each Item In cSystemInfo.Screens
            AddCustomList(MainPath & "SysInfo.lst", "    " & Item, "    " & Item, "")
        Next

        AddCustomList(MainPath & "SysInfo.lst", ".Net Framework installed", ".Net Framework installed", "")
        AddCustomList(MainPath & "SysInfo.lst", "    Highest = " & cSystemInfo.HighestFrameworkVersion, "    Highest = " & cSystemInfo.HighestFrameworkVersion, "")

        AddCustomList(MainPath & "SysInfo.lst", "    All", "    All", "")
        For Each Item In cSystemInfo.ListFrameworkVersions
            AddCustomList(MainPath & "SysInfo.lst", "        " & Item, "        " & Item, "")
        Next
        ' Commands are joined by "||" and run in order. They clear the waiting message to "-", set
        ' the title, open the skin menu, empty the current list and then load the newly written
        ' file.
        SDK.Execute("SETVAR;MOBILEPHONE_SETTINGSINFO;-||SETVAR;MOBILEPHONE_INFO;*** System Informations ***||MENU;MOBILEPHONE_INFO.skin||CLCLEAR;ALL||CLLOAD;" & MainPath & "SysInfo.lst", False)
    End Sub

    Public Function CheckFramework35Ready() As Boolean
        ' Starts as False, so the function returns False when no entry matches.
        CheckFramework35Ready = False
        For Each item In cSystemInfo.ListFrameworkVersions
            ' The test needs an exact string match, so an entry such as "3.5 SP1" would not count.
            If item = "3.5" Then
                Return True
            End If
        Next
    End Function

    Public Sub TimerRinggingBuild()
        Try
            Dim timemax As Double = 0
            ' If the wav file is missing, the sub returns without creating a timer and timer3
            ' stays Nothing.
            If IO.File.Exists(MainPath & "RingTone\ringin.wav") = True Then
                timemax = GetDuration(MainPath & "RingTone\ringin.wav")
            Else
                Exit Sub
            End If
            
            ' The timer is built only once. Later calls do not recalculate the interval, even if
            ' the wav file has changed.
            If IsNothing(timer3) = True Then
                timer3 = New Timers.Timer
                ' Interval is in milliseconds, and the added 2000 puts a two-second gap after the
                ' rounded duration before the next ring.
                timer3.Interval = Math.Round(timemax) + 2000
                AddHandler timer3.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf TimerRingin)
                timer3.AutoReset = True
                ' AutoReset repeats the tick, but the timer is left disabled, so nothing rings
                ' until Enabled is set.
                timer3.Enabled = False
            End If
        Catch ex As Exception
            ' Any exception, including one from GetDuration, is shown to the user instead of being
            ' passed up.
            MessageBox.Show(ex.Message)
        End Try

        
    End Sub

    Private Sub TimerRingin()
        ' Runs on every tick, but plays the sound only while PluginRunForDS is True. On other
        ' ticks it does nothing while the timer keeps running.
        If PluginRunForDS = True Then
            SDK.Execute("PLAYSOUND;" & MainPath & "RingTone\ringin.wav", False)
        End If
    End Sub

End Class
