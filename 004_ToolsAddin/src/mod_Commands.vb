' Holds the add-in's shared command state and maps between host command IDs and tool commands.
' InitCommands loads the language, the global preferences and the tools into m_AddinTools, and the
' known environments into m_Environments. GenerateEnvironmentCommands then rebuilds that
' environment's arrays and the module-wide text and help arrays. CommandByKey reads an ID as tool
' number times 100 plus command number, for CallToolCommand and UpdateToolCommand.
' TerminateCommands shuts down the initialised tools.
Imports VALRETIA.Framework
Module mod_Commands
#Region "Members"
    Private Const ADDIN_CMD_NAME As String = "VALRETIA_TOOLS"
    Private Const HELP_FILE_NAME As String = "ReleaseInfo107."
    Private Const DEFAULT_ICON = "\Images\Wolke.png"
    Private Const LOG_FILE_NAME As String = "VALRETIA_SE_TOOLS_"
    Private m_Culture As String = ""
    Friend m_AddinTools As SEAddinTools
    Friend m_NLS As VALRETIA.Framework.Text.NLS
    Friend m_GlobalPath As String
    Friend AddinName As String
    Friend m_ReleasenotesHelpFile As String
    Private logger As log4net.ILog
    Friend m_Environments As cEnvironmentInfos
    ''' <summary>
    ''' These three arrays are indexed by command position and hold whichever environment
    ''' GenerateEnvironmentCommands ran for last, not one set per environment.
    ''' </summary>
    Friend m_CommandText() As String
    Friend m_CommandHelpFile() As String
    Friend m_CommandHelpIndex() As Integer
    ''' <summary>
    ''' The CATIDs are lowered with ToLower so that OnConnectToEnvironment, which lowers the host's
    ''' CATID, finds them regardless of case.
    ''' </summary>
    Friend Sub GetMyEnvironments(ByRef myEnvironments As cEnvironmentInfos)
        myEnvironments = New cEnvironmentInfos
        With myEnvironments
            .AddEnvironment("Part", "{26618396-09D6-11d1-BA07-080036230602}".ToLower)
            .AddEnvironment("Sync Part", "{D9B0BB85-3A6C-4086-A0BB-88A1AAD57A58}".ToLower)
            .AddEnvironment("Assembly", "{26618395-09D6-11d1-BA07-080036230602}".ToLower)
            .AddEnvironment("Sync Assembly", "{2C3C2A72-3A4A-471d-98B5-E3A8CFA4A2BF}".ToLower)
            .AddEnvironment("SheetMetal", "{26618398-09D6-11D1-BA07-080036230602}".ToLower)
            .AddEnvironment("Sync SheetMetal", "{9CBF2809-FF80-4dbc-98F2-B82DABF3530F}".ToLower)
            .AddEnvironment("Sketch", "{0DDABC90-125E-4cfe-9CB7-DC97FB74CCF4}".ToLower)
            .AddEnvironment("3DSketch", "{07F05BA4-18CD-4B87-8E2F-49864E71B41F}".ToLower)
            .AddEnvironment("Draft", "{08244193-B78D-11D2-9216-00C04F79BE98}".ToLower)
            .AddEnvironment("Drawing View Edit", "{8DBC3B5F-02D6-4241-BE96-B12EAF83FAE6}".ToLower)
            .AddEnvironment("2D Model", "{F6031120-7D99-48a7-95FC-EEE8038D7996}".ToLower)
            .AddEnvironment("Edit Block View", "{892A1CDA-12AE-4619-BB69-C5156C929832}".ToLower)
        End With
    End Sub
#End Region
#Region "SEAPI functions"
    Public Sub InitCommands(ByVal CurrentSeVersion As Integer, ByVal SEAppl As SolidEdgeFramework_VALRETIA.Application)
        Dim LanguageFound As String = String.Empty
        Dim SavedGlobalPath As String = String.Empty
        Dim HasGlobalPrefrencesPath As Boolean
        Dim ErrorCode As Integer
        '-----------------------
        'check test mode
        '-----------------------
        m_Culture = SEAddinToolInfo.GetLanguage(LanguageFound)
        Dim inTestMode As Boolean = SEAddinToolInfo.GetTestMode()
        '----------------------------------------------------------
        'Find Tools for the current Solid Edge Version and language
        ' and put resource in m_AddinTools
        '----------------------------------------------------------
        m_AddinTools = New SEAddinTools
        m_AddinTools.SEVersion = CurrentSeVersion
        m_AddinTools.ToolPath = My.Application.Info.DirectoryPath
        m_NLS = New VALRETIA.Framework.Text.NLS("VALRETIAToolsAddin", m_Culture, My.Application.Info.DirectoryPath & "\Languages")
        AddinName = My.Application.Info.Title
        m_GlobalPath = SEAddinToolInfo.GetGlobalPath(CurrentSeVersion, My.Application.Info.DirectoryPath & "\Preferences", SavedGlobalPath, HasGlobalPrefrencesPath)
        ' The logger is assigned only here, so TerminateCommands, CallToolCommand and
        ' GenerateEnvironmentCommands' callers need InitCommands to have run first.
        logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        If inTestMode Then
            ' Test mode lowers this logger to Debug, so LanguageFound and the tool Debug lines get
            ' written.
            CType(logger.Logger, log4net.Repository.Hierarchy.Logger).Level = log4net.Core.Level.Debug
        End If
        logger.Info("Addin for Solid Edge V" & m_AddinTools.SEVersion & " (" & My.Application.Info.Version.ToString & " )")
        logger.Debug(LanguageFound)
        logger.Info("Using language: " & m_Culture)
        logger.Info("Use global Preferences from " & m_GlobalPath)
        ' When no global preferences path was found, the user sees a localized message built with
        ' SavedGlobalPath, and loading continues with m_GlobalPath as returned.
        If Not HasGlobalPrefrencesPath Then
            MsgBox(m_NLS.GetNLString("VALRETIAToolsAddin.GlobalPrefencesPathNotFound", ErrorCode, SavedGlobalPath), MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
        End If
        ' Environments are created, tools loaded and the release-notes help found before
        ' SetupEnvironments runs.
        GetMyEnvironments(m_Environments)
        Call m_AddinTools.GetPBUSETools(SEAppl, m_Culture, m_NLS, inTestMode, m_GlobalPath)
        logger.Info("Help files: " & m_AddinTools.HelpPath)
        ' OnCommandUpdateUI falls back to this file for commands without a help file of their own.
        m_ReleasenotesHelpFile = GetReleaseNotesHelp(m_AddinTools.HelpPath)
        m_Environments.SetupEnvironments()
    End Sub
    Public Function GenerateEnvironmentCommands(ByVal CurrentEnvironment As String) As Boolean
        Dim CmdPos As Integer
        Dim StatusBarText As String
        Dim result As Boolean
        ' For a CATID not in m_Environments the result is False and every array is left untouched.
        ' Keys are lower case.
        result = m_Environments.ContainsKey(CurrentEnvironment)
        CmdPos = 0
        If result Then
            With m_Environments.Item(CurrentEnvironment)
                Dim GroupPos, GroupCmdPos As Integer
                Dim ToolID As Integer
                ' count number of commands

                CmdPos = .CommandCount - 1
                ReDim m_CommandText(CmdPos)
                ReDim m_CommandHelpFile(CmdPos)
                ReDim m_CommandHelpIndex(CmdPos)
                ReDim .CommandIcons(CmdPos)
                ReDim .CommandStyles(CmdPos)
                ReDim .CommandIds(CmdPos)
                ReDim .SECommandIds(CmdPos)
                ReDim .Buttons(CmdPos)
                ReDim .GroupNames(CmdPos)
                ' CmdPos restarts at 0 and counts across all groups, so commands are laid out
                ' group by group in list order. The groups' lists must add up to CommandCount, or
                ' the indexing runs past the arrays.
                CmdPos = 0
                For GroupPos = 0 To .Groups.Count - 1
                    For GroupCmdPos = 0 To .Groups.Values(GroupPos).CmdList.Count - 1
                        .GroupNames(CmdPos) = .Groups.Values(GroupPos).GroupName
                        .CommandIds(CmdPos) = .Groups.Values(GroupPos).CmdList.Values(GroupCmdPos).CombinedID
                        ' The ID the host uses for the button is the same combined ID that
                        ' CommandByKey later splits.
                        .SECommandIds(CmdPos) = .CommandIds(CmdPos)
                        ToolID = .Groups.Values(GroupPos).CmdList.Item(GroupCmdPos).ToolID
                        Dim CommandID As Short = .Groups.Values(GroupPos).CmdList.Item(GroupCmdPos).CommandID
                        ' Builds the command name plus lines separated by vbLf. For example, short
                        ' name "AB" and command 7 give "VALRETIA_TOOLSAB07", then a line feed and
                        ' the command text.
                        m_CommandText(CmdPos) = ADDIN_CMD_NAME & m_AddinTools.Item(ToolID).ToolShortName & Format(CommandID, "00") & vbLf & m_AddinTools.Item(ToolID).Commands.Item(CommandID)
                        StatusBarText = m_AddinTools.Item(ToolID).StatusBarTexts.Item(CommandID)
                        ' A status text that already contains a line feed supplies its own extra
                        ' line. Only a single-line status text gets the tooltip appended as a
                        ' further line.
                        If StatusBarText.Contains(vbLf) Then
                            m_CommandText(CmdPos) += vbLf + StatusBarText
                        Else
                            m_CommandText(CmdPos) += vbLf + StatusBarText
                            m_CommandText(CmdPos) += vbLf + m_AddinTools.Item(ToolID).ToolTipTexts.Item(CommandID)
                        End If
                        ' The icon name becomes a full path, with the default image when the file
                        ' is missing.
                        .CommandIcons(CmdPos) = GetIconPath(m_AddinTools.Item(ToolID).Icons.Item(CommandID))
                        .CommandStyles(CmdPos) = m_AddinTools.Item(ToolID).CommandStyles.Item(CommandID)
                        m_CommandHelpFile(CmdPos) = m_AddinTools.Item(ToolID).ToolHelpFile
                        m_CommandHelpIndex(CmdPos) = m_AddinTools.Item(ToolID).HelpContexts.Item(CommandID)

                        CmdPos = CmdPos + 1
                    Next
                Next
            End With
        End If
        Return result
    End Function
    Public Sub TerminateCommands()
        Dim isTerminated As Boolean
        Dim I As Integer
        For I = 0 To m_AddinTools.Count - 1
            ' Only initialised tools are terminated. A tool that reports success is marked
            ' uninitialised; one that returns False or throws stays marked and would be tried
            ' again if this ran again.
            If m_AddinTools.Values(I).Initalised Then
                Try
                    logger.Debug("Terminate Tool: " & m_AddinTools.Values(I).ToolName)
                    ' ignore error, if tool could not be terminated
                    isTerminated = m_AddinTools.Values(I).Tool.TerminateTool
                    If isTerminated Then
                        m_AddinTools.Values(I).Initalised = False
                    End If
                    logger.Debug("Terminated tool finished: " & m_AddinTools.Values(I).ToolName)
                Catch ex As Exception

                End Try
            End If
        Next
    End Sub
    Public Sub CallToolCommand(ByRef ToolCommandID As Integer, ByRef ActiveDoc As Object)
        Dim ToolID As Integer
        Dim nCommand As Short
        ' Key 1203 yields tool 12 and command 3; IDs whose tool number is not in m_AddinTools are
        ' ignored.
        CommandByKey(ToolCommandID, ToolID, nCommand)
        If m_AddinTools.ContainsKey(ToolID) Then
            Try
                ' The cast is only for the log line. A Nothing or non-document ActiveDoc loses
                ' that line, but the tool is still called.
                logger.Debug("Start Tool " & ToolID.ToString & " command " & nCommand.ToString & " for " & CType(ActiveDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument).Name)
            Catch ex As Exception

            End Try
            m_AddinTools.Item(ToolID).Tool.StartCommand(nCommand, ActiveDoc)
        End If
    End Sub
    Public Function UpdateToolCommand(ByRef ToolCommandID As Integer) As Integer
        Dim ToolID As Integer
        Dim nCommand As Short
        CommandByKey(ToolCommandID, ToolID, nCommand)
        ' When the tool is unknown, control falls through and the function returns 0.
        If m_AddinTools.ContainsKey(ToolID) Then
            Return m_AddinTools.Item(ToolID).Tool.GetUpdatedUICommand(nCommand)
        End If
    End Function

    Friend Function GetReleaseNotesHelp(ByVal HelpPath As String) As String
        Dim i As Integer
        Dim HelpFile As String
        Dim CandidateFile As String
        HelpFile = ""
        CandidateFile = ""
        If System.IO.Directory.Exists(HelpPath) Then
            ' Checks ReleaseInfo107.0.chm through ReleaseInfo107.20.chm and keeps the last one
            ' that exists. With .3 and .5 present it returns the .5 path; with none present, or a
            ' missing folder, it returns an empty string.
            For i = 0 To 20
                CandidateFile = HELP_FILE_NAME & i.ToString & ".chm"
                If System.IO.File.Exists(IO.Path.Combine(HelpPath, CandidateFile)) Then
                    HelpFile = CandidateFile
                End If
            Next
            If HelpFile <> "" Then
                Return IO.Path.Combine(HelpPath, HelpFile)
            Else
                Return ""
            End If
        End If
        Return ""
    End Function
#End Region
#Region "private functions"
    Private Sub CommandByKey(ByVal Key As Integer, ByRef ToolIndex As Integer, ByRef ToolCommandIndex As Short)
        ' Integer division and Mod split 1203 into tool 12 and command 3; only the last two
        ' decimal digits form the command.
        ToolIndex = Key \ 100
        ToolCommandIndex = Key Mod 100
    End Sub

    Private Function GetIconPath(ByVal IconName As String) As String
        Dim IconFile As String
        Dim sPath As String
        sPath = My.Application.Info.DirectoryPath
        IconFile = sPath & "\Images\" & IconName
        ' A missing icon file falls back to the default image in the add-in's Images folder; the
        ' fallback file itself is not checked.
        If Not My.Computer.FileSystem.FileExists(IconFile) Then IconFile = sPath & DEFAULT_ICON
        Return IconFile
    End Function

#End Region
End Module
