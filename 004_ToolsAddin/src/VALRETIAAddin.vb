' Connects a COM-visible add-in class to the Solid Edge host. OnConnection sets up logging and the
' shared command tables in mod_Commands. OnConnectToEnvironment publishes one environment's
' commands, OnCommandUpdateUI dresses their buttons after each such connect, and OnCommand routes
' clicks to the tools. OnDisconnection terminates the tools and releases the host COM references.
' State passes between these calls through module fields filled by GenerateEnvironmentCommands,
' while the shared Register and Unregister functions write and remove the class's CLSID registry
' keys.
Imports log4net

<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("535F00BD-BC62-472e-9ED2-0F8D397947EF")> _
<System.Runtime.InteropServices.ProgId("VALRETIATools.Addin")> _
    Public Class VALRETIAAddin
    Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn


#Region "Members"
    Private Const LOG_FILE_NAME As String = "VALRETIA_SE_TOOLS"
    Private ResourceHandle As Integer
    ''' <summary>
    ''' Set by OnConnectToEnvironment and cleared in OnCommandUpdateUI once a button of the active
    ''' environment is found, so icons and help are applied only after an environment connect.
    ''' </summary>
    Private _DoInitButtons As Boolean
    Private m_addin As SolidEdgeFramework_VALRETIA.AddIn
    Private m_application As SolidEdgeFramework_VALRETIA.Application
    ''' <summary>
    ''' Assigned in OnConnection from the add-in's event source; WithEvents hooks the
    ''' CommandTerminate handler below to it.
    ''' </summary>
    Private WithEvents m_AddinEvents As SolidEdgeFramework_VALRETIA.ISEAddInEvents_Event
    ''' <summary>
    ''' Stays Nothing until InitLogging runs in OnConnection; every interface method below logs
    ''' through it.
    ''' </summary>
    Private logger As ILog = Nothing
#End Region

    Private Sub m_AddinEvents_CommandTerminate() Handles m_AddinEvents.CommandTerminate

    End Sub
#Region "Implementation of ISolidEdgeAddIn"

    Public Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As SolidEdgeFramework_VALRETIA.SeConnectMode, ByVal AddInInstance As SolidEdgeFramework_VALRETIA.AddIn) Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnConnection
        Dim VersionSplitted() As String
        Dim ActiveSeVersion As Integer
        m_addin = AddInInstance
        m_application = CType(Application, SolidEdgeFramework_VALRETIA.Application)
        ' A version such as "110.00" splits to "110" and gives 110. If the first part is not a
        ' number, the error is swallowed and ActiveSeVersion stays 0, which is what InitCommands
        ' then receives.
        VersionSplitted = m_application.Version.Split("."c)
        Try
            ActiveSeVersion = CInt(VersionSplitted(0))
        Catch ex As Exception

        End Try
        VersionSplitted = Nothing
        ' Logging must be configured before the first logger call below. The namespace selects the
        ' embedded fallback config resource.
        InitLogging(Me.GetType().Namespace)
        logger.Info("-------------------------------------------------------")
        logger.Info("--- OnConnection: VALRETIA SE TOOLS Addin for Solid Edge")
        logger.Info("-------------------------------------------------------")
        ' InitCommands fills m_AddinTools, so the GuiVersion and Description assignments below can
        ' read it only after this call.
        Call InitCommands(ActiveSeVersion, m_application)
        m_AddinEvents = CType(m_addin.AddInEvents, SolidEdgeFramework_VALRETIA.ISEAddInEvents_Event)
        AddInInstance.GuiVersion = m_AddinTools.GetToolsHashCode()
        logger.Debug("The addin GUI Version is " & AddInInstance.GuiVersion)
        ' The description is a line feed followed by the ribbon tab name.
        AddInInstance.Description = vbLf & m_AddinTools.RibbonTabName
        logger.Debug("The addin assigned GUID is " & AddInInstance.GUID)
        AddInInstance.Visible = True

    End Sub 'OnConnection

    Public Sub OnDisconnection(ByVal DisconnectMode As SolidEdgeFramework_VALRETIA.SeDisconnectMode) Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnDisconnection

        logger.Info("-------------------------------------------------------")
        logger.Info("--- OnDisconnection")
        logger.Info("-------------------------------------------------------")
        logger.Info("terminate command")
        ' Tools are terminated first. Then the two host references are released and set to
        ' Nothing, so a second disconnect skips them.
        Call TerminateCommands()
        If Not m_addin Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(m_addin) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_addin)
            m_addin = Nothing
        End If
        If Not m_application Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(m_application) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_application)
            m_application = Nothing
        End If
        logger.Info("After terminate")
    End Sub 'OnDisconnection

    Public Sub OnCommand(ByVal CommandID As Integer) Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnCommand
        logger.Debug("OnCommand:  " & CommandID)
        ' CommandByKey splits the host's ID into tool number (ID \ 100) and command number (ID Mod
        ' 100), so 1203 reaches tool 12, command 3. The active document is passed on as it is.
        Call CallToolCommand(CommandID, m_application.ActiveDocument)
    End Sub 'OnCommand

    Public Sub OnCommandUpdateUI(ByVal CommandID As Integer, ByRef nCmdFlags As Integer, ByRef MenuItemText As String, ByRef nIDBitmap As Integer) Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnCommandUpdateUI
        Dim Env As SolidEdgeFramework_VALRETIA.Environment
        ' Buttons are dressed only while the flag is set; otherwise the call just returns the
        ' tool's UI flags.
        If _DoInitButtons Then
            Dim cmd As SolidEdgeFramework_VALRETIA.CommandBarButton = Nothing
            Dim cbars As SolidEdgeFramework_VALRETIA.CommandBars = Nothing
            Dim I As Integer
            Env = m_application.Environments.Item(m_application.ActiveEnvironment)
            cbars = Env.CommandBars
            ' The help arrays are shared by all environments; fill them for the active one.
            GenerateEnvironmentCommands(Env.CATID)
            With m_Environments.Item(Env.CATID)
                For I = 0 To .CommandIds.Count - 1
                    ' The button from the previous pass is released before the variable is reused,
                    ' and once more after the loop.
                    ReleaseCOM(cmd)
                    cmd = CType(cbars.FindControl(SolidEdgeFramework_VALRETIA.SeControlType.seControlTypeButton, .SECommandIds(I), Nothing, Nothing), SolidEdgeFramework_VALRETIA.CommandBarButton)
                    If cmd IsNot Nothing Then
                        ' Finding any button clears the flag, so later calls skip this block. If
                        ' no button exists yet, the next call tries again.
                        _DoInitButtons = False
                        cmd.LoadFace(.CommandIcons(I))
                        cmd.Style = CType(.CommandStyles(I), SolidEdgeFramework_VALRETIA.SeButtonStyle)
                        ' Without a tool help file, the release-notes file is used with the
                        ' context rounded down to the tool's hundred: ID 1203 gives 1200.
                        If m_CommandHelpFile(I) = "" Then
                            cmd.HelpFile = m_ReleasenotesHelpFile
                            cmd.HelpContextId = (.CommandIds(I) \ 100) * 100
                        Else
                            cmd.HelpFile = m_CommandHelpFile(I)
                            cmd.HelpContextId = m_CommandHelpIndex(I)
                        End If
                    End If
                Next
            End With
            ReleaseCOM(cbars)
            ReleaseCOM(cmd)
            ReleaseCOM(Env)
        End If
        ' The flags come from the owning tool. For an ID whose tool is not loaded,
        ' UpdateToolCommand returns 0.
        nCmdFlags = UpdateToolCommand(CommandID)
    End Sub 'OnCommandUpdateUI

    ''' <summary>
    ''' Releases one wrapper reference and skips Nothing and plain .NET objects. The caller's
    ''' variable still points at the released wrapper, so it must not be used again.
    ''' </summary>
    Private Sub ReleaseCOM(ByVal ThisObject As Object)
        If ThisObject IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(ThisObject) Then
            Runtime.InteropServices.Marshal.ReleaseComObject(ThisObject)
        End If
    End Sub
    ''' <summary>
    ''' Called by the host when an environment starts: hands that environment's commands to the host
    ''' and lets the next OnCommandUpdateUI dress the buttons.
    ''' </summary>
    Public Sub OnConnectToEnvironment(ByVal EnvCatID As String, ByVal pEnvironmentDispatch As Object, ByVal bFirstTime As Boolean)
        ' The CATID is lowered because GetMyEnvironments stores lower-case keys; unknown
        ' environments are ignored. SetAddInInfo receives the m_CommandText just rebuilt for this
        ' environment, its length and the matching command IDs.
        If GenerateEnvironmentCommands(EnvCatID.ToLower) Then
            m_addin.SetAddInInfo(ResourceHandle, EnvCatID, m_AddinTools.RibbonTabName, m_CommandText.Length, m_CommandText, m_Environments.Item(EnvCatID.ToLower).CommandIds)
            _DoInitButtons = True
        End If
    End Sub

    Public Sub OnCommandHelp(ByVal hFrameWindow As Integer, ByVal nHelpCmdID As Integer, ByVal nCmdID As Integer) Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnCommandHelp
        MsgBox("Command Help: Window: " & hFrameWindow & ", HelpID: " & nHelpCmdID & ", CommandID: " & nCmdID)
    End Sub 'OnCommandHelp
#End Region
#Region "Private Subs"

    Private Sub InitLogging(ByVal configEmbeddedNamespace As String)
        ' get configuration folder
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim dir As String = System.IO.Path.GetDirectoryName(asm.Location)
        Dim sFileName As String = System.IO.Path.Combine(dir, "SEToolsAddinLogConfig.xml")
        ' An SEToolsAddinLogConfig.xml next to the assembly wins. If that file is missing or
        ' leaves the repository unconfigured, the embedded log4netConfig.xml resource is loaded
        ' instead.
        If System.IO.File.Exists(sFileName) Then
            Dim fInfo As System.IO.FileInfo = New System.IO.FileInfo(sFileName)
            log4net.Config.XmlConfigurator.Configure(fInfo)
            If Not log4net.LogManager.GetRepository().Configured Then
                LoadEmbeddedConfig(configEmbeddedNamespace, "log4netConfig.xml", asm)
            End If
        Else
            LoadEmbeddedConfig(configEmbeddedNamespace, "log4netConfig.xml", asm)
        End If
        logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    End Sub

    Private Sub LoadEmbeddedConfig(ByVal assemblyNamespace As String, ByVal configFileName As String, ByVal asm As System.Reflection.Assembly)
        ' The resource name is the namespace, a dot, then the file name.
        Dim configStream As System.IO.Stream = asm.GetManifestResourceStream(assemblyNamespace & "." & configFileName)
        log4net.Config.XmlConfigurator.Configure(configStream)
        configStream.Close()
    End Sub
#End Region
#Region "Register and Unregister"

    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Dim regSummary As Microsoft.Win32.RegistryKey = Nothing
        Dim attr As System.Reflection.AssemblyTitleAttribute
        Dim attrDesc As System.Reflection.AssemblyDescriptionAttribute
        Dim MyEnvironments As ToolsAddin.cEnvironmentInfos = Nothing
        ' The environment list is built here because this shared method runs at registration time,
        ' before OnConnection has filled m_Environments.
        Call GetMyEnvironments(MyEnvironments)
        Try
            Dim helpFilePath As String
            Dim i As Integer
            Dim regHelp As Microsoft.Win32.RegistryKey = Nothing
            ' Creates or opens HKCR\CLSID\{guid} for this class; every value below is written
            ' under it.
            regKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("CLSID\{" & t.GUID.ToString() & "}")
            regKey.SetValue("AutoConnect", 1)
            If t.Assembly.IsDefined(GetType(System.Reflection.AssemblyTitleAttribute), True) Then
                attr = Attribute.GetCustomAttribute(t.Assembly, GetType(System.Reflection.AssemblyTitleAttribute))
                ' The same title is stored under both locale IDs 409 (English, US) and 407
                ' (German).
                regKey.SetValue("409", attr.Title)
                regKey.SetValue("407", attr.Title)
            End If
            If t.Assembly.IsDefined(GetType(System.Reflection.AssemblyDescriptionAttribute), True) Then
                attrDesc = Attribute.GetCustomAttribute(t.Assembly, GetType(System.Reflection.AssemblyDescriptionAttribute))
                regSummary = regKey.CreateSubKey("Summary")
                regSummary.SetValue("", "description of this Solid Edge AddIn")
                regSummary.SetValue("409", attrDesc.Description)
                regSummary.SetValue("407", attrDesc.Description)
                regSummary.Close()
            End If
            ' Category register
            regKey.CreateSubKey("Implemented Categories\{26B1D2D1-2B03-11d2-B589-080036E8B802}").Close()
            ' Each environment CATID becomes an empty subkey under Environment Categories.
            For i = 0 To MyEnvironments.Count - 1
                Console.WriteLine("Register for environment " & MyEnvironments.Values(i).ID & "(" & MyEnvironments.Values(i).Name & ")")
                regKey.CreateSubKey("Environment Categories\" & MyEnvironments.Values(i).ID).Close()
            Next

            ' get help file
            Console.WriteLine("Assembly location " & IO.Path.GetDirectoryName(t.Assembly.Location))
            helpFilePath = ""
            ' The Help key is written only when a ReleaseInfo107.<n>.chm exists in the Docs folder
            ' beside the assembly.
            helpFilePath = GetReleaseNotesHelp(IO.Path.Combine(IO.Path.GetDirectoryName(t.Assembly.Location), "Docs"))
            Console.WriteLine(helpFilePath)
            If helpFilePath <> "" Then
                regHelp = Nothing
                regHelp = regKey.CreateSubKey("Help")
                regHelp.SetValue("409", helpFilePath)
                regHelp.SetValue("407", helpFilePath)
                regHelp.Close()
            End If

        Catch ex As Exception
            ' A failed registry call fails the registration.
            Throw
        Finally
            ' The keys are closed even when an exception is rethrown. regSummary may already have
            ' been closed inside the Try.
            If Not regSummary Is Nothing Then
                regSummary.Close()
            End If

            If Not regKey Is Nothing Then
                regKey.Close()
            End If
        End Try
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Try
            ' Removes the key with all its subkeys. Any error, such as a missing key, is
            ' swallowed, so unregistration does not fail.
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree("CLSID\{" & t.GUID.ToString() & "}")
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
