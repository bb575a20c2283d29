''' <summary> Base Class for the functional command steps
''' </summary>
Friend MustInherit Class CommandSteps
    '
    ' Manages the steps a function has to do to compute something
    '
    Private _CurrentStep As Integer = 0
    ''' <summary>
    ''' Set by InitFunctionSteps and cleared by TerminateFunction; DeactivateFunction and
    ''' ReactivateFunction read it.
    ''' </summary>
    Private _TCommandInfo As ToolCommandInfo = Nothing
    Protected _StatusText As String = ""
    ''' <summary>
    ''' Highest step that SetStep accepts; with the default of 0, only step 0 is valid.
    ''' </summary>
    Private _MaxStep As Integer = 0
    ''' <summary>
    ''' Read by ClsToolCommand.FormToTop, which leaves the dialog alone while this is True.
    ''' </summary>
    Private _FormHiddenBySteps As Boolean
    '
    ' Used by the CommandSteps
    '
    Friend Enum CommandStepStates
        STEP_Idle
    End Enum
    ''' <summary>
    ''' ClsToolCommand checks results only for AbortCommand; any other value keeps the command
    ''' running.
    ''' </summary>
    Friend Enum CommandStepsResult
        AbortCommand
        ContinueCommand
    End Enum
    '
    ' Access to the class variables
    '
    Friend ReadOnly Property CommandStep() As Integer
        Get
            CommandStep = _CurrentStep
        End Get
    End Property

    Friend ReadOnly Property TCommandInfo() As ToolCommandInfo
        Get
            TCommandInfo = _TCommandInfo
        End Get
    End Property


    Friend Property MaxStep() As Integer
        Get
            MaxStep = _MaxStep
        End Get
        Set(Value As Integer)
            _MaxStep = Value
        End Set
    End Property

    Friend Property FormHiddenBySteps() As Boolean
        Get
            FormHiddenBySteps = _FormHiddenBySteps
        End Get
        Set(Value As Boolean)
            _FormHiddenBySteps = Value
        End Set
    End Property

    '
    ' Sub classes can or *has* to overwrite any of the following functions
    '
    Friend Overridable Function InitFunctionSteps(ByVal TCInfo As ToolCommandInfo) As CommandStepsResult
        ' Overrides must keep this assignment, by calling the base or setting it themselves, or
        ' the hide and show steps below meet Nothing.
        _TCommandInfo = TCInfo
        InitFunctionSteps = CommandStepsResult.ContinueCommand
    End Function

    Friend Overridable Sub DeactivateFunction()
        If _TCommandInfo.HasDialog Then
            ' Errors from Hide are swallowed, so a failing Hide does not stop deactivation.
            Try
                _TCommandInfo.Dialog.Hide()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Friend Overridable Sub ReactivateFunction()
        If _TCommandInfo.HasDialog Then
            Try
                _TCommandInfo.Dialog.Show()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Friend Overridable Sub TerminateFunction()
        _TCommandInfo = Nothing
    End Sub

    Friend Overridable Function SetStep(ByVal NewStep As Integer, ByVal AddStatusMessage As String) As CommandStepsResult
        ' Out-of-range steps fall back to 0: with MaxStep 3, SetStep(3) gives 3, and SetStep(5) or
        ' SetStep(-1) gives 0; the base result is always ContinueCommand.
        If NewStep >= 0 And NewStep <= _MaxStep Then
            _CurrentStep = NewStep
        Else
            _CurrentStep = 0
        End If
        SetStep = CommandStepsResult.ContinueCommand
    End Function

    Friend Overridable Function DoStepMouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object) As CommandStepsResult
        ' The base handlers ignore input and keep the command running; ClsToolCommand ends the
        ' command when an override returns AbortCommand from a mouse click.
        DoStepMouseClick = CommandStepsResult.ContinueCommand
    End Function

    Friend Overridable Function DoStepKeyPress(ByVal KeyAscii As Short) As CommandStepsResult
        DoStepKeyPress = CommandStepsResult.ContinueCommand
    End Function

End Class
