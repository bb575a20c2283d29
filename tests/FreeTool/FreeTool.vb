' Test fixture: a tiny tool on the version-1 contract. Its short name, index and host version come
' from the assembly description "ShortName;Index;SEVersion", so the variant projects beside it make
' tools with other identities from this one file.
Imports System.Collections.ObjectModel
Imports VALRETIATool

Public Class VALRETIAToolInfo
    Implements VALRETIAToolInterfaces1.IPBUToolInfo

    ''' <summary>
    ''' Each instance starts with "de-DE" and keeps its own language in this field.
    ''' </summary>
    Private _Language As String = "de-DE"

    Friend Shared Function Identity() As String()
        ' The description is read and split anew on every call. A description with fewer than
        ' three parts makes the getters' index access throw, and a non-numeric index or version
        ' makes CInt throw.
        Dim d = CType(Attribute.GetCustomAttribute(GetType(VALRETIAToolInfo).Assembly, GetType(Reflection.AssemblyDescriptionAttribute)), Reflection.AssemblyDescriptionAttribute)
        Return d.Description.Split(";"c)
    End Function

    Public Function GetLanguage() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetLanguage
        Return _Language
    End Function
    Public Sub SetLanguage(Language As String) Implements VALRETIAToolInterfaces1.IPBUToolInfo.SetLanguage
        _Language = Language
    End Sub
    Public Function GetToolShortName() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolShortName
        Return Identity()(0)
    End Function
    Public Function GetToolName() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolName
        ' The name is the short name from the description followed by " tool", so a description
        ' starting with "LicFree" gives "LicFree tool".
        Return Identity()(0) & " tool"
    End Function
    Public Function GetToolDescription() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolDescription
        Return "Test fixture"
    End Function
    Public Function GetToolIndex() As Integer Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolIndex
        Return CInt(Identity()(1))
    End Function
    Public Function GetToolKey() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolKey
        ' The key is the short name in braces, for example "{LicFree}".
        Return "{" & Identity()(0) & "}"
    End Function
    Public Function GetToolSEVersion() As Integer Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolSEVersion
        Return CInt(Identity()(2))
    End Function
End Class

''' <summary>Two commands: 0 in Part and Draft, 1 in Draft only. It records what it was asked.</summary>
Public Class VALRETIATool
    Implements VALRETIAToolInterfaces1.IPBUTool

    Public LastCommand As Integer = -1
    Public LastDocument As Object
    Public Terminated As Boolean
    Public HelpFile As String = ""

    Public Function InitializeTool(Language As String, ByRef SEAppl As Object) As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.InitializeTool
        ' Both initialisers return True without using the language, the host or the global path.
        Return True
    End Function
    Public Function InitializeToolEx(Language As String, ByRef SEAppl As Object, GlobalPath As String) As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.InitializeToolEx
        Return True
    End Function
    Public Function TerminateTool() As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.TerminateTool
        Terminated = True
        Return True
    End Function
    Public Function GetCommandCount() As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandCount
        ' The count is fixed at two. The text getters below build their answers from the index:
        ' GetCommandText(1) gives "Command 1" and GetHelpContext(1) gives 11.
        Return 2
    End Function
    Public Function GetCommandText(i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandText
        Return "Command " & i
    End Function
    Public Function GetCommandDescription(i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandDescription
        Return "Tip " & i
    End Function
    Public Function GetCommandStatusBar(i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandStatusBar
        Return "Status " & i
    End Function
    Public Function GetCommandGroup(i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandGroup
        Return "Group" & i
    End Function
    Public Function GetCommandIconFile(i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandIconFile
        Return "Missing" & i & ".png"
    End Function
    Public Function GetCommandStyle(i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandStyle
        Return 3
    End Function
    Public Function GetHelpContext(i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpContext
        Return 10 + i
    End Function
    Public Function GetHelpFile(i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpFile
        Return HelpFile
    End Function
    Public Sub SetHelpFile(HelpFile As String) Implements VALRETIAToolInterfaces1.IPBUTool.SetHelpFile
        Me.HelpFile = HelpFile
    End Sub
    Public Sub StartCommand(CmdIndex As Short, ByRef SEDocument As Object) Implements VALRETIAToolInterfaces1.IPBUTool.StartCommand
        ' Nothing is executed here; the index and the document are only stored in public fields
        ' for a test to read.
        LastCommand = CmdIndex
        LastDocument = SEDocument
    End Sub
    Public Function GetUpdatedUICommand(i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetUpdatedUICommand
        ' The value 1 is returned for every index.
        Return 1
    End Function
    Public Function GetEnvironmentCommands(EnvCatid As String) As Collection(Of Integer) Implements VALRETIAToolInterfaces1.IPBUTool.GetEnvironmentCommands
        ' The category id is lower-cased before matching, so ids in any letter case are found. Any
        ' other id gives Nothing rather than an empty collection.
        Select Case EnvCatid.ToLower
            Case "{08244193-b78d-11d2-9216-00c04f79be98}" : Return New Collection(Of Integer) From {0, 1}
            Case "{26618396-09d6-11d1-ba07-080036230602}" : Return New Collection(Of Integer) From {0}
        End Select
        Return Nothing
    End Function
End Class
