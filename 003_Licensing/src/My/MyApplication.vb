Namespace My

    ''' <summary>
    ''' The program's start: frmMain is the main window, and the program ends when it closes.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Licensing.frmMain
        End Sub

    End Class

End Namespace
