' Acts as the host's entry object for the tool. InitializeToolEx takes the host application,
' checks its major version, picks the language, loads the options from a global path and fills one
' slot per command in the text, tooltip, status, group, icon and style arrays, which the host then
' reads through the Get methods by 0-based index. The application, language texts, options and
' command list are Shared, so other code reaches them without an instance. StartCommand creates
' the command list on first use and hands it these shared objects before every start.
' TerminateTool saves the per-user options and releases the arrays and references, after which
' GetCommandCount returns 0.
Imports SolidEdgeFramework_VALRETIA
Imports VALRETIATool

Imports VALRETIA.Framework.Text

''' <summary>
''' Host entry point. Sets up language texts, the version check and the options; the command list
''' (which builds the dialog) is made on the first StartCommand.
''' </summary>
Public Class VALRETIATool : Implements VALRETIAToolInterfaces1.IPBUTool
#Region " Properties and Declarations "

#Region " Structure"
    ''' <summary>
    ''' Pairs a lower-cased environment id with the indices of the commands offered there;
    ''' GetEnvironmentCommands lower-cases its argument to match.
    ''' </summary>
    Private Structure strucEnvCommands
        Friend EnvCatid As String
        Friend CommandIdxs As Collections.ObjectModel.Collection(Of Integer)
    End Structure
#End Region

#Region "Property and Function Declarations"

    Private _IsInitialized As Boolean = False                           'True, wenn Tool initialisiert ist
    ''' <summary>
    ''' Gates the whole tool: while False, StartCommand does nothing and GetUpdatedUICommand returns
    ''' 0. It is set by the version check or the no-host case, and forced False when the global
    ''' preferences are missing.
    ''' </summary>
    Private _CommandsUnlocked As Boolean = False
    Private _HelpFile As String = ""

    ''' <summary>
    ''' One slot per host command (MY_TOOL_COMMAND_COUNT); the model fallback command has no button.
    ''' </summary>
    Private _CommandTexts(MY_TOOL_COMMAND_COUNT - 1) As String
    Private _CommandToolTips(MY_TOOL_COMMAND_COUNT - 1) As String
    Private _CommandStatusTexts(MY_TOOL_COMMAND_COUNT - 1) As String
    Private _CommandGroups(MY_TOOL_COMMAND_COUNT - 1) As String
    Private _CommandIcons(MY_TOOL_COMMAND_COUNT - 1) As String
    Private _CommandStyles(MY_TOOL_COMMAND_COUNT - 1) As Integer
    ''' <summary>
    ''' Upper bound 0, so exactly one environment entry exists and is filled in InitializeToolEx.
    ''' </summary>
    Private _Environments(0) As strucEnvCommands

    Private Shared _SEApplication As SolidEdgeFramework_VALRETIA.Application
    Friend Shared ReadOnly Property SEApplication As SolidEdgeFramework_VALRETIA.Application
        Get
            Return VALRETIATool._SEApplication
        End Get
    End Property

    Private Shared _MyCommands As ClsToolCommands

    Private Shared _Nls As NLS
    Friend Shared ReadOnly Property ToolNls As NLS
        Get
            Return VALRETIATool._Nls
        End Get
    End Property

    ''' <summary>
    ''' Shared so the modules, the dialog and the command list reach the options without an
    ''' instance.
    ''' </summary>
    Private Shared _ToolOptions As MyProgramOptions
    Friend Shared ReadOnly Property ToolOptions As MyProgramOptions
        Get
            Return VALRETIATool._ToolOptions
        End Get
    End Property

    Friend Shared ReadOnly Property MyCommands As ClsToolCommands
        Get
            Return _MyCommands
        End Get
    End Property

#End Region

#End Region

#Region " Public Functions"

    Public Function InitializeTool(ByVal Language As String, ByRef SEApplication As Object) As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.InitializeTool
        Return InitializeToolEx(Language, SEApplication, "")
    End Function

    Public Function InitializeToolEx(ByVal Language As String, ByRef SEAppl As Object, ByVal GlobalPath As String) As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.InitializeToolEx

        Dim LocalError As Boolean = False
        Dim WarningRC As Integer

        ' An argument that cannot be cast to the host Application type is swallowed here and
        ' leaves _SEApplication Nothing, which the next step treats as running without a host.
        Try
            _SEApplication = CType(SEAppl, SolidEdgeFramework_VALRETIA.Application)
        Catch ex As Exception
        End Try

        ' With no host there is no version to compare, so the commands are unlocked.
        If _SEApplication Is Nothing Then
            _CommandsUnlocked = True
        Else
            _CommandsUnlocked = CheckSEVersion(_SEApplication, MY_SE_VERSION)
        End If

        If _Nls Is Nothing Then _Nls = New NLS

        Dim culture As String = If(Language = "", MY_TOOL_DEFAULT_LANGUAGE, Language)
        ' SetMyLanguage returns the culture actually set; an empty result marks a language error,
        ' yet the command texts below are still loaded.
        If SetMyLanguage(culture) = "" Then
            LocalError = True
        End If

        ' A global path requires SymCol.xml there; otherwise commands are locked and the error is
        ' shown.
        If GlobalPath <> "" Then
            ' Replaces any options from an earlier initialisation; the command list gets the new
            ' object on its next StartCommand.
            _ToolOptions = New MyProgramOptions(GlobalPath)
            If Not _ToolOptions.HasGlobalPrefs Then
                _CommandsUnlocked = False
                MsgBox(_Nls.GetNLString("MessageText.ErrorPreferenceFile", WarningRC, {GlobalPath & "\" & MyProgramOptions.GLOBAL_CONFIG_FILE_Name}), MsgBoxStyle.Exclamation, MY_NAME)
            End If
        ElseIf Not SEApplication Is Nothing Then
            ' With a host but no global path, initialisation fails before any command text is
            ' loaded.
            Return False
        End If

        ' Key prefix Cmd1 is command index 0.
        _CommandTexts(0) = _Nls.GetNLString("Cmd1.CmdText", WarningRC)
        ' Any nonzero code from the lookup just before shows a message and sets LocalError, so one
        ' missing key keeps the tool uninitialised while the remaining keys are still read.
        ShowLangFileError(WarningRC, "Cmd1.CmdText", LocalError)
        _CommandToolTips(0) = _Nls.GetNLString("Cmd1.CmdToolTip", WarningRC)
        ShowLangFileError(WarningRC, "Cmd1.CmdToolTip", LocalError)
        _CommandStatusTexts(0) = _Nls.GetNLString("Cmd1.CmdStatusText", WarningRC)
        ShowLangFileError(WarningRC, "Cmd1.CmdStatusText", LocalError)
        _CommandGroups(0) = _Nls.GetNLString("Cmd1.CmdGroup", WarningRC)
        ShowLangFileError(WarningRC, "Cmd1.CmdGroup", LocalError)
        _CommandIcons(0) = _Nls.GetNLString("Cmd1.CmdIcon", WarningRC)
        ShowLangFileError(WarningRC, "Cmd1.CmdIcon", LocalError)
        _CommandStyles(0) = _Nls.GetNLInt("Cmd1.CmdStyle", WarningRC)
        ShowLangFileError(WarningRC, "Cmd1.CmdStyle", LocalError)

        ' The command is offered in the Draft environment only.
        _Environments(0).EnvCatid = "{08244193-B78D-11d2-9216-00C04F79BE98}".ToLower
        _Environments(0).CommandIdxs = New Collections.ObjectModel.Collection(Of Integer)
        _Environments(0).CommandIdxs.Add(0)

        ' The tool counts as initialised only when no language error occurred and the commands are
        ' unlocked; on False the arrays stay filled.
        _IsInitialized = (Not LocalError) And _CommandsUnlocked

        Return _IsInitialized

    End Function

    Public Function TerminateTool() As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.TerminateTool
        ' User settings are saved before the shared references are cleared; _ToolOptions itself is
        ' not released.
        If Not _ToolOptions Is Nothing Then _ToolOptions.SaveMyUserChanges()

        _CommandTexts = Nothing
        _CommandToolTips = Nothing
        _CommandStatusTexts = Nothing
        _CommandGroups = Nothing
        _CommandIcons = Nothing
        _CommandStyles = Nothing
        _Environments = Nothing
        _Nls = Nothing
        _SEApplication = Nothing
        _MyCommands = Nothing
        _IsInitialized = False

        Return True
    End Function

    Public Function GetCommandCount() As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandCount
        ' The arrays are Nothing after TerminateTool; otherwise the count is the fixed
        ' MY_TOOL_COMMAND_COUNT, button or not.
        If _CommandTexts Is Nothing Then
            Return 0
        Else
            Return _CommandTexts.Length
        End If
    End Function

    Public Function GetCommandText(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandText
        Return _CommandTexts(i)
    End Function

    Public Function GetCommandDescription(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandDescription
        Return _CommandToolTips(i)
    End Function

    Public Function GetCommandStatusBar(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandStatusBar
        Return _CommandStatusTexts(i)
    End Function

    Public Function GetCommandGroup(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandGroup
        Return _CommandGroups(i)
    End Function

    Public Function GetCommandIconFile(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandIconFile
        Return _CommandIcons(i)
    End Function

    Public Function GetCommandStyle(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandStyle
        Return _CommandStyles(i)
    End Function

    Public Function GetHelpContext(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpContext
        ' Help contexts are 1-based: command index 0 gives context 1.
        Return i + 1
    End Function

    Public Function GetHelpFile(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpFile
        Return _HelpFile
    End Function

    Public Sub SetHelpFile(ByVal HelpFile As String) Implements VALRETIAToolInterfaces1.IPBUTool.SetHelpFile
        _HelpFile = HelpFile
        ' Keeps an existing command list in step; if none exists yet, StartCommand passes the help
        ' file when it creates one.
        If Not _MyCommands Is Nothing Then _MyCommands.HelpFile = _HelpFile
    End Sub

    Public Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object) Implements VALRETIAToolInterfaces1.IPBUTool.StartCommand
        ' 0-basierter Index des Kommandos
        If Not _CommandsUnlocked Then Exit Sub
        ' Indices at or above the command count are ignored without a message.
        If CmdIndex >= MY_TOOL_COMMAND_COUNT Then Exit Sub

        If SEDocument Is Nothing Then
            MsgBox("Keine Referenz auf SE Dokument")
        Else
            ' Made on the first start: the command list builds the dialog.
            If _MyCommands Is Nothing Then _MyCommands = New ClsToolCommands
            ' These are assigned on every start, not just on creation, so a new options object or
            ' help file reaches an existing command list.
            _MyCommands.SEApplication = _SEApplication
            _MyCommands.NLS = _Nls
            _MyCommands.Options = _ToolOptions
            _MyCommands.HelpFile = _HelpFile
            _MyCommands.StartCommand(CmdIndex)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when locked, 1 when activation tests are off or no command ran yet, and otherwise
    ''' what the command list reports.
    ''' </summary>
    Public Function GetUpdatedUICommand(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetUpdatedUICommand
        If _CommandsUnlocked = False Then
            Return 0
        ElseIf Not _MyCommands Is Nothing AndAlso _MyCommands.TestActivation Then
            Return _MyCommands.GetActivation(i, _SEApplication)
        Else
            Return 1
        End If
    End Function

    Public Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collections.ObjectModel.Collection(Of Integer) _
        Implements VALRETIAToolInterfaces1.IPBUTool.GetEnvironmentCommands
        For i As Integer = 0 To _Environments.Length - 1
            ' An unknown environment id falls through to Nothing rather than an empty collection.
            If EnvCatid.ToLower = _Environments(i).EnvCatid Then Return _Environments(i).CommandIdxs
        Next
        Return Nothing
    End Function

#End Region

#Region " Private Functions"

    ''' <summary>
    ''' Compares only the major part of the host version; a TestVersion of 0 accepts any version.
    ''' </summary>
    Private Function CheckSEVersion(ByVal Application As SolidEdgeFramework_VALRETIA.Application, ByVal TestVersion As Integer) As Boolean
        If TestVersion = 0 Then Return True
        If Application Is Nothing Then Return False
        ' Only the text before the first dot is converted and compared, so minor and build parts
        ' never matter; a non-numeric major part makes CInt throw.
        Return CInt(Application.Version.Split("."c)(0)) = TestVersion
    End Function

    ''' <summary>
    ''' Falls back to the default language without a message and returns the culture read back.
    ''' </summary>
    Private Function SetMyLanguage(ByVal Culture As String) As String
        _Nls.AppName = MY_SHORT_NAME
        _Nls.LangFilePath = GetLanguageSource(My.Application.Info.DirectoryPath)

        _Nls.Language = Culture
        ' A failed culture is replaced by the default without a message; a failure of the default
        ' itself is not checked, and the read-back value is returned.
        If _Nls.LastError <> "" Then
            _Nls.Language = MY_TOOL_DEFAULT_LANGUAGE
        End If

        Return _Nls.Language
    End Function

    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Key As String, ByRef FoundError As Boolean)
        Dim Message As String = ""
        ' Codes 1 to 3 name the failure; any other nonzero code shows an empty message box but
        ' still sets FoundError.
        If RC <> 0 Then
            Select Case RC
                Case 1
                    Message = "Key: " & Key & " not found"
                Case 2
                    Message = "Substitute error: " & Key
                Case 3
                    Message = "Value error: " & Key
            End Select
            MsgBox(Message, MsgBoxStyle.Exclamation, MY_SHORT_NAME)
            FoundError = True
        End If
    End Sub

#End Region
End Class
