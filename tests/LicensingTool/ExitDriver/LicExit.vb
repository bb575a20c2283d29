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
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf FlushFlag
    End Sub

    ''' <summary>
    ''' Mono writes the registry changes of a second application domain to disk only when asked: the
    ''' free test tool's enabled flag is written at exit.
    ''' </summary>
    Private Sub FlushFlag(ByVal sender As Object, ByVal e As EventArgs)
        Dim Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
            "Software\VALRETIA\SE Tools\Version " & Environment.GetEnvironmentVariable("CADHOST_VERSION") & "\Tools\LicFree")
        If Key IsNot Nothing Then Key.Flush()
    End Sub

    Private Function FreeRow() As ListViewItem
        Return New ListViewItem("LicFree") With {.Tag = 100}
    End Function

    Private Sub Drive(ByVal sender As Object, ByVal e As EventArgs)
        Dim Main As Licensing.frmMain = Application.OpenForms.OfType(Of Licensing.frmMain).FirstOrDefault
        ' Loaded: the window waits for user changes and no message box is open.
        If Main Is Nothing OrElse Application.OpenForms.Count > 1 OrElse
            Not GetType(Licensing.frmMain).GetField("m_WaitForUserChanges", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Main) Then Exit Sub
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
