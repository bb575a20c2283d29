Imports System.Collections.ObjectModel

''' <summary>
''' The contract between the add-in (and the licence manager) and a tool DLL. A tool holds a class
''' VALRETIAToolInfo (identity) and a class VALRETIATool (commands) implementing one version.
''' </summary>
Namespace VALRETIATool

    ''' <summary>
    ''' Version 0: commands without status bar text or help.
    ''' </summary>
    Namespace VALRETIAToolInterfaces

        Public Interface IPBUToolInfo
            Function GetLanguage() As String
            Sub SetLanguage(ByVal Language As String)
            Function GetToolShortName() As String
            Function GetToolName() As String
            Function GetToolDescription() As String
            Function GetToolIndex() As Integer
            Function GetToolKey() As String
            Function GetToolSEVersion() As Integer
        End Interface

        ''' <summary>
        ''' Version 0 commands. The implementation shown uses each index i to read arrays of
        ''' GetCommandCount entries, so i runs from 0 to GetCommandCount - 1, and it is the same
        ''' index that StartCommand and GetUpdatedUICommand receive.
        ''' </summary>
        Public Interface IPBUTool
            ''' <summary>
            ''' Tells whether the tool may offer its commands. The implementation shown gives False
            ''' on a language file error or a host version mismatch.
            ''' </summary>
            Function InitializeTool(ByVal Language As String, ByRef SEAppl As Object) As Boolean
            Function TerminateTool() As Boolean
            Function GetCommandCount() As Integer
            Function GetCommandText(ByVal i As Short) As String
            Function GetCommandDescription(ByVal i As Short) As String
            Function GetCommandGroup(ByVal i As Short) As String
            Function GetCommandIconFile(ByVal i As Short) As String
            Function GetCommandStyle(ByVal i As Short) As Integer
            ''' <summary>
            ''' The implementation shown checks only that SEDocument is not Nothing before it runs
            ''' the command.
            ''' </summary>
            Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object)
            ''' <summary>
            ''' The activation state of command i. The implementation shown gives 0 while commands
            ''' are locked and 1 when it does no activation test of its own.
            ''' </summary>
            Function GetUpdatedUICommand(ByVal i As Short) As Integer
            ''' <summary>
            ''' The command indices offered in one host environment. Nothing means none, and
            ''' cEnvironmentInfos.SetupEnvironments then adds no command of this tool there.
            ''' </summary>
            Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collection(Of Integer)
        End Interface

    End Namespace

    ''' <summary>
    ''' Version 1: adds the global preferences path, status bar texts and help.
    ''' </summary>
    Namespace VALRETIAToolInterfaces1

        Public Interface IPBUToolInfo
            Function GetLanguage() As String
            Sub SetLanguage(ByVal Language As String)
            Function GetToolShortName() As String
            Function GetToolName() As String
            Function GetToolDescription() As String
            Function GetToolIndex() As Integer
            Function GetToolKey() As String
            Function GetToolSEVersion() As Integer
        End Interface

        Public Interface IPBUTool
            Function InitializeTool(ByVal Language As String, ByRef SEAppl As Object) As Boolean
            ''' <summary>
            ''' Works as InitializeTool plus the folder of the global preferences. The tool shown
            ''' forwards InitializeTool here with an empty path, which fails whenever a host
            ''' application is given.
            ''' </summary>
            Function InitializeToolEx(ByVal Language As String, ByRef SEAppl As Object, ByVal GlobalPath As String) As Boolean
            Function TerminateTool() As Boolean
            Function GetCommandCount() As Integer
            Function GetCommandText(ByVal i As Short) As String
            Function GetCommandDescription(ByVal i As Short) As String
            Function GetCommandStatusBar(ByVal i As Short) As String
            Function GetCommandGroup(ByVal i As Short) As String
            Function GetCommandIconFile(ByVal i As Short) As String
            Function GetCommandStyle(ByVal i As Short) As Integer
            ''' <summary>
            ''' The tool shown returns i + 1, so command 0 opens help context 1 in the file from
            ''' GetHelpFile.
            ''' </summary>
            Function GetHelpContext(ByVal i As Short) As Integer
            Function GetHelpFile(ByVal i As Short) As String
            ''' <summary>
            ''' The tool shown ignores i in GetHelpFile and passes this file on to its command list
            ''' once that list exists.
            ''' </summary>
            Sub SetHelpFile(ByVal HelpFile As String)
            Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object)
            Function GetUpdatedUICommand(ByVal i As Short) As Integer
            ''' <summary>
            ''' The tool shown lower-cases EnvCatid before comparing, so the category id matches in
            ''' any case.
            ''' </summary>
            Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collection(Of Integer)
        End Interface

    End Namespace

End Namespace
