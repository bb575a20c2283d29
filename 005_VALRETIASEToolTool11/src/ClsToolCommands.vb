' Holds the table of ToolCommandInfo entries, filled by InitCommandList in the constructor, and
' lets StartCommand keep at most one started ClsToolCommand. StartCommand checks the id and may
' redirect it to a fallback command when the model link check fails. It then ends any started
' command and starts a fresh ClsToolCommand for the chosen entry. _RunningCommand and
' _PreviousCommand hand the current run over on termination, and CurrentCommand reports a running
' command only while it is started. The application, options and NLS text set here are what each
' ToolCommandInfo reaches through its Parent.
Imports VALRETIA.Framework
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeGeometry_VALRETIA

''' <summary> Class ClsToolCommands
''' </summary>
Friend Class ClsToolCommands
    '
    ' This Class manages the ClsToolCommand (using them !). 
    ' It knows all commands and their relationship to ClsToolCommands
    '
    ' Private Variables
    '
    Dim _SEAppl As Application
    Dim _NLS As Framework.Text.NLS
    Dim _Options As MyProgramOptions
    ''' <summary>
    ''' Indexed by command id; StartCommand accepts ids from 0 to Count - 1.
    ''' </summary>
    Dim _ToolCommands() As ToolCommandInfo = New ToolCommandInfo(0) {}
    Dim _RunningCommand As ClsToolCommand = Nothing
    ''' <summary>
    ''' The command last moved out of _RunningCommand while it was being terminated.
    ''' </summary>
    Dim _PreviousCommand As ClsToolCommand = Nothing
    Dim _SolidEdgeMPack As Integer
    Dim _HelpFile As String
    Dim _TestActivation As Boolean
    '
    ' Constructor
    '
    Public Sub New()
        InitCommandList(_ToolCommands, Me)
    End Sub
    '
    Friend ReadOnly Property CurrentCommand() As ClsToolCommand
        Get
            ' A command that exists but is not started, such as one that has ended or never got an
            ' application, counts as no command.
            If _RunningCommand IsNot Nothing Then
                If _RunningCommand.IsStarted Then
                    CurrentCommand = _RunningCommand
                Else
                    CurrentCommand = Nothing
                End If
            Else
                CurrentCommand = Nothing
            End If
        End Get
    End Property
    '
    ' Access to the Private Variables
    '
    Public Property SEApplication() As Application
        Get
            SEApplication = _SEAppl
        End Get
        Set(Value As Application)
            _SEAppl = Value
        End Set
    End Property

    Public Property SolidEdgeMPack() As Integer
        Get
            SolidEdgeMPack = _SolidEdgeMPack
        End Get
        Set(Value As Integer)
            _SolidEdgeMPack = Value
        End Set
    End Property

    Public Property HelpFile() As String
        Get
            HelpFile = _HelpFile
        End Get
        Set(Value As String)
            _HelpFile = Value
        End Set
    End Property

    Public Property NLS() As Framework.Text.NLS
        Get
            NLS = _NLS
        End Get
        Set(Value As Framework.Text.NLS)
            _NLS = Value
        End Set
    End Property

    Public Property Options() As MyProgramOptions
        Get
            Options = _Options
        End Get
        Set(Value As MyProgramOptions)
            _Options = Value
        End Set
    End Property

    Public Property TestActivation() As Boolean
        Get
            TestActivation = _TestActivation
        End Get
        Set(Value As Boolean)
            _TestActivation = Value
        End Set
    End Property

    '
    ' Start/Stop Commands
    '
    Public Sub StartCommand(ByVal CmdID As Integer)
        ' The host version is read again on every start.
        _SolidEdgeMPack = GetSEMPVersion(_SEAppl)
        ' Example: with two entries, ids 0 and 1 pass, while 2 or -1 show the message and start
        ' nothing.
        If (CmdID < 0) Or (CmdID > _ToolCommands.Count - 1) Then
            MsgBox("command not implemented " & CmdID.ToString)
            Exit Sub
        End If
        '
        ' Check if model is OK if data source is set to model, otherwise cancel with message
        '
        If _Options.GlobalConfig.DataSourceForGeneralData = ToolGlobalProperties.GeneralDataSource.Model And _
           Not Options.GlobalConfig.DataSourceStopAtModelError Then
            Dim DummyText As String = ""
            ' When general data comes from the model and model errors do not stop the command, a
            ' failed link check switches to the fallback command without a message; the returned
            ' text is discarded.
            If Not ModulePart.IsModelLinkOK(_SEAppl.ActiveDocument, _NLS, False, _Options.GlobalConfig.AllowAssemblyDrawings, DummyText) Then
                CmdID = CommandId.CmdGenListFallback
            End If
        End If
        If _RunningCommand IsNot Nothing Then
            '
            ' only ONE command should be started!!
            '
            If _RunningCommand.IsStarted Then
                If _RunningCommand.TCommandInfo.HasDialog Then
                    _RunningCommand.TCommandInfo.Dialog.Hide()
                End If
                _PreviousCommand = _RunningCommand
                ' _RunningCommand is cleared before terminating, so CurrentCommand returns Nothing
                ' while the old command shuts down.
                _RunningCommand = Nothing
                _PreviousCommand.TerminateCommand()
            End If
        End If
        ' Start Command
        _RunningCommand = New ClsToolCommand
        _RunningCommand.StartCommand(_ToolCommands(CmdID))
    End Sub

    Public Sub TerminateCommand()
        If _RunningCommand IsNot Nothing Then
            If _RunningCommand.IsStarted Then
                If _PreviousCommand IsNot Nothing Then
                    If _PreviousCommand.IsStarted Then
                        ' Only a warning; the running command is still moved to _PreviousCommand
                        ' and terminated.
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
        If _RunningCommand Is Nothing Then Exit Sub
        If _RunningCommand.TCommandInfo.HasDialog Then
            ' Commands without a dialog are skipped.
            _RunningCommand.FormToTop(Hide)

        End If
    End Sub

    ' Function to get the initial status of an command
    '
    ' 1 - visible and available
    ' 2 - not visible and not available (only one group "_TemplateVersion")
    '
    ' can be used to disable or hide the command
    '
    Public Function GetActivation(ByVal CmdId As Integer, ByVal SEAppl As SolidEdgeFramework_VALRETIA.Application) As Integer
        ' Ids other than 0 and 1 return the Integer default of 0.
        Select Case CmdId
            Case 0
                GetActivation = 1
            Case 1
                GetActivation = 1
        End Select
    End Function

End Class
