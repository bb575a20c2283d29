''' <summary>
''' Starts Licensing.exe as the program starts (its own Main, in an application domain of its own
''' whose entry it is). When the window is up, the free test tool's row is listed, unchecked after
''' a Reread and Exit is clicked; message boxes get the answer named as argument (Yes or No) and
''' their texts are written to the console. Exit ends the process.
''' </summary>
Module LicExit

    Private Dialogs As DialogAnswerer

    Function Main(ByVal Args As String()) As Integer
        Dim Setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory}
        Dim Domain As AppDomain = AppDomain.CreateDomain("Licensing", Nothing, Setup)
        Domain.SetData("Reply", Args(0))
        Domain.DoCallBack(AddressOf Hook)
        Return Domain.ExecuteAssembly(IO.Path.Combine(Setup.ApplicationBase, "Licensing.exe"))
    End Function

    Private Sub Hook()
        Dim Reply As DialogResult = [Enum].Parse(GetType(DialogResult), AppDomain.CurrentDomain.GetData("Reply"))
        Dialogs = New DialogAnswerer With {.Reply = Reply, .Echo = True}
        AddHandler Application.Idle, AddressOf Drive
    End Sub

    Private Function FreeRow() As ListViewItem
        Return New ListViewItem("LicFree") With {.Tag = 100}
    End Function

    Private Sub Drive(ByVal sender As Object, ByVal e As EventArgs)
        Dim Main As Licensing.frmMain = Application.OpenForms.OfType(Of Licensing.frmMain).FirstOrDefault
        If Main Is Nothing OrElse Not Main.Visible Then Exit Sub
        RemoveHandler Application.Idle, AddressOf Drive
        Main.lvwProducts.Items.Add(FreeRow).Checked = True
        Main.btnReread.PerformClick()
        Dim Row As ListViewItem = Main.lvwProducts.Items.Add(FreeRow)
        Row.Checked = True
        Row.Checked = False
        Console.WriteLine("Save enabled: " & Main.btnSave.Enabled)
        Main.btnAbbrechen.PerformClick()
    End Sub

End Module
