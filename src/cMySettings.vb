Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The plug-in's settings, kept in the file path & ".xml".
''' </summary>
Public Class cMySettings
    ''' <summary>
    ''' Base path of the settings file, without its extension; ".xml" is added on every load and
    ''' save. It is a private field, so Copy and the XML serializer never carry it, and an instance
    ''' made by the parameterless constructor has it as Nothing.
    ''' </summary>
    Private ReadOnly path As String

    Public Property Language As String
    ''' <summary>International prefix, country calling code, national prefix.</summary>
    Public Property PhoneCountryCodes As New List(Of String)
    Public Property AutoSwapPhone As Boolean
    ''' <summary>"NONAME" when no phone is set.</summary>
    Public Property PhoneDeviceName As String
    Public Property PhoneDeviceName2 As String
    Public Property RunOnStart As Boolean
    Public Property LockInMotion As Boolean
    Public Property LockInMotionForCMD As Boolean
    Public Property EmergencyNumber As String
    Public Property VocalMessageryNumber As String
    Public Property PhoneSpeechRecognition As Boolean
    Public Property PhoneSpeechNumbers As Boolean
    Public Property PhoneBookAutoUpdate As Boolean
    Public Property PhoneBookUseVcardSupplement As Boolean
    Public Property PhoneDebugLog As Boolean
    Public Property PhoneExecATCmd As Boolean
    Public Property AutoNotAnswerCallIn As Boolean
    Public Property PhonePANAutoRun As Boolean
    Public Property PhoneNoAddContact As Boolean
    Public Property PhoneNoSMSPopupInfo As Boolean

    ''' <summary>Only for the XML serializer.</summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal path As String)
        Me.path = path
    End Sub

    ''' <summary>
    ''' Copy only transfers public properties, so the path has to come in through
    ''' Me.New(other.path). The copy then gets its own country-code list, and editing one instance's
    ''' list does not change the other's.
    ''' </summary>
    Public Sub New(ByVal other As cMySettings)
        Me.New(other.path)
        Copy(other, Me)
    End Sub

    ''' <summary>Loads the XML file into the settings; without the file they stay as they are.</summary>
    Public Shared Sub DeseralizeFromXML(ByVal settings As cMySettings)
        If Not File.Exists(settings.path & ".xml") Then Exit Sub
        Using reader = File.OpenRead(settings.path & ".xml")
            ' The deserialized instance has no path, but Copy writes only public properties, so
            ' settings keeps its own path while taking every loaded value.
            Copy(CType(New XmlSerializer(GetType(cMySettings)).Deserialize(reader), cMySettings), settings)
        End Using
    End Sub

    Public Shared Sub SerializeToXML(ByVal settings As cMySettings)
        ' File.Create replaces an existing file. Only public properties are written, so the
        ' private path is not stored in the XML.
        Using writer = File.Create(settings.path & ".xml")
            Dim serializer As New XmlSerializer(GetType(cMySettings))
            serializer.Serialize(writer, settings)
        End Using
    End Sub

    ''' <summary>Language and country codes to their defaults; with all, every other setting too.</summary>
    Public Shared Sub SetToDefault(ByVal settings As cMySettings, ByVal all As Boolean)
        ' A fresh instance carries the defaults: every Boolean False, both device names "NONAME",
        ' emergency number "112" and an empty voice-mail number. Its Nothing Language and empty
        ' code list are copied too, but the next two lines overwrite both in either case.
        If all Then Copy(New cMySettings(settings.path) With {.PhoneDeviceName = "NONAME", .PhoneDeviceName2 = "NONAME", .EmergencyNumber = "112", .VocalMessageryNumber = ""}, settings)
        settings.Language = "English"
        ' The order gives index 0 = "00", index 1 = "44" and index 2 = "0", so code that reads
        ' index 1 gets the country calling code.
        settings.PhoneCountryCodes = New List(Of String) From {"00", "44", "0"}
    End Sub

    Public Shared Sub Copy(ByVal source As cMySettings, ByVal target As cMySettings)
        For Each setting In GetType(cMySettings).GetProperties()
            ' The country-code list is rebuilt so that source and target never share one list.
            ' Every other property value is assigned as it is.
            setting.SetValue(target, If(setting.Name = "PhoneCountryCodes", New List(Of String)(source.PhoneCountryCodes), setting.GetValue(source)))
        Next
    End Sub

    ''' <summary>True when every setting of a equals that of b.</summary>
    Public Shared Function Compare(ByVal a As cMySettings, ByVal b As cMySettings) As Boolean
        For Each setting In GetType(cMySettings).GetProperties()
            If setting.Name = "PhoneCountryCodes" Then
                ' Two lists are compared element by element and in order. For example,
                ' {"00","44","0"} equals a copied {"00","44","0"}, but {"44","00","0"} does not.
                If Not a.PhoneCountryCodes.SequenceEqual(b.PhoneCountryCodes) Then Return False
            ElseIf Not Equals(setting.GetValue(a), setting.GetValue(b)) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
