' Stand-in for the Bluetooth stack and the phones paired with it (a device, not rebuilt here).
' A test or the example pairs phones, sets what they report and sends their events; the stack
' passes every event to the callbacks that the plug-in's modules registered.
Imports System.Threading

Public Class BluetoothDevice
    Public Name, Address As String
    Public Services As String()
    Public Battery, Signal As Integer
End Class

Public NotInheritable Class BluetoothStack
    Public Shared ReadOnly Version As String = "1.0 (stand-in)"
    Public Shared ReadOnly Devices As New Dictionary(Of String, BluetoothDevice)
    ''' <summary>Connected services and the device that each one is connected to.</summary>
    Public Shared ReadOnly Connections As New Dictionary(Of String, String)
    ''' <summary>Every command sent, as "SERVICE:command".</summary>
    Public Shared ReadOnly Sent As New List(Of String)
    Public Shared Initialized, BluetoothOn As Boolean
    Private Shared ReadOnly callbacks As New List(Of Action(Of String, Object()))

    Public Shared Function IsInstalled() As Boolean
        Return True
    End Function

    Public Shared Sub Init()
        Initialized = True
    End Sub

    Public Shared Sub Done()
        Initialized = False
    End Sub

    Public Shared Sub StartBluetooth()
        BluetoothOn = True
    End Sub

    ''' <summary>Bluetooth off drops every link.</summary>
    Public Shared Sub StopBluetooth()
        BluetoothOn = False
        SyncLock Devices
            Connections.Clear()
        End SyncLock
    End Sub

    Public Shared Function Pair(ByVal name As String, ByVal address As String, ByVal ParamArray services As String()) As BluetoothDevice
        Dim phone As New BluetoothDevice With {.Name = name, .Address = address, .Services = services}
        SyncLock Devices
            Devices(name) = phone
        End SyncLock
        PhoneSends("BlueSoleil_Status_DevicePaired", name)
        Return phone
    End Function

    ''' <summary>The paired device of that name, Nothing when none.</summary>
    Public Shared Function Device(ByVal name As String) As BluetoothDevice
        SyncLock Devices
            Return If(name IsNot Nothing AndAlso Devices.ContainsKey(name), Devices(name), Nothing)
        End SyncLock
    End Function

    ''' <summary>Fails after about a second, as a page time-out does, unless Bluetooth is on and the paired device offers the service.</summary>
    Public Shared Function Connect(ByVal name As String, ByVal service As String) As Boolean
        Dim phone = Device(name)
        If Not BluetoothOn OrElse phone Is Nothing OrElse Not phone.Services.Contains(service) Then
            Thread.Sleep(1000)
            Return False
        End If
        SyncLock Devices
            Connections(service) = name
        End SyncLock
        PhoneSends("BlueSoleil_Status_ServiceConnectedOutbound", service)
        Return True
    End Function

    Public Shared Sub Disconnect(ByVal service As String)
        SyncLock Devices
            If Not Connections.Remove(service) Then Return
        End SyncLock
        PhoneSends("BlueSoleil_Status_ServiceDisconnectedOutbound", service)
    End Sub

    Public Shared Function IsConnected(ByVal service As String) As Boolean
        SyncLock Devices
            Return Connections.ContainsKey(service)
        End SyncLock
    End Function

    ''' <summary>Sends a command over a connected service; the phone answers AT+CBC with its battery and AT+CSQ with its signal.</summary>
    Public Shared Sub Send(ByVal service As String, ByVal command As String)
        Dim phone As BluetoothDevice = Nothing
        SyncLock Devices
            Sent.Add(service & ":" & command)
            If Connections.ContainsKey(service) Then phone = Devices(Connections(service))
        End SyncLock
        If phone Is Nothing OrElse service <> "HFP" Then Return
        If command = "AT+CBC" Then PhoneSends("BlueSoleil_Event_HFP_BatteryCharge", phone.Battery)
        If command = "AT+CSQ" Then PhoneSends("BlueSoleil_Event_HFP_SignalQuality", phone.Signal)
    End Sub

    Public Shared Sub Plug()
        PhoneSends("BlueSoleil_Status_Plugged")
    End Sub

    Public Shared Sub Unplug()
        StopBluetooth()
        PhoneSends("BlueSoleil_Status_Unplugged")
    End Sub

    Public Shared Sub RegisterCallback(ByVal callback As Action(Of String, Object()))
        SyncLock callbacks
            If Not callbacks.Contains(callback) Then callbacks.Add(callback)
        End SyncLock
    End Sub

    Public Shared Sub UnregisterCallback(ByVal callback As Action(Of String, Object()))
        SyncLock callbacks
            callbacks.Remove(callback)
        End SyncLock
    End Sub

    ''' <summary>The phone (or the stack) sends an event by its name to every registered callback.</summary>
    Public Shared Sub PhoneSends(ByVal eventName As String, ByVal ParamArray values As Object())
        Dim targets As Action(Of String, Object())()
        SyncLock callbacks
            targets = callbacks.ToArray()
        End SyncLock
        For Each callback In targets
            callback(eventName, values)
        Next
    End Sub
End Class
