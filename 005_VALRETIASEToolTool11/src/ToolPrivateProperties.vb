''' <summary>
''' The user's own settings of this tool, kept in the per-user options file: the dialog position
''' that SetFormMode reads and GetCurrentLocation writes back.
''' </summary>
Public Class ToolPrivateProperties

    Public Property Form1Left As Integer = 0

    Public Property Form1Top As Integer = 0

End Class
