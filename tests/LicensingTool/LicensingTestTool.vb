' A tool for the licence manager's tests. Built plain it is a free tool (index 0, interface
' version 1, any SE version, with global preferences); built with LICENSED it needs a licence
' (index 9, interface version 0, SE version 901).
Imports System.Collections.ObjectModel
#If LICENSED Then
Imports VALRETIATool.VALRETIAToolInterfaces
#Else
Imports VALRETIATool.VALRETIAToolInterfaces1
#End If

''' <summary>
''' Every value comes from three constants chosen at compile time by LICENSED, so one source yields
''' LicFree (index 0, SE version 0) or LicPaid (index 9, SE version 901).
''' </summary>
Public Class VALRETIAToolInfo
    Implements IPBUToolInfo
#If LICENSED Then
    Private Const MY_NAME As String = "LicPaid"
    Private Const MY_INDEX As Integer = 9
    Private Const MY_SE_VERSION As Integer = 901
#Else
    Private Const MY_NAME As String = "LicFree"
    Private Const MY_INDEX As Integer = 0
    ''' <summary>
    ''' SE version 0 marks the free build, which the test base describes as usable with any SE
    ''' version.
    ''' </summary>
    Private Const MY_SE_VERSION As Integer = 0
#End If
    ''' <summary>
    ''' Empty until SetLanguage is called; GetToolName then returns "LicFree ()".
    ''' </summary>
    Private _Language As String = ""

    Public Function GetLanguage() As String Implements IPBUToolInfo.GetLanguage
        Return _Language
    End Function
    Public Sub SetLanguage(ByVal Language As String) Implements IPBUToolInfo.SetLanguage
        _Language = Language
    End Sub
    Public Function GetToolShortName() As String Implements IPBUToolInfo.GetToolShortName
        Return MY_NAME
    End Function
    Public Function GetToolName() As String Implements IPBUToolInfo.GetToolName
        ' The name carries the language set last, for example "LicFree (en-US)" after
        ' SetLanguage("en-US").
        Return MY_NAME & " (" & _Language & ")"
    End Function
    Public Function GetToolDescription() As String Implements IPBUToolInfo.GetToolDescription
        Return MY_NAME & " test tool"
    End Function
    Public Function GetToolIndex() As Integer Implements IPBUToolInfo.GetToolIndex
        Return MY_INDEX
    End Function
    Public Function GetToolKey() As String Implements IPBUToolInfo.GetToolKey
        ' The short name plus "-key", for example "LicPaid-key".
        Return MY_NAME & "-key"
    End Function
    Public Function GetToolSEVersion() As Integer Implements IPBUToolInfo.GetToolSEVersion
        Return MY_SE_VERSION
    End Function
End Class

''' <summary>
''' Commands of the test tool. Every method returns a fixed value or does nothing, so loading and
''' listing the tool need no host.
''' </summary>
Public Class VALRETIATool
    Implements IPBUTool

    Public Function InitializeTool(ByVal Language As String, ByRef SEAppl As Object) As Boolean Implements IPBUTool.InitializeTool
        Return True
    End Function
#If Not LICENSED Then
    ''' <summary>
    ''' The interface version of the plain build also demands InitializeToolEx with the global path
    ''' and the help and status members; the licensed build lacks them.
    ''' </summary>
    Public Function InitializeToolEx(ByVal Language As String, ByRef SEAppl As Object, ByVal GlobalPath As String) As Boolean Implements IPBUTool.InitializeToolEx
        Return True
    End Function
    Public Function GetCommandStatusBar(ByVal i As Short) As String Implements IPBUTool.GetCommandStatusBar
        Return "Status " & i
    End Function
    Public Function GetHelpContext(ByVal i As Short) As Integer Implements IPBUTool.GetHelpContext
        Return i
    End Function
    Public Function GetHelpFile(ByVal i As Short) As String Implements IPBUTool.GetHelpFile
        Return ""
    End Function
    Public Sub SetHelpFile(ByVal HelpFile As String) Implements IPBUTool.SetHelpFile
    End Sub
#End If
    Public Function TerminateTool() As Boolean Implements IPBUTool.TerminateTool
        Return True
    End Function
    Public Function GetCommandCount() As Integer Implements IPBUTool.GetCommandCount
        ' Two commands; their texts and tips are built from the index, for example "Command 1" and
        ' "Tip 1".
        Return 2
    End Function
    Public Function GetCommandText(ByVal i As Short) As String Implements IPBUTool.GetCommandText
        Return "Command " & i
    End Function
    Public Function GetCommandDescription(ByVal i As Short) As String Implements IPBUTool.GetCommandDescription
        Return "Tip " & i
    End Function
    Public Function GetCommandGroup(ByVal i As Short) As String Implements IPBUTool.GetCommandGroup
        Return "Group"
    End Function
    Public Function GetCommandIconFile(ByVal i As Short) As String Implements IPBUTool.GetCommandIconFile
        Return ""
    End Function
    Public Function GetCommandStyle(ByVal i As Short) As Integer Implements IPBUTool.GetCommandStyle
        Return 1
    End Function
    Public Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object) Implements IPBUTool.StartCommand
    End Sub
    Public Function GetUpdatedUICommand(ByVal i As Short) As Integer Implements IPBUTool.GetUpdatedUICommand
        Return 0
    End Function
    Public Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collection(Of Integer) Implements IPBUTool.GetEnvironmentCommands
        ' An empty collection places no command in any environment.
        Return New Collection(Of Integer)
    End Function
End Class

#If Not LICENSED Then
''' <summary>The free tool's global preferences; ToolPrefsVersion is the version the code expects.</summary>
Public Class ToolGlobalProperties
    ''' <summary>
    ''' Read-only, so a loaded file cannot change it. The preferences dialog compares it with
    ''' FilePrefsVersion and refuses a file whose version differs, as in the "Program version 2,
    ''' file version 1" test.
    ''' </summary>
    Public ReadOnly Property ToolPrefsVersion As Integer = 2
    Public Property FilePrefsVersion As Integer = 2
    ''' <summary>
    ''' Shown only when no file value replaces it; the preferences tests expect the file's value.
    ''' </summary>
    Public Property Setting As String = "default"
End Class
#End If
