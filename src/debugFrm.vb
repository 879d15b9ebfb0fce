''' <summary>
''' The debug window; the plug-in uses its default instance.
''' </summary>
Public Class debugFrm
    Inherits Form
End Class
