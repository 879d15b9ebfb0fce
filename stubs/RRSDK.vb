' Stand-in for the car-PC front end's SDK object (the host), which loads the plug-in; not the host.
' The host is one process, so all instances share its state: its variables, the commands it was
' asked to execute and its log.
Public Class RRSDK
    Public Shared ReadOnly Variables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Shared ReadOnly Commands As New List(Of String)
    Public Shared ReadOnly Log As New List(Of String)
    Private Shared hostEnabled As Boolean

    Public Property Enabled As Boolean
        Get
            Return hostEnabled
        End Get
        Set(value As Boolean)
            hostEnabled = value
        End Set
    End Property

    ''' <summary>Runs each command of a "||" separated list; SETVAR and SETVARBYCODE set variables.</summary>
    Public Sub Execute(ByVal commandList As String, ByVal wait As Boolean)
        For Each item In commandList.Split({"||"}, StringSplitOptions.None)
            Dim parts = item.Split({";"c}, 3)
            SyncLock Variables
                Commands.Add(item)
                If parts.Length = 3 AndAlso parts(0).ToUpper() = "SETVAR" Then Variables(parts(1)) = parts(2)
            End SyncLock
            If parts.Length = 3 AndAlso parts(0).ToUpper() = "SETVARBYCODE" Then
                Dim value = GetInfo(parts(2), "")
                SyncLock Variables
                    Variables(parts(1)) = value
                End SyncLock
            End If
        Next
    End Sub

    ''' <summary>"=$NAME$" and a plain code both give the host variable of that name ("" when unset).</summary>
    Public Function GetInfo(ByVal code As String, ByVal format As String) As String
        Dim name = If(code.StartsWith("=$") AndAlso code.EndsWith("$") AndAlso code.Length > 3, code.Substring(2, code.Length - 3), code)
        Dim value As String = Nothing
        SyncLock Variables
            Variables.TryGetValue(name, value)
        End SyncLock
        Return If(value, "")
    End Function

    Public Function GetInd(ByVal name As String, ByVal format As String) As String
        Return GetInfo(name, format)
    End Function

    Public Sub RRlog(ByVal text As String)
        SyncLock Variables
            Log.Add(text)
        End SyncLock
    End Sub
End Class
