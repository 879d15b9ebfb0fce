Imports System.Threading
Imports System.Windows.Forms
Imports MobilePhone

''' <summary>
''' Does the host's part: loads the plug-in and runs one command a line from standard input,
''' printing each answer on one line.
''' </summary>
Module Program
    Sub Main()
        Dim plugin As New RRExtension
        ' Counts of RRSDK.Commands and RRSDK.Log entries already printed.
        Dim commandsSeen = 0, logSeen = 0
        Do
            Dim line = Console.ReadLine()
            ' The end of input acts as "quit", so Terminate still runs.
            If line Is Nothing Then line = "quit"
            ' The line splits into at most three parts, so "set Name a b" gives arg "Name" and
            ' rest "a b".
            Dim words = line.Trim().Split({" "c}, 3)
            Dim arg = If(words.Length > 1, words(1), "")
            Dim rest = If(words.Length > 2, words(2), "")
            Select Case words(0)
                Case "" : Continue Do
                Case "set"
                    SyncLock RRSDK.Variables
                        RRSDK.Variables(arg) = rest
                    End SyncLock
                    Console.WriteLine("ok")
                Case "init"
                    plugin.Initialize(Application.StartupPath & "\Extentions\")
                    Thread.Sleep(1500) ' the start-up connection runs in the background
                    Console.WriteLine("ok")
                Case "quit"
                    plugin.Terminate()
                    Console.WriteLine("bye")
                    Exit Do
                Case "prop" : Console.WriteLine(plugin.Properties(arg))
                Case "label" : Console.WriteLine(plugin.ReturnLabel(arg, ""))
                Case "ind" : Console.WriteLine(plugin.ReturnIndicatorEx(arg))
                Case "about"
                    ' About runs on a background thread so the loop keeps reading, and the thread
                    ' does not keep the process alive after quit.
                    Dim box As New Thread(Sub() plugin.About(Nothing))
                    box.IsBackground = True
                    box.Start()
                    Console.WriteLine("about box shown")
                Case "settings" : plugin.Settings(Nothing) : Console.WriteLine("ok")
                Case "enable" : plugin.Enabled(CBool(arg)) : Console.WriteLine(New RRSDK().Enabled)
                Case "sysinfo" : plugin.GetVersionFromRegistry() : Console.WriteLine("ok")
                Case "fw35" : Console.WriteLine(plugin.CheckFramework35Ready())
                Case "arch" : Console.WriteLine(plugin.GetOSArchitecture())
                Case "ring" : plugin.TimerRinggingBuild() : Console.WriteLine("ok")
                ' "pair Phone AA:BB HFP,A2DP" gives the address "AA:BB" and the services from the
                ' last word, split on commas.
                Case "pair" : BluetoothStack.Pair(arg, rest.Split(" "c)(0), rest.Split(" "c).Last().Split(","c)) : Console.WriteLine("ok")
                Case "phone"
                    BluetoothStack.PhoneSends(arg, If(rest = "", New Object() {}, rest.Split(" "c)))
                    Console.WriteLine("ok")
                Case "host"
                    SyncLock RRSDK.Variables
                        ' RRSDK adds to Commands and Log under this same lock, so the saved counts
                        ' match what was printed.
                        Console.WriteLine("commands: " & String.Join(" || ", RRSDK.Commands.Skip(commandsSeen)) & " ; log: " & String.Join(" | ", RRSDK.Log.Skip(logSeen)))
                        commandsSeen = RRSDK.Commands.Count
                        logSeen = RRSDK.Log.Count
                    End SyncLock
                Case Else : Console.WriteLine("unknown command: " & words(0))
            End Select
        Loop
    End Sub
End Module
