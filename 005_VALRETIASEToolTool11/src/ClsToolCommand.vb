' Wraps one run of a host command for a single ToolCommandInfo. StartCommand reloads user options,
' creates a host Command whose type depends on the dialog and run-and-terminate flags, adds the
' handlers and starts it. The private Cmd_ and Mouse_ handlers then pass activation, deactivation,
' idle, key and click events on to the info's CommandSteps object. _IsStarted and _IsDeactivated
' carry state between those handlers, and activation uses _IsDeactivated to choose between a first
' InitFunctionSteps and ReactivateFunction. Ending through TerminateCommand or an AbortCommand
' result sets Done on the host command, while Cmd_Terminate removes handlers, resets the flags and
' saves options.
Imports Microsoft.VisualBasic.ControlChars
Imports System.Math
Imports System.Windows.Forms
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeGeometry_VALRETIA

''' <summary> Class ClsToolCommand
''' </summary>
Partial Friend Class ClsToolCommand
    '
    ' This Class manages the Solid Edgecommand stuff and the dependancy to
    ' is CommandSteps
    '
    ' Private Variables
    '
    Dim _CommandID As Integer = 0
    '
    Dim _TCommandInfo As ToolCommandInfo
    ''' <summary>
    ''' Host command created anew by each StartCommand and set to Nothing in Cmd_Terminate.
    ''' </summary>
    Dim _SECommand As Command
    Dim _SEMouse As Mouse
    Dim _IsStarted As Boolean
    ''' <summary>
    ''' True between deactivation and the next activation; it decides whether activation
    ''' reinitialises the steps or only reactivates them, and it stops idle and FormToTop work.
    ''' </summary>
    Dim _IsDeactivated As Boolean
    '
    ' Access to the Private Variables
    '
    Friend ReadOnly Property CommandID() As Integer
        Get
            CommandID = _CommandID
        End Get
    End Property
    '
    Friend ReadOnly Property TCommandInfo() As ToolCommandInfo
        Get
            TCommandInfo = _TCommandInfo
        End Get
    End Property
    '
    Friend ReadOnly Property SEMouse() As Mouse
        Get
            SEMouse = _SEMouse
        End Get
    End Property

    Friend Property IsStarted() As Boolean
        Get
            IsStarted = _IsStarted
        End Get
        Set(Value As Boolean)
            _IsStarted = Value
        End Set
    End Property

    Friend Property IsDeactivated() As Boolean
        Get
            IsDeactivated = _IsDeactivated
        End Get
        Set(Value As Boolean)
            _IsDeactivated = Value
        End Set
    End Property

    '
    ' Start/Stop the command
    '
    Public Function StartCommand(ByVal TCInfo As ToolCommandInfo) As Boolean
        _CommandID = TCInfo.CommandID
        _TCommandInfo = TCInfo
        ' User options are reloaded before the application check, so they are read even when the
        ' method then returns False.
        _TCommandInfo.Parent.Options.ReadMyUserChanges()
        '
        If _TCommandInfo.Parent.SEApplication Is Nothing Then
            ' No host application: no command is created and the flags are not touched, so the
            ' caller gets False and IsStarted keeps its previous value.
            Return False
        End If
        ' Flags are set before Start so that the activation which follows sees a fresh command,
        ' not a deactivated one.
        _IsDeactivated = False
        _IsStarted = True
        If _TCommandInfo.HasDialog Then
            'if you use CUSTOM_COMMAND_RESOURCE_BUTTON then the command is in Solid Edge this is only necessary if you want a command "in commandbar cmdchain" of SE
            _SECommand = _TCommandInfo.Parent.SEApplication.CreateCommand(SeCmdTypeConstants.seCmdTypeDialog)
            ' Handlers are added before Start so events raised once the command runs reach them;
            ' TCommandInfo returns the same object as _TCommandInfo.
            AddAllHandlers(TCommandInfo.HasDialog, _TCommandInfo.DoMouseEvents, _TCommandInfo.DoKeyboardEvents)
            _SECommand.Start()

        Else
            ' Without a dialog, a run-and-terminate command gets the host's SE command type, while
            ' any other gets the dialog type, as in the dialog branch.
            If _TCommandInfo.RunAndTerminate Then
                _SECommand = _TCommandInfo.Parent.SEApplication.CreateCommand(SeCmdTypeConstants.seCmdTypeSEType)
            Else
                _SECommand = _TCommandInfo.Parent.SEApplication.CreateCommand(SeCmdTypeConstants.seCmdTypeDialog)
            End If ' If command has a dialog then execute InitFunctionSteps and if returns 1 show DialogForm
            AddAllHandlers(TCommandInfo.HasDialog, _TCommandInfo.DoMouseEvents, _TCommandInfo.DoKeyboardEvents)
            _SECommand.Start()
        End If
        Return True
    End Function

    Public Sub TerminateCommand()
        If _TCommandInfo.HasDialog Then
            If _TCommandInfo.Dialog IsNot Nothing Then
                _TCommandInfo.Dialog.Hide()
            End If
        Else
            If _TCommandInfo.RunAndTerminate Then
            End If
        End If
        _IsStarted = False
        ' Options are saved here and again in Cmd_Terminate.
        _TCommandInfo.Parent.Options.SaveMyUserChanges()
        _SECommand.Done = True
    End Sub

    Public Sub FormToTop(ByVal Hide As Boolean)
        ' Acts only for an existing, floating dialog, and does nothing while the steps have hidden
        ' the form or the command is deactivated, so those hides are not undone.
        If _TCommandInfo.Dialog IsNot Nothing And _TCommandInfo.DialogFloating Then
            If _TCommandInfo.ToolSteps.FormHiddenBySteps Or _IsDeactivated Then Return
            If Hide Then
                _TCommandInfo.Dialog.Hide()
            Else
                _TCommandInfo.Dialog.Show()
                ' Switching TopMost on and then off lifts the dialog above other windows once
                ' without leaving it always on top.
                _TCommandInfo.Dialog.TopMost = True
                _TCommandInfo.Dialog.TopMost = False
            End If
        End If
    End Sub
    '
    ' Do not change the following, except you really know what you are doing
    '
    ' Standard-Commands-Functions
    '
    Private Sub Cmd_Activate()
        Try
            If _TCommandInfo.HasDialog Then
                If Not _IsDeactivated Then
                    ' First activation with a dialog: an AbortCommand result from the steps ends
                    ' the host command before the dialog is ever shown.
                    If _TCommandInfo.ToolSteps.InitFunctionSteps(_TCommandInfo) = CommandSteps.CommandStepsResult.AbortCommand Then
                        _SECommand.Done = True
                    Else
                        _TCommandInfo.Dialog.Show()   'transparent is not AlwaysOnTop
                    End If
                Else
                    _TCommandInfo.ToolSteps.ReactivateFunction()
                End If
            Else
                ' A run-and-terminate command reinitialises on every activation and ignores the
                ' result, so it cannot abort at this point.
                If _TCommandInfo.RunAndTerminate Then
                    _TCommandInfo.ToolSteps.InitFunctionSteps(_TCommandInfo)
                Else
                    If Not _IsDeactivated Then
                        If _TCommandInfo.ToolSteps.InitFunctionSteps(_TCommandInfo) = CommandSteps.CommandStepsResult.AbortCommand Then
                            _SECommand.Done = True
                        End If
                    Else
                        _TCommandInfo.ToolSteps.ReactivateFunction()
                    End If
                End If
            End If
            ' Reached only when no exception occurred; after an error the flag keeps its previous
            ' value and the error text is shown instead.
            _IsDeactivated = False
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Cmd_Deactivate()
        _TCommandInfo.ToolSteps.DeactivateFunction()
        _IsDeactivated = True
    End Sub

    Private Sub Cmd_Terminate()
        ' The steps are told first, which clears their stored command info; the UI cleanup after
        ' it is wrapped so a failure there still lets the fields below reset.
        _TCommandInfo.ToolSteps.TerminateFunction()
        Try
            If _TCommandInfo.HasDialog Then
                _TCommandInfo.Dialog.Hide()
            End If
            SetStatusBar(_TCommandInfo.Parent.SEApplication, "")
            RemoveAllHandlers(TCommandInfo.HasDialog, _TCommandInfo.DoMouseEvents, _TCommandInfo.DoKeyboardEvents)
        Catch ex As Exception
        End Try
        _SECommand = Nothing
        _TCommandInfo.Parent.Options.SaveMyUserChanges()
        _IsDeactivated = False
        _IsStarted = False
    End Sub

    Private Sub Cmd_Idle(ByVal lCount As Integer, ByRef pbMore As Boolean)
        ' While deactivated, the dialog is left as it is.
        If _IsDeactivated Then
            Exit Sub
        End If
        ' This runs on each idle call to keep a floating dialog in step with the host window
        ' state. A minimised host hides it, any other state shows it.
        If _TCommandInfo.Parent.SEApplication.WindowState = SolidEdgeConstants.WindowState.seWindowStateMinimized Then
            FormToTop(True)
        Else
            FormToTop(False)
        End If
    End Sub

    Private Sub Cmd_KeyPress(ByRef KeyAscii As Short)
        _TCommandInfo.ToolSteps.DoStepKeyPress(KeyAscii)
    End Sub
    '
    ' Mouse and Key Press
    '
    Private Sub Mouse_MouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal pWindowDispatch As Object, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object)
        ' An AbortCommand result from the steps ends the command through TerminateCommand.
        If _TCommandInfo.ToolSteps.DoStepMouseClick(sButton, sShift, dX, dY, dZ, lKeyPointType, pGraphicDispatch) = CommandSteps.CommandStepsResult.AbortCommand Then TerminateCommand()
    End Sub


End Class
