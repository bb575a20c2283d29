Imports Microsoft.Win32
Imports SolidEdgeFramework_VALRETIA

''' <summary>
''' The add-in's jobs in the host stand-in, with the free fixture tool in bin/Tools, then the
''' rules ReadTools, the licences and the command routing rest on.
''' </summary>
<TestFixture, NonParallelizable>
Public Class AddinTests
    Private Const DRAFT As String = "{08244193-b78d-11d2-9216-00c04f79be98}"
    Private Const PART As String = "{26618396-09d6-11d1-ba07-080036230602}"
    ''' <summary>
    ''' The add-in's settings live under these keys. CleanRegistry deletes both before each test, so
    ''' enabled flags, language, global path and test mode never carry over from one test to the
    ''' next.
    ''' </summary>
    Private Const USER_KEY As String = "Software\VALRETIA\SE Tools"
    Private Const MACHINE_KEY As String = "Software\VALRETIA\SE Tools\Version 107"
    Private ReadOnly BinDir As String = My.Application.Info.DirectoryPath
    Private App As Application
    Private HostAddIn As AddIn
    Private Addin As VALRETIAAddin

    ''' <summary>
    ''' Runs before every test. The fixture is NonParallelizable because the registry and the
    ''' add-in's shared state (m_AddinTools, m_NLS, m_GlobalPath) are common to all tests.
    ''' </summary>
    <SetUp> Public Sub CleanRegistry()
        Registry.CurrentUser.DeleteSubKeyTree(USER_KEY, False)
        Registry.LocalMachine.DeleteSubKeyTree(MACHINE_KEY, False)
        ' With DefaultCulture present the language resolves to en-US directly.
        ' LanguageFallsBackToTheHostInstallLanguage deletes it again to reach the fallback.
        Registry.SetValue("HKEY_CURRENT_USER\" & USER_KEY, "DefaultCulture", "en-US")
    End Sub

    ''' <summary>
    ''' Each call builds a new host application, host AddIn object and add-in, then connects at
    ''' startup. It returns the texts of the message boxes closed during connection, so a test that
    ''' calls it twice gets two independent connections.
    ''' </summary>
    Private Function Connect() As List(Of String)
        App = New Application
        HostAddIn = New AddIn(App) With {.GUID = "{535F00BD-BC62-472E-9ED2-0F8D397947EF}"}
        Addin = New VALRETIAAddin
        ' The answerer lives only around OnConnection, so only boxes shown while connecting end up
        ' in the returned list.
        Using answer As New DialogAnswerer
            Addin.OnConnection(App, SeConnectMode.seConnectAtStartup, HostAddIn)
            Return answer.Texts
        End Using
    End Function

    ''' <summary>
    ''' The fixture tool sits at index 100, because index-0 tools are numbered from 100. It is
    ''' returned as Object so tests can read LastCommand, LastDocument and Terminated late-bound.
    ''' </summary>
    Private Function Fixture() As Object
        Return m_AddinTools.Item(100).Tool
    End Function

    ''' <summary>
    ''' Each entry gets its own folder, and a slash becomes an underscore. For example,
    ''' "FreeTool/copy" gives folder FreeTool_copy holding FreeTool.dll, copied from
    ''' bin/Fixtures/FreeTool. This lets one DLL be loaded twice from different folders.
    ''' </summary>
    Private Function TempTools(ParamArray Fixtures() As String) As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath, "addintools" & Guid.NewGuid.ToString("N"), "Tools")
        For Each f As String In Fixtures
            Dim target As String = IO.Path.Combine(dir, f.Replace("/", "_"))
            IO.Directory.CreateDirectory(target)
            Dim name As String = f.Split("/"c)(0)
            IO.File.Copy(IO.Path.Combine(BinDir, "Fixtures", name, name & ".dll"), IO.Path.Combine(target, name & ".dll"))
        Next
        Return dir
    End Function

    ''' <summary>
    ''' Reads a folder's tools without connecting the add-in, at host version 107. Initialize
    ''' decides whether the tools are also initialised after loading.
    ''' </summary>
    Private Function ReadToolsIn(ByVal Dir As String, ByVal Initialize As Boolean) As SEAddinTools
        Dim tools As New SEAddinTools With {.SEVersion = 107, .ToolPath = Dir}
        tools.GetPBUSETools(New Application, "en-US", Nothing, Initialize, False, "")
        Return tools
    End Function

#Region "Jobs"
    <Test> Public Sub ConnectReadsLanguageToolsAndSetsTheAddinObject()
        Assert.That(Connect(), [Is].Empty)
        Assert.That(m_NLS.Language, [Is].EqualTo("en-US"))
        Assert.That(m_AddinTools.Item(100).ToolShortName, [Is].EqualTo("Free"))
        Assert.That(m_AddinTools.Item(100).Initalised, [Is].True)
        Assert.That(HostAddIn.Description, [Is].EqualTo(vbLf & "VALRETIA Tools"))
        ' GuiVersion carries the tools' hash code.
        Assert.That(HostAddIn.GuiVersion, [Is].EqualTo(m_AddinTools.GetToolsHashCode()))
        Assert.That(HostAddIn.Visible, [Is].True)
    End Sub

    <Test> Public Sub EnvironmentGetsTheToolCommandsAndUpdateUIDressesThem()
        Connect()
        ' Draft receives two buttons and Part one. Button ids start at 10000, and names are the
        ' prefix plus the short name plus a two-digit command number, e.g. 10001 is
        ' VALRETIA_TOOLSFree01.
        Addin.OnConnectToEnvironment(DRAFT, Nothing, True)
        Addin.OnConnectToEnvironment(PART, Nothing, True)
        Dim draftButtons = App.Environments.Item("Draft").CommandBars.Buttons
        Assert.That(draftButtons.Select(Function(b) b.Id), [Is].EqualTo({10000, 10001}))
        Assert.That(draftButtons(1).Name, [Is].EqualTo("VALRETIA_TOOLSFree01"))
        Assert.That(draftButtons(1).Caption, [Is].EqualTo("Command 1"))
        ' An m_CommandText entry joins name, caption, status text and tooltip with line feeds.
        Assert.That(m_CommandText(0), [Is].EqualTo("VALRETIA_TOOLSFree00" & vbLf & "Command 0" & vbLf & "Status 0" & vbLf & "Tip 0"))
        Assert.That(App.Environments.Item("Part").CommandBars.Buttons.Count, [Is].EqualTo(1))

        ' The button that UpdateUI dresses is looked up in the active environment, so Draft must
        ' be made active first.
        App.ActiveEnvironment = "Draft"
        Dim flags As Integer
        ' A known command yields flags 1, and the same call sets the button's face, style and
        ' help.
        Addin.OnCommandUpdateUI(10001, flags, "", 0)
        Assert.That(flags, [Is].EqualTo(1))
        ' Missing icons fall back to the default one, an empty tool help file to the release notes.
        Assert.That(draftButtons(1).FacePath, Does.EndWith("Wolke.png"))
        Assert.That(draftButtons(1).Style, [Is].EqualTo(SeButtonStyle.seButtonIconAndCaption))
        Assert.That(draftButtons(1).HelpContextId, [Is].EqualTo(10000))
    End Sub

    ''' <summary>
    ''' Command 10001 reaches the fixture as command 1, together with the active document.
    ''' </summary>
    <Test> Public Sub CommandStartsToolCommandOnActiveDocument()
        Connect()
        Dim doc As Object = App.Documents.Add("SolidEdge.DraftDocument")
        Addin.OnCommand(10001)
        Assert.That(Fixture().LastCommand, [Is].EqualTo(1))
        Assert.That(Fixture().LastDocument, [Is].SameAs(doc))
    End Sub

    ''' <summary>
    ''' The tool object is taken before disconnecting, so its Terminated flag can still be read
    ''' afterwards.
    ''' </summary>
    <Test> Public Sub DisconnectTerminatesTheTools()
        Connect()
        Dim tool As Object = Fixture()
        Addin.OnDisconnection(SeDisconnectMode.seDisconnectAtShutdown)
        Assert.That(tool.Terminated, [Is].True)
        Assert.That(m_AddinTools.Item(100).Initalised, [Is].False)
    End Sub

    ''' <summary>
    ''' Two release-note files exist. The help entry takes 107.12 over 107.3, so the choice is by
    ''' number: as text, "12" sorts before "3".
    ''' </summary>
    <Test> Public Sub RegistrationWritesAndRemovesTheClassKey()
        Dim docs As String = IO.Path.Combine(BinDir, "Docs")
        IO.Directory.CreateDirectory(docs)
        IO.File.WriteAllText(IO.Path.Combine(docs, "ReleaseInfo107.3.chm"), "")
        IO.File.WriteAllText(IO.Path.Combine(docs, "ReleaseInfo107.12.chm"), "")
        Dim keyName As String = "CLSID\{" & GetType(VALRETIAAddin).GUID.ToString & "}"
        Try
            VALRETIAAddin.RegisterFunction(GetType(VALRETIAAddin))
            Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(keyName)
                Assert.That(key.GetValue("AutoConnect"), [Is].EqualTo(1))
                Assert.That(key.GetValue("409"), [Is].EqualTo("VALRETIA Tools Addin"))
                Assert.That(key.OpenSubKey("Summary").GetValue("407"), [Is].EqualTo("VALRETIA Tools for the CAD host"))
                ' The class key gets 12 environment categories and 1 implemented category.
                Assert.That(key.OpenSubKey("Environment Categories").GetSubKeyNames().Length, [Is].EqualTo(12))
                Assert.That(key.OpenSubKey("Implemented Categories").GetSubKeyNames(), Has.Length.EqualTo(1))
                Assert.That(key.OpenSubKey("Help").GetValue("409"), Does.EndWith("ReleaseInfo107.12.chm"))
            End Using
            VALRETIAAddin.UnregisterFunction(GetType(VALRETIAAddin))
            Assert.That(Registry.ClassesRoot.OpenSubKey(keyName), [Is].Null)

            ' A registry that refuses the key (a file where Mono keeps the key's folder) fails the registration.
            Dim blocker As String = IO.Path.Combine(If(System.Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "/etc/mono/registry"), "ClassesRoot", keyName.ToLower.Replace("\", "/"))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(blocker))
            IO.File.WriteAllText(blocker, "")
            Try
                Assert.That(Sub() VALRETIAAddin.RegisterFunction(GetType(VALRETIAAddin)), Throws.InstanceOf(Of IO.IOException))
            Finally
                ' Deleting the blocker in Finally keeps a failed assert from breaking every later
                ' registration.
                IO.File.Delete(blocker)
            End Try
        Finally
            IO.Directory.Delete(docs, True)
        End Try
    End Sub

    <Test> Public Sub CommandHelpShowsTheIds()
        Connect()
        Using answer As New DialogAnswerer
            ' The three arguments come back in the message as window, help id and command id.
            Addin.OnCommandHelp(5, 6, 7)
            Assert.That(answer.Texts.Single, Does.EndWith("Command Help: Window: 5, HelpID: 6, CommandID: 7"))
        End Using
    End Sub

    ''' <summary>
    ''' The add-in looks for its log4net file in bin. It must be deleted before the second Connect,
    ''' which then falls back to the embedded configuration.
    ''' </summary>
    <Test> Public Sub LoggingTakesTheConfigFileBesideTheAddin()
        Dim config As String = IO.Path.Combine(BinDir, "SEToolsAddinLogConfig.xml")
        IO.File.WriteAllText(config, "<log4net><appender name=""Mem"" type=""log4net.Appender.MemoryAppender"" />" &
                             "<root><level value=""INFO"" /><appender-ref ref=""Mem"" /></root></log4net>")
        Try
            Connect()
            Dim mem = log4net.LogManager.GetRepository().GetAppenders().OfType(Of log4net.Appender.MemoryAppender).Single
            Assert.That(mem.GetEvents().Select(Function(e) e.RenderedMessage), Has.Some.Contains("OnConnection"))
        Finally
            IO.File.Delete(config)
        End Try
        ' Without the file the embedded configuration is used.
        Connect()
        Assert.That(log4net.LogManager.GetRepository().GetAppenders().Select(Function(a) a.Name), Has.Member("ConsoleAppender"))
    End Sub

    <Test> Public Sub RegistryHelpersAndCrypt()
        ' A setting disabled through tool version 0 reads back as disabled for tool version 107,
        ' both with host version 107.
        Assert.That(SEAddinToolInfo.GetEnabled("Free", 0, 107), [Is].True)
        Assert.That(SEAddinToolInfo.SetEnabled(False, "Free", 0, 107), [Is].True)
        Assert.That(SEAddinToolInfo.GetEnabled("Free", 107, 107), [Is].False)
        ' A tool built for another host version counts as disabled.
        Assert.That(SEAddinToolInfo.GetEnabled("Other", 106, 107), [Is].False)

        SEAddinToolInfo.SetLanguage("de-DE")
        Dim found As String = ""
        Assert.That(SEAddinToolInfo.GetLanguage(found), [Is].EqualTo("de-DE"))

        Assert.That(SEAddinToolInfo.GetTestMode(), [Is].False)
        ' Test mode follows the AddinTest value under the user key, and "1" turns it on.
        Registry.SetValue("HKEY_CURRENT_USER\" & USER_KEY, "AddinTest", "1")
        Assert.That(SEAddinToolInfo.GetTestMode(), [Is].True)

        ' Text with umlauts survives a round trip. Input that is not base64 decrypts to "*****"
        ' instead of throwing.
        Assert.That(MOD_Crypt.DecryptText(MOD_Crypt.CryptText("Lizenz äöü")), [Is].EqualTo("Lizenz äöü"))
        Assert.That(MOD_Crypt.DecryptText("no base64!"), [Is].EqualTo("*****"))
    End Sub
#End Region

#Region "Rules"
    ''' <summary>
    ''' GetLanguage falls back to the host's install language. It reports the source in the found
    ''' text and writes the result back as DefaultCulture.
    ''' </summary>
    <Test> Public Sub LanguageFallsBackToTheHostInstallLanguage()
        Registry.CurrentUser.DeleteSubKeyTree(USER_KEY, False)
        Dim found As String = ""
        Assert.That(SEAddinToolInfo.GetLanguage(found), [Is].EqualTo("en-US"))
        Assert.That(found, Does.EndWith("SE: en-US"))
        Assert.That(Registry.GetValue("HKEY_CURRENT_USER\" & USER_KEY, "DefaultCulture", ""), [Is].EqualTo("en-US"))
    End Sub

    <Test> Public Sub GlobalPathFallsBackToTheDefault()
        Dim saved As String = ""
        Dim found As Boolean
        Dim defaultDir As String = IO.Path.Combine(BinDir, "Preferences")
        Dim emptyDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        ' With nothing saved, the default folder is returned and found is still True.
        Assert.That(SEAddinToolInfo.GetGlobalPath(107, defaultDir, saved, found), [Is].EqualTo(defaultDir))
        Assert.That(found, [Is].True)
        ' A saved folder without files gives the default, but counts as found.
        SEAddinToolInfo.SetGlobalPath(107, emptyDir)
        Assert.That(SEAddinToolInfo.GetGlobalPath(107, defaultDir, saved, found), [Is].EqualTo(defaultDir))
        Assert.That(saved, [Is].EqualTo(emptyDir))
        Assert.That(found, [Is].True)
        ' Once ClsTab.xml exists in the saved folder, that folder wins over the default.
        IO.File.WriteAllText(IO.Path.Combine(emptyDir, "ClsTab.xml"), "")
        Assert.That(SEAddinToolInfo.GetGlobalPath(107, defaultDir, saved, found), [Is].EqualTo(emptyDir))
    End Sub

    <Test> Public Sub MissingGlobalPreferencesPathIsReported()
        ' A saved path that does not exist gives exactly one message during connection; it does
        ' not stop the connection.
        SEAddinToolInfo.SetGlobalPath(107, "/no/such/prefs")
        Dim messages As List(Of String) = Connect()
        Assert.That(messages.Single, Does.Contain("The global preferences path was not found: ""/no/such/prefs"""))
        ' The start goes on with the default path.
        Assert.That(m_GlobalPath, Does.EndWith("Preferences"))
        Assert.That(m_AddinTools.Item(100).Initalised, [Is].True)
    End Sub

    <Test> Public Sub ReadToolsNumbersRefusesAndReplaces()
        ' Seven fixture folders leave three tools, keyed 50, 100 and 101 in ascending order. Two
        ' are refused as duplicates and one for a wrong index, and LicTool106 is replaced by
        ' LicTool107.
        Dim tools As SEAddinTools = ReadToolsIn(TempTools("FreeTool", "FreeTwin", "FreeDup", "FreeTool/copy", "LicTool106", "LicTool107", "BadIndexTool"), False)
        ' Index 0 tools are numbered from 100; a second tool with the same short name or file is refused.
        Assert.That(Enumerable.Range(0, tools.Count).Select(Function(i) tools.Keys(i)), [Is].EqualTo({50, 100, 101}))
        Assert.That({tools.Item(100).ToolShortName, tools.Item(101).ToolShortName}, [Is].EquivalentTo({"Free", "Twin"}))
        Assert.That(Text.RegularExpressions.Regex.Matches(tools.ToolErrors, "double tool name|already loaded").Count, [Is].EqualTo(2))
        Assert.That(tools.ToolErrors, Does.Contain("wrong tool index"))
        ' The same index and short name keeps the higher host version.
        Assert.That(tools.Item(50).ToolSEVersion, [Is].EqualTo(107))
        ' Under the refusing licence stub the licensed tool reports LicenseNotFound, while the
        ' free tool is LicenseOK.
        Assert.That(tools.Item(50).Licensed, [Is].EqualTo(SEAddinToolInfo.LicenseStatus.LicenseNotFound))
        Assert.That(tools.Item(100).Licensed, [Is].EqualTo(SEAddinToolInfo.LicenseStatus.LicenseOK))
    End Sub

    <Test> Public Sub OnlyFreeToolsAreInitialisedUnderTheRefusingLicence()
        ' With only LicTool106 present, index 50 is neither initialised nor given commands. Its
        ' version 106 against host 107 is reported as a wrong tool version.
        Dim tools As SEAddinTools = ReadToolsIn(TempTools("FreeTool", "LicTool106"), True)
        Assert.That(tools.Item(100).Initalised, [Is].True)
        Assert.That(tools.Item(100).Commands, [Is].EqualTo({"Command 0", "Command 1"}))
        Assert.That(tools.Item(50).Initalised, [Is].False)
        Assert.That(tools.Item(50).Commands, [Is].Empty)
        Assert.That(tools.ToolErrors, Does.Contain("wrong tool version"))
    End Sub

    <Test> Public Sub UnknownCommandsGiveNoFlagsAndStartNothing()
        Connect()
        ' Flags start at 7 to show that an unknown id clears them to 0. LastCommand staying -1
        ' shows that no command ran.
        Dim flags As Integer = 7
        Addin.OnCommandUpdateUI(4200, flags, "", 0)
        Assert.That(flags, [Is].EqualTo(0))
        Addin.OnCommand(4200)
        Assert.That(Fixture().LastCommand, [Is].EqualTo(-1))
        ' An environment the add-in does not know leaves the host without commands.
        Assert.That(GenerateEnvironmentCommands("{unknown}"), [Is].False)
    End Sub

    <Test> Public Sub DisabledToolIsNeitherInitialisedNorOffered()
        ' Disabled in the registry before connecting, the free tool is skipped at initialisation
        ' and adds no buttons.
        SEAddinToolInfo.SetEnabled(False, "Free", 0, 107)
        Connect()
        Addin.OnConnectToEnvironment(DRAFT, Nothing, True)
        Assert.That(m_AddinTools.Item(100).Initalised, [Is].False)
        Assert.That(App.Environments.Item("Draft").CommandBars.Buttons, [Is].Empty)
    End Sub
#End Region

End Class
