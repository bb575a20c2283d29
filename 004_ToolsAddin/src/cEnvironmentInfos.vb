''' <summary>
''' The host environments the add-in registers for, keyed by their lower-cased category id. Each
''' holds the command groups of the initialised tools offered there and, after
''' GenerateEnvironmentCommands, the per-command arrays handed to the host.
''' </summary>
Public Class cEnvironmentInfos
    Inherits SortedList(Of String, cEnvironmentInfo)

    Public Sub AddEnvironment(ByVal Name As String, ByVal ID As String)
        Add(ID, New cEnvironmentInfo With {.Name = Name, .ID = ID})
    End Sub

    ''' <summary>
    ''' Rebuilds every environment's groups from the initialised tools, in tool key order. A command
    ''' gets the id tool key * 100 + command index, e.g. tool 4 command 1 gives 401.
    ''' </summary>
    Friend Sub SetupEnvironments()
        For Each Env As cEnvironmentInfo In Values
            Env.Groups.Clear()
            Env.CommandCount = 0
            For i As Integer = 0 To m_AddinTools.Count - 1
                If m_AddinTools.Values(i).Initalised Then
                    Dim Tool As Object = m_AddinTools.Values(i).Tool
                    Dim CmdIdxs As Collections.ObjectModel.Collection(Of Integer) = Tool.GetEnvironmentCommands(Env.ID)
                    If CmdIdxs IsNot Nothing Then
                        For Each c As Integer In CmdIdxs
                            Env.AddCommand(Tool.GetCommandGroup(CShort(c)), m_AddinTools.Keys(i), CShort(c))
                        Next
                    End If
                End If
            Next
        Next
    End Sub
End Class

''' <summary>
''' One environment: its groups of commands and the parallel arrays filled by
''' GenerateEnvironmentCommands.
''' </summary>
Public Class cEnvironmentInfo
    Public Property Name As String
    Public Property ID As String
    Public ReadOnly Property Groups As New SortedList(Of String, cCommandGroup)
    Public Property CommandCount As Integer
    Public CommandIcons() As String
    Public CommandStyles() As Integer
    Public CommandIds() As Integer
    Public SECommandIds() As Integer
    Public Buttons() As Object
    Public GroupNames() As String

    Friend Sub AddCommand(ByVal GroupName As String, ByVal ToolID As Integer, ByVal CommandID As Short)
        If Not Groups.ContainsKey(GroupName) Then Groups.Add(GroupName, New cCommandGroup With {.GroupName = GroupName})
        With Groups(GroupName).CmdList
            .Add(.Count, New cCommandInfo With {.ToolID = ToolID, .CommandID = CommandID})
        End With
        CommandCount += 1
    End Sub
End Class

''' <summary>
''' A named group of commands, keyed by their position in the group.
''' </summary>
Public Class cCommandGroup
    Public Property GroupName As String
    Public ReadOnly Property CmdList As New SortedList(Of Integer, cCommandInfo)
End Class

Public Class cCommandInfo
    Public Property ToolID As Integer
    Public Property CommandID As Short

    Public ReadOnly Property CombinedID As Integer
        Get
            Return ToolID * 100 + CommandID
        End Get
    End Property
End Class
