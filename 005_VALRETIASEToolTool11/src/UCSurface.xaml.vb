' Code-behind for the WPF surface control; its constructor only builds the XAML layout.
Option Strict On
Public Class UCSurface

    Public Sub New()
        Me.InitializeComponent()
    End Sub
End Class
