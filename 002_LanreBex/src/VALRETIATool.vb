' Implements the host's tool interface. InitializeToolEx binds the host application, checks its
' major version, loads the language file and options, reads each command's text, tooltip, status
' text, group, icon and style into index-based arrays, and records which commands each environment
' offers. The host then reads those arrays by command index, asks for enablement through
' GetUpdatedUICommand and runs commands through StartCommand, which hands off to the shared
' ClsToolCommands. Shared members expose the application, language object, options and commands to
' the command step classes. TerminateTool saves user option changes and drops most of this state,
' so InitializeToolEx has to run again before the getters are used.
Imports SolidEdgeFramework_VALRETIA
Imports VALRETIATool

Imports VALRETIA.Framework.Text

Public Class VALRETIATool : Implements VALRETIAToolInterfaces1.IPBUTool
#Region " Properties and Declarations "

#Region " Structure"
    ''' <summary>
    ''' Pairs an environment category ID with the command indexes offered there;
    ''' GetEnvironmentCommands looks entries up by that ID.
    ''' </summary>
    Private Structure strucEnvCommands
        Friend EnvCatid As String
        Friend CommandIdxs As Collections.ObjectModel.Collection(Of Integer)
    End Structure
#End Region

#Region "Property and Function Declarations"


    Private _IsInitialized As Boolean = False                           'True, wenn Tool initialisiert ist
    Private _CommandsUnlocked As Boolean = False                        'True, macht ein rufendes Programm sichtbar, dass das Tool nicht Starten kann  (falsche SE Version) 
    Private _HelpFile As String = ""                                    'Name der Tool-spezifischen Helpfile mit Pfad, erwartet als Übergabeparameter aus Client

    ''' <summary>
    ''' Per-command slots with upper bound 1, so indexes 0 and 1 match MY_TOOL_COMMAND_COUNT of 2;
    ''' GetCommandCount reports their length.
    ''' </summary>
    Private _CommandTexts(1) As String
    Private _CommandToolTips(1) As String
    Private _CommandStatusTexts(1) As String
    Private _CommandGroups(1) As String
    Private _CommandIcons(1) As String
    Private _CommandStyles(1) As Integer
    Private _Environments(1) As strucEnvCommands

    Private _culture As String
    Private SE_Teamcenter As Object

    ''' <summary>
    ''' Shared so the command step classes reach the host through VALRETIATool.SEApplication without
    ''' an instance.
    ''' </summary>
    Private Shared _SEApplication As SolidEdgeFramework_VALRETIA.Application
    Friend Shared ReadOnly Property SEApplication As SolidEdgeFramework_VALRETIA.Application
        Get
            Return VALRETIATool._SEApplication
        End Get
    End Property

    Private Shared _MyCommands As ClsToolCommands
    Private Shared _SolidEdgeMPack As Integer
    Friend Shared ReadOnly Property SolidEdgeMPack As Integer
        Get
            Return _SolidEdgeMPack
        End Get
    End Property

    ''' <summary>
    ''' Created once in InitializeToolEx and reused on later calls until TerminateTool drops it.
    ''' </summary>
    Private Shared _Nls As NLS

    Friend Shared ReadOnly Property ToolNls As NLS

        Get
            Return VALRETIATool._Nls
        End Get
    End Property


    ''' <summary>
    ''' Only created when InitializeToolEx gets a global path; otherwise it stays Nothing or keeps
    ''' the object from an earlier initialization, since TerminateTool does not clear it.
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
        ' This is the same as InitializeToolEx without a global path, so when an application is
        ' present it returns False before the command texts are read.
        Return InitializeToolEx(Language, SEApplication, "")
    End Function

    Public Function InitializeToolEx(ByVal Language As String, ByRef SEAppl As Object, ByVal GlobalPath As String) As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.InitializeToolEx

        Dim LocalError As Boolean = False
        Dim WarningRC As Integer

        ' A failed cast is ignored and leaves the previous application, or Nothing.
        Try
            _SEApplication = CType(SEAppl, SolidEdgeFramework_VALRETIA.Application)
        Catch ex As Exception
        End Try

        ' Without an application the version check is skipped and the commands stay unlocked;
        ' otherwise only a matching major version unlocks them.
        If _SEApplication Is Nothing Then
            _CommandsUnlocked = True
        Else
            _CommandsUnlocked = CheckSEVersion(_SEApplication, MY_SE_VERSION)
        End If

        If _Nls Is Nothing Then _Nls = New NLS

        Dim culture As String

        If Language = "" Then
            culture = MY_TOOL_DEFAULT_LANGUAGE
        Else
            culture = Language
        End If

        ' SetMyLanguage already falls back to the default culture; only an empty result counts as
        ' an error here.
        If SetMyLanguage(culture) = "" Then
            LocalError = True
        End If

        If GlobalPath <> "" Then
            _ToolOptions = New MyProgramOptions(GlobalPath)
            ' Missing global preferences lock the commands, so initialization returns False and
            ' StartCommand does nothing afterwards.
            If Not _ToolOptions.HasGlobalPrefs Then
                _CommandsUnlocked = False
                MsgBox(_Nls.GetNLString("MessageText.ErrorPreferenceFile", WarningRC, {_ToolOptions.GlobalPrefsError}), MsgBoxStyle.Exclamation, MY_NAME)
            End If
        Else
            'In einigen Clients ist keine Verwendung der Preferences vorgesehen. Tool sollte mit Standardeinstellungen funktionieren
            'In diesem Fall entfällt as Preference Directory
            'andere Client-spezifische Aufrufe fallen bisher hier durch ...
            If Not Me.SEApplication Is Nothing Then
                ' Returns before texts, environments and commands are set up, leaving
                ' _IsInitialized as it was.
                Return False
            End If

        End If

        ' Key prefix Cmd1 is command index 0 and Cmd2 is index 1. Each failed lookup shows its own
        ' message and marks LocalError, but the remaining keys are still read. The slots are made
        ' again here, since TerminateTool drops them.
        ReDim _CommandTexts(1), _CommandToolTips(1), _CommandStatusTexts(1), _CommandGroups(1), _CommandIcons(1), _CommandStyles(1)
        _CommandTexts(0) = _Nls.GetNLString("Cmd1.CmdText", WarningRC)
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

        _CommandTexts(1) = _Nls.GetNLString("Cmd2.CmdText", WarningRC)
        ShowLangFileError(WarningRC, "Cmd2.CmdText", LocalError)
        _CommandToolTips(1) = _Nls.GetNLString("Cmd2.CmdToolTip", WarningRC)
        ShowLangFileError(WarningRC, "Cmd2.CmdToolTip", LocalError)
        _CommandStatusTexts(1) = _Nls.GetNLString("Cmd2.CmdStatusText", WarningRC)
        ShowLangFileError(WarningRC, "Cmd2.CmdStatusText", LocalError)
        _CommandGroups(1) = _Nls.GetNLString("Cmd2.CmdGroup", WarningRC)
        ShowLangFileError(WarningRC, "Cmd2.CmdGroup", LocalError)
        _CommandIcons(1) = _Nls.GetNLString("Cmd2.CmdIcon", WarningRC)
        ShowLangFileError(WarningRC, "Cmd2.CmdIcon", LocalError)
        _CommandStyles(1) = _Nls.GetNLInt("Cmd2.CmdStyle", WarningRC)
        ShowLangFileError(WarningRC, "Cmd2.CmdStyle", LocalError)

        'Definition of all available Environments and command indexes
        ReDim _Environments(0)
        ' Stored in lower case because GetEnvironmentCommands lowers the requested ID before it
        ' compares.
        _Environments(0).EnvCatid = "{08244193-B78D-11d2-9216-00C04F79BE98}".ToLower
        _Environments(0).CommandIdxs = New Collections.ObjectModel.Collection(Of Integer)
        ' Both commands are offered in this single environment.
        _Environments(0).CommandIdxs.Add(0)
        _Environments(0).CommandIdxs.Add(1)

        ' Commands are only created when unlocked; StartCommand exits early while locked, so it
        ' never creates them in that state.
        If _CommandsUnlocked Then
            _MyCommands = New ClsToolCommands
            _MyCommands.HelpFile = _HelpFile
        End If

        ' A language or key error, or a locked state, makes initialization fail, though the texts
        ' already read stay in the arrays.
        _IsInitialized = (Not LocalError) And _CommandsUnlocked

        Return _IsInitialized

    End Function

    ''' <summary>
    ''' Leaves _CommandsUnlocked and _ToolOptions as they are; the per-command getters need a new
    ''' InitializeToolEx afterwards, because their arrays become Nothing.
    ''' </summary>
    Public Function TerminateTool() As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.TerminateTool
        'System entladen / zu reinitialisieren

        ' Options are made only with a global path, so there may be none to save.
        If Not _ToolOptions Is Nothing Then _ToolOptions.SaveMyUserChanges()

        _CommandTexts = Nothing
        _CommandToolTips = Nothing
        _CommandStatusTexts = Nothing
        _CommandGroups = Nothing
        _CommandIcons = Nothing
        _CommandStyles = Nothing
        Dim i As Integer
        For i = 0 To _Environments.Length - 1
            _Environments(i).CommandIdxs = Nothing

        Next
        _Environments = Nothing
        _Nls = Nothing
        _SEApplication = Nothing
        _MyCommands = Nothing
        _IsInitialized = False

        Return True

    End Function

    ''' <summary>
    ''' Returns 2 after initialization and 0 after TerminateTool.
    ''' </summary>
    Public Function GetCommandCount() As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandCount
        'Anzahl der Tool-Kommandos zurückgeben

        If _CommandTexts Is Nothing Then
            Return 0
        Else
            Return _CommandTexts.Length
        End If

    End Function

    ''' <summary>
    ''' i is the same 0-based command index used by StartCommand, so the valid values are 0 and 1;
    ''' the getters below follow the same rule.
    ''' </summary>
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

    ''' <summary>
    ''' Help contexts are 1-based: command index 0 maps to context 1, and index 1 to context 2.
    ''' </summary>
    Public Function GetHelpContext(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpContext
        Return i + 1
    End Function

    ''' <summary>
    ''' Every command shares the single help file, so i is not used.
    ''' </summary>
    Public Function GetHelpFile(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpFile
        Return _HelpFile
    End Function

    ''' <summary>
    ''' Before initialization the file is only stored; InitializeToolEx or StartCommand passes it to
    ''' the commands later.
    ''' </summary>
    Public Sub SetHelpFile(ByVal HelpFile As String) Implements VALRETIAToolInterfaces1.IPBUTool.SetHelpFile
        _HelpFile = HelpFile
        If _IsInitialized Then
            _MyCommands.HelpFile = _HelpFile
        End If
    End Sub

    Public Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object) Implements VALRETIAToolInterfaces1.IPBUTool.StartCommand
        ' 0-basierter Index des Kommando 

        If Not _CommandsUnlocked Then Exit Sub
        ' With a count of 2, index 2 and above are ignored without a message.
        If CmdIndex >= MY_TOOL_COMMAND_COUNT Then Exit Sub

        ' The document is not passed on; it only has to be present for the command to start.
        If SEDocument Is Nothing Then
            MsgBox("Keine Referenz auf SE Dokument")
        Else
            ' Recreated if TerminateTool dropped it; the help file is reapplied on every start.
            If _MyCommands Is Nothing Then _MyCommands = New ClsToolCommands
            _MyCommands.HelpFile = _HelpFile
            _MyCommands.StartCommand(CmdIndex)
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 while locked and 1 when activation testing is off; when TestActivation is set,
    ''' ClsToolCommands decides from the application state.
    ''' </summary>
    Public Function GetUpdatedUICommand(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetUpdatedUICommand
        If _CommandsUnlocked = False Then
            GetUpdatedUICommand = 0
        ElseIf MyCommands.TestActivation Then
            GetUpdatedUICommand = MyCommands.GetActivation(i, _SEApplication)
        Else
            GetUpdatedUICommand = 1
        End If


    End Function

    ''' <summary>
    ''' Matches the category ID without regard to case and returns the stored collection itself, or
    ''' Nothing for an unknown ID.
    ''' </summary>
    Public Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collections.ObjectModel.Collection(Of Integer) _
        Implements VALRETIAToolInterfaces1.IPBUTool.GetEnvironmentCommands
        Dim EnvCommands As Collections.ObjectModel.Collection(Of Integer)
        EnvCommands = Nothing
        For i As Integer = 0 To _Environments.Length - 1
            If EnvCatid.ToLower = _Environments(i).EnvCatid Then
                EnvCommands = _Environments(i).CommandIdxs
                Exit For
            End If

        Next
        Return EnvCommands
    End Function

#End Region

#Region " Private Functions"

    ''' <summary>
    ''' Compares only the part before the first dot: for "107.00.01" that is 107, which matches a
    ''' TestVersion of 107. A TestVersion of 0 accepts any version, and a missing application always
    ''' fails.
    ''' </summary>
    Private Function CheckSEVersion(ByVal Application As SolidEdgeFramework_VALRETIA.Application, ByVal TestVersion As Integer) As Boolean
        'testet ob die aktuell geladene SE-Version = SE Testversion ist
        Dim VersionArr() As String
        CheckSEVersion = False
        If TestVersion <> 0 Then
            If Application Is Nothing Then
                CheckSEVersion = False
            Else
                VersionArr = Application.Version.Split(CChar("."))
                CheckSEVersion = CInt(VersionArr(0)) = TestVersion
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Unlike the info class, an unusable culture switches to the default language without a
    ''' message; the return value is whatever language the NLS object holds afterwards.
    ''' </summary>
    Private Function SetMyLanguage(ByVal Culture As String) As String
        _Nls.LangFilePath = ""                                        'Sucht den Pfad zum Language-Ordner starten im bin-Ordner des test-tools
        _Nls.AppName = MY_SHORT_NAME
        _Nls.LangFilePath = GetLanguageSource(My.Application.Info.DirectoryPath)

        _Nls.Language = Culture

        If _Nls.LastError <> "" Then
            _Nls.Language = MY_TOOL_DEFAULT_LANGUAGE
        End If

        Return _Nls.Language

    End Function

    ''' <summary>
    ''' Same message mapping as in VALRETIAToolInfo, but titled with the short name.
    ''' </summary>
    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Key As String, ByRef FoundError As Boolean)
        ' A nonzero code other than 1, 2 or 3 shows an empty message but still sets FoundError, so
        ' initialization fails in that case too.
        Dim Message As String = ""
        If RC <> 0 Then
            Select Case RC
                Case 1
                    Message = "Key: " & Key & " not found"
                Case 2
                    Message = "Substitute error: " & Key
                Case 3
                    Message = "Value error: " & Key
            End Select
            MsgBox(Message, MsgBoxStyle.Exclamation, MY_SHORT_NAME)  'Langtext darf max. 40 Zeichen lang sein
            FoundError = True
        End If
    End Sub

#End Region
End Class
