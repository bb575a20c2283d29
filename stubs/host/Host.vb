' Stand-in for the CAD host program: it does only the host's part of running the add-in. It loads
' ToolsAddin.dll from its own folder, creates VALRETIAAddin, connects it with the host stand-in's
' application, connects every environment, lists what the add-in registered, opens the document
' files named on the command line, runs the actions named there, disconnects and saves.
' Usage: HostExample [document files] [actions]; actions: cmd:<id> (OnCommand), update:<id>
' (OnCommandUpdateUI), help:<id> (OnCommandHelp), env:<name> (active environment), host:<id>
' (a host command), save, print. Message boxes are answered as a user clicking OK would, and
' their texts printed.
Imports SolidEdgeFramework_VALRETIA

Module Host

    Private WithEvents Answerer As New System.Windows.Forms.Timer With {.Interval = 200, .Enabled = True}

    Private Sub Answer(sender As Object, e As EventArgs) Handles Answerer.Tick
        For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
            Dim fi As Reflection.FieldInfo = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If fi IsNot Nothing Then
                Console.WriteLine("Message """ & f.Text & """: " & CStr(fi.GetValue(f)))
                f.Close()
            End If
        Next
    End Sub

    Function Main(ByVal args() As String) As Integer
        Dim dir As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location)
        Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(dir, "ToolsAddin.dll"))
        Dim addinType As Type = asm.GetType("ToolsAddin.VALRETIAAddin")
        Dim addin As Object = Activator.CreateInstance(addinType)
        Dim app As New Application
        Dim addinObj As New AddIn(app) With {.GUID = "{" & addinType.GUID.ToString.ToUpper & "}"}

        CType(addin, ISolidEdgeAddIn).OnConnection(app, SeConnectMode.seConnectAtStartup, addinObj)
        Console.WriteLine("Connected: GUID " & addinObj.GUID & ", GuiVersion " & addinObj.GuiVersion & ", Visible " & addinObj.Visible)
        Console.WriteLine("Ribbon tab: " & addinObj.Description.Trim)
        For Each env As Environment In app.Environments
            addin.OnConnectToEnvironment(env.CATID, env, True)
            Console.WriteLine("Environment " & env.Name & " (" & env.CATID & "): " & env.CommandBars.Buttons.Count & " commands")
            For Each b As CommandBarButton In env.CommandBars.Buttons
                Console.WriteLine("  " & b.Id & " " & b.Name & " """ & b.Caption & """")
            Next
        Next

        For Each arg As String In args
            Dim parts() As String = arg.Split(":"c)
            Dim id As Integer = If(parts.Length > 1 AndAlso IsNumeric(parts(1)), CInt(parts(1)), 0)
            Select Case parts(0).ToLower
                Case "cmd"
                    Console.WriteLine("OnCommand " & id)
                    addin.OnCommand(id)
                Case "update"
                    Dim flags As Integer, text As String = "", bitmap As Integer
                    CType(addin, ISolidEdgeAddIn).OnCommandUpdateUI(id, flags, text, bitmap)
                    Console.WriteLine("OnCommandUpdateUI " & id & ": flags " & flags)
                    Dim env As Environment = app.Environments.Item(app.ActiveEnvironment)
                    Dim b As CommandBarButton = If(env Is Nothing, Nothing, CType(env.CommandBars.FindControl(SeControlType.seControlTypeButton, id, Nothing, Nothing), CommandBarButton))
                    If b IsNot Nothing Then Console.WriteLine("  button face """ & b.FacePath & """, style " & b.Style & ", help """ & b.HelpFile & """ " & b.HelpContextId)
                Case "help"
                    Console.WriteLine("OnCommandHelp " & id)
                    CType(addin, ISolidEdgeAddIn).OnCommandHelp(0, 0, id)
                Case "env"
                    app.ActiveEnvironment = parts(1)
                Case "host"
                    Console.WriteLine("Host command " & id)
                    app.StartCommand(id)
                Case "save"
                    Console.WriteLine("Save " & CType(app.ActiveDocument, SolidEdgeDocument).FullName)
                    CType(app.ActiveDocument, SolidEdgeDocument).Save()
                Case "print"
                    Console.WriteLine("Print " & CType(app.ActiveDocument, SolidEdgeDocument).Name)
                    CType(app.ActiveDocument, SolidEdgeDocument).PrintOut()
                Case Else
                    Console.WriteLine("Open " & arg)
                    app.Documents.Open(arg)
            End Select
        Next

        CType(addin, ISolidEdgeAddIn).OnDisconnection(SeDisconnectMode.seDisconnectAtShutdown)
        Console.WriteLine("Disconnected")
        For Each doc As SolidEdgeDocument In app.Documents
            doc.Save()
            Console.WriteLine("Saved " & doc.FullName)
        Next
        Return 0
    End Function

End Module
