Option Explicit On

''' <summary>
''' Per-user settings of the licence manager: the bounds of the main and the preferences window and
''' the folder a licence file was last opened from. The initializers are the first-start values.
''' </summary>
Public Class ToolPrivateProperties

    Public Property MainFormTop As Integer = 100
    Public Property MainFormLeft As Integer = 100
    Public Property MainFormWidth As Integer = 550
    Public Property MainFormHeight As Integer = 500

    Public Property PrefsFormTop As Integer = 150
    Public Property PrefsFormLeft As Integer = 150
    Public Property PrefsFormWidth As Integer = 550
    Public Property PrefsFormHeight As Integer = 350

    Public Property LastUsedLicPath As String = ""

End Class
