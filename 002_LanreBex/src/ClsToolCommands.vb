' Keeps a table of tool command descriptions and runs at most one tool command at a time, ending
' any started command before starting another. StartCommand refreshes the MPack version from the
' application and rejects out-of-range IDs. It then terminates the running command and starts a
' new ClsToolCommand with a five-column table and the chosen ToolCommandInfo. TerminateCommand
' ends the running command, and CurrentCommand exposes it only while it is started. GetActivation
' reports availability from the active draft document's section, while ToolCommandInfo holds
' per-command settings such as dialog, mouse and keyboard handling.
Imports System.Windows.Forms

Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports VALRETIA.Framework

Class ClsToolCommands
    ''' <summary>
    ''' Two slots, indices 0 and 1, that start as Nothing and are passed to ToolBase.InitCommandList
    ''' in the constructor; their count sets the range StartCommand accepts.
    ''' </summary>
    Private _ToolCmdInfoArr As ToolCommandInfo() = New ToolCommandInfo(1) {}
    Private _Dialog As Form = Nothing
    Private _RunningCommand As ClsToolCommand = Nothing
    ''' <summary>
    ''' Holds the command most recently terminated, so TerminateCommand can notice one that still
    ''' reports IsStarted.
    ''' </summary>
    Private _PreviousCommand As ClsToolCommand = Nothing
    Private _SolidEdgeMPack As Integer
    Private _HelpFile As String
    Private _TestActivation As Boolean
    Public Sub New()
        ToolBase.InitCommandList(_ToolCmdInfoArr, Me)
    End Sub
    ''' <summary>
    ''' Yields Nothing both when no command exists and when one exists but is not started, so
    ''' callers see the two cases alike.
    ''' </summary>
    Friend ReadOnly Property CurrentCommand() As ClsToolCommand
        Get
            If Not _RunningCommand Is Nothing Then
                If _RunningCommand.IsStarted Then
                    Return _RunningCommand
                End If
                Return Nothing
            End If
            Return Nothing
        End Get
    End Property
    Public Property SolidEdgeMPack() As Integer
        Get
            Return _SolidEdgeMPack
        End Get
        Set(ByVal MPack As Integer)
            _SolidEdgeMPack = MPack
        End Set
    End Property
    Public Property HelpFile() As String
        Get
            Return _HelpFile
        End Get
        Set(ByVal Value As String)
            _HelpFile = Value
        End Set
    End Property
    Public Property TestActivation() As Boolean
        Get
            Return _TestActivation
        End Get
        Set(ByVal Value As Boolean)
            _TestActivation = Value
        End Set
    End Property
    Public Sub StartCommand(ByVal CmdID As Integer)
        _SolidEdgeMPack = ToolBase.GetSEMPVersion(VALRETIATool.SEApplication)
        ' With two slots the valid IDs are 0 and 1; for example CmdID 2 gives 2 > 1, so a message
        ' is shown and nothing is started or terminated.
        If CmdID < 0 Or CmdID > _ToolCmdInfoArr.Count - 1 Then
            MsgBox("command not implemented " & CmdID.ToString)
            Exit Sub
        End If
        If Not _RunningCommand Is Nothing Then
            If _RunningCommand.IsStarted Then
                ' A dialog-based command has its form hidden before it is terminated.
                If _RunningCommand.TCommandInfo.DoDialog And Not _RunningCommand.Dialog Is Nothing Then
                    _RunningCommand.Dialog.Hide()
                End If
                ' The running reference is cleared before TerminateCommand is called, so any call
                ' back into this class during termination finds no running command.
                _PreviousCommand = _RunningCommand
                _RunningCommand = Nothing
                _PreviousCommand.TerminateCommand()
            End If
        End If
        ' A new command object is built on every start, even when the same ID was already running.
        _RunningCommand = New ClsToolCommand
        _RunningCommand.SETable = New SE_Table()
        _RunningCommand.SETable.ColumnCount = 5
        _RunningCommand.StartCommand(_ToolCmdInfoArr(CmdID))
    End Sub
    Public Sub TerminateCommand()
        If Not _RunningCommand Is Nothing Then
            If _RunningCommand.IsStarted Then
                ' This only warns; termination still goes ahead and the earlier reference is
                ' overwritten.
                If Not _PreviousCommand Is Nothing Then
                    If _PreviousCommand.IsStarted Then
                        MsgBox("Error command is still running")
                    End If
                End If
                _PreviousCommand = _RunningCommand
                _RunningCommand = Nothing
                _PreviousCommand.TerminateCommand()
            End If
        End If
    End Sub
    Public Sub FormToTop(ByVal Hide As Boolean)
        ' Forwards to the command whenever one is held and uses a dialog, without checking
        ' IsStarted.
        If Not _RunningCommand Is Nothing Then
            If _RunningCommand.TCommandInfo.DoDialog Then
                _RunningCommand.FormToTop(Hide)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns 1 when the active document is a draft in its working section, 0 for any other
    ''' section or document type, and -1 if the cast or the section read throws.
    ''' </summary>
    Public Function GetActivation(ByVal CmdId As Integer, ByVal SEAppl As SolidEdgeFramework_VALRETIA.Application) As Integer
        If SEAppl.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            Try
                Dim Doc As DraftDocument = DirectCast(SEAppl.ActiveDocument, DraftDocument)
                If Doc.ActiveSectionType = SheetSectionTypeConstants.igWorkingSection Then
                    Return 1
                Else
                    Doc = Nothing
                    Return 0
                End If
            Catch ex As Exception
                Return -1
            End Try
        End If
        Return 0
    End Function
End Class

Class ToolCommandInfo
    Private _CommandID As Integer = 0
    Private _ToolSteps As CommandSteps
    ''' <summary>
    ''' By default a command runs and terminates, with no mouse, keyboard or dialog handling until a
    ''' caller turns them on.
    ''' </summary>
    Private _RunAndTerminate As Boolean = True, _DoMouseEvents As Boolean = False, _DoKeyboardEvents As Boolean = False, _DoDialog As Boolean = False
    Private _DialogType As System.Type = Nothing
    Private _DialogFloating As Boolean = False
    Friend Sub New(ByVal id As Integer)
        _CommandID = id
    End Sub
    Friend ReadOnly Property CommandID() As Integer
        Get
            Return _CommandID
        End Get
    End Property
    Friend Property ToolSteps() As CommandSteps
        Get
            Return _ToolSteps
        End Get
        Set(ByVal CommandSteps As CommandSteps)
            _ToolSteps = CommandSteps
        End Set
    End Property
    Friend Property RunAndTerminate() As Boolean
        Get
            Return _RunAndTerminate
        End Get
        Set(ByVal Value As Boolean)
            _RunAndTerminate = Value
        End Set
    End Property
    Friend Property DoMouseEvents() As Boolean
        Get
            Return _DoMouseEvents
        End Get
        Set(ByVal Value As Boolean)
            _DoMouseEvents = Value
        End Set
    End Property
    Friend Property DoKeyboardEvents() As Boolean
        Get
            Return _DoKeyboardEvents
        End Get
        Set(ByVal Value As Boolean)
            _DoKeyboardEvents = Value
        End Set
    End Property
    Friend Property DoDialog() As Boolean
        Get
            Return _DoDialog
        End Get
        Set(ByVal Value As Boolean)
            _DoDialog = Value
        End Set
    End Property
    Friend Property DialogType() As System.Type
        Get
            Return _DialogType
        End Get
        Set(ByVal Value As System.Type)
            _DialogType = Value
        End Set
    End Property
    Friend Property DialogFloating() As Boolean
        Get
            Return _DialogFloating
        End Get
        Set(ByVal Value As Boolean)
            _DialogFloating = Value
        End Set
    End Property
End Class
