''' <summary>
''' Splits a stepwise tool command between a base class that holds the per-command step logic and a
''' controller that wraps a Solid Edge command object. StartCommand stores the command info and
''' creates a dialog-type or SE-type command. It then adds handlers and starts the command. The
''' activate, deactivate, terminate, idle, key and mouse routines forward to the ToolSteps object of
''' that info, and an AbortCommand result ends the command. The steps object receives its back
''' reference in InitFunctionSteps and drops it in TerminateFunction, so the base DeactivateFunction
''' and ReactivateFunction need InitFunctionSteps to have run first. IsDeactivated decides whether
''' an activation re-initialises the steps or only reactivates them.
''' </summary>
Friend MustInherit Class CommandSteps
	'All VBA-Class-Module that should handle steps have to be inherits from this class
	Friend Enum CommandStepStates
		STEP_Idle = 0
	End Enum
	Friend Enum CommandStepsResult
		AbortCommand
		ContinueCommand
	End Enum
	Private _CurrentStep As Integer = 0
	Private _CurrentCommand As ClsToolCommand = Nothing
	Protected _StatusText As String = ""
	Friend ReadOnly Property CommandStep() As Integer
		Get
			CommandStep = _CurrentStep
		End Get
	End Property
	Friend ReadOnly Property CurrentCommand() As ClsToolCommand
		Get
			CurrentCommand = _CurrentCommand
		End Get
	End Property
	Friend Property MaxStep() As Integer = 0
	Friend Property FormHiddenBySteps() As Boolean
	'
	'	The following functions are optionally
	'
	Friend Overridable Function InitFunctionSteps(ByVal TCInfo As ClsToolCommand) As CommandStepsResult
		_CurrentCommand = TCInfo
		Return CommandStepsResult.ContinueCommand
	End Function
	Friend Overridable Sub DeactivateFunction()
		' Errors from hiding the dialog are ignored, so deactivation goes on even when the form is
		' gone.
		If _CurrentCommand.TCommandInfo.DoDialog Then
			Try
				_CurrentCommand.Dialog.Hide()
			Catch ex As Exception
			End Try
		End If
	End Sub
	Friend Overridable Sub ReactivateFunction()
		If _CurrentCommand.TCommandInfo.DoDialog Then
			Try
				_CurrentCommand.Dialog.Show()
			Catch ex As Exception
			End Try
		End If
	End Sub
	Friend Overridable Sub TerminateFunction()
		_CurrentCommand = Nothing
	End Sub
	''' <summary>
	''' A step outside 0..MaxStep, negative ones included, resets to 0, the idle state; while
	''' MaxStep keeps its default 0, every call ends at step 0.
	''' </summary>
	Friend Overridable Function SetStep(ByVal NewStep As Integer, ByVal AddStatusMessage As String) As CommandStepsResult
		If NewStep >= 0 And NewStep <= _MaxStep Then
			_CurrentStep = NewStep
		Else
			_CurrentStep = 0
		End If
		Return CommandStepsResult.ContinueCommand
	End Function
	Friend Overridable Function DoStepMouseClick(ByVal sButton As Short,
		ByVal sShift As Short, ByVal dX As Double,
		ByVal dY As Double, ByVal dZ As Double,
		ByVal lKeyPointType As Integer,
		ByVal pGraphicDispatch As Object) As CommandStepsResult
		' The base handlers accept every event and keep the command running; returning
		' AbortCommand makes the controller call TerminateCommand.
		Return CommandStepsResult.ContinueCommand
	End Function
	Friend Overridable Function DoStepKeyPress(ByVal KeyAscii As Short) As CommandStepsResult
		Return CommandStepsResult.ContinueCommand
	End Function
End Class
Partial Friend Class ClsToolCommand
	'Property of actual command
	'only standard modules 
	Private _CommandID As Integer = 0
	Private _TCommandInfo As ToolCommandInfo
	Private _SECommand As SolidEdgeFramework_VALRETIA.Command
	Private _SEMouse As SolidEdgeFramework_VALRETIA.Mouse
	Private _Dialog As System.Windows.Forms.Form
	Private _SETableObject As SE_Table
	Friend Property IsStarted As Boolean = False
	Friend Property IsDeactivated As Boolean = False
	'
	Friend ReadOnly Property CommandID As Integer
		Get
			Return _CommandID
		End Get
	End Property
	Friend ReadOnly Property TCommandInfo As ToolCommandInfo
		Get
			Return _TCommandInfo
		End Get
	End Property
	Friend Property Dialog As System.Windows.Forms.Form
		Get
			Return _Dialog
		End Get
		Set(value As System.Windows.Forms.Form)
			_Dialog = value
		End Set
	End Property
	Friend ReadOnly Property SEMouse As SolidEdgeFramework_VALRETIA.Mouse
		Get
			Return _SEMouse
		End Get
	End Property

	Public Property SETable As SE_Table
		Get
			Return _SETableObject
		End Get
		Set
			_SETableObject = Value
		End Set
	End Property
	Public Function StartCommand(ByVal TCInfo As ToolCommandInfo) As Boolean
		'Das Starten eines Kommandos ist bei jedem Kommando unterschiedlich
		_CommandID = TCInfo.CommandID
		_TCommandInfo = TCInfo
		' User options are read before the application check, so they are loaded even when the
		' start returns False.
		VALRETIATool.ToolOptions.ReadMyUserChanges()
		If VALRETIATool.SEApplication Is Nothing Then Return False
		IsDeactivated = False
		IsStarted = True
		If _TCommandInfo.DoDialog Then
			_SECommand = VALRETIATool.SEApplication.CreateCommand(SolidEdgeFramework_VALRETIA.SeCmdTypeConstants.seCmdTypeDialog)
			AddAllHandlers(TCommandInfo.DoDialog, _TCommandInfo.DoMouseEvents, _TCommandInfo.DoKeyboardEvents)
			_SECommand.Start()
		Else
			' Without a dialog, RunAndTerminate selects an SE-type command; every other case gets
			' a dialog-type command.
			If _TCommandInfo.RunAndTerminate Then
				_SECommand = VALRETIATool.SEApplication.CreateCommand(SolidEdgeFramework_VALRETIA.SeCmdTypeConstants.seCmdTypeSEType)
			Else
				_SECommand = VALRETIATool.SEApplication.CreateCommand(SolidEdgeFramework_VALRETIA.SeCmdTypeConstants.seCmdTypeDialog)
			End If
			AddAllHandlers(TCommandInfo.DoDialog, _TCommandInfo.DoMouseEvents, _TCommandInfo.DoKeyboardEvents)
			_SECommand.Start()
		End If
		Return True
	End Function

	Public Sub TerminateCommand()
		If _TCommandInfo.DoDialog Then
			If _TCommandInfo.DoDialog Then Dialog.Hide()
		End If
		_IsStarted = False
		VALRETIATool.ToolOptions.SaveMyUserChanges()
		' Setting Done hands the end of the command back to Solid Edge; user options are saved
		' here and again in Cmd_Terminate.
		_SECommand.Done = True
	End Sub
	Public Sub FormToTop(ByVal Hide As Boolean)
		'If the application is minimized hide the offset-Dialog
		If Not Dialog Is Nothing And _TCommandInfo.DialogFloating Then
			' The floating dialog is only toggled when the steps have not hidden it themselves and
			' the command is not deactivated.
			If Not _TCommandInfo.ToolSteps.FormHiddenBySteps And Not _IsDeactivated Then
				If Hide Then
					Dialog.Hide()
				Else
					Dialog.Show()
					' Switching TopMost on and then off brings the form to the front once without
					' keeping it above other windows.
					Dialog.TopMost = True
					Dialog.TopMost = False
				End If
			End If
		End If
	End Sub
	Private Sub Cmd_Activate()
		Try
			If _TCommandInfo.DoDialog Then
				' The first activation runs InitFunctionSteps and may end the command at once;
				' after a deactivation only ReactivateFunction runs, so the step state carries
				' over.
				If Not _IsDeactivated Then
					If _TCommandInfo.ToolSteps.InitFunctionSteps(Me) = CommandSteps.CommandStepsResult.AbortCommand Then
						_SECommand.Done = True
					Else
						If _TCommandInfo.DoDialog And Not Dialog Is Nothing Then
							Dialog.Show()
						End If
					End If
				Else
					_TCommandInfo.ToolSteps.ReactivateFunction()
				End If
			Else
				If _TCommandInfo.RunAndTerminate Then
					' For run-and-terminate commands, the result of InitFunctionSteps is ignored.
					_TCommandInfo.ToolSteps.InitFunctionSteps(Me)
				Else
					If Not _IsDeactivated Then
						If _TCommandInfo.ToolSteps.InitFunctionSteps(Me) = CommandSteps.CommandStepsResult.AbortCommand Then
							_SECommand.Done = True
						End If
					Else
						_TCommandInfo.ToolSteps.ReactivateFunction()
					End If
				End If
			End If
			' This line is skipped when an exception occurs, so a failed reactivation leaves the
			' command flagged as deactivated.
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
		' TerminateFunction runs outside the try and clears the steps' back reference before the
		' dialog, status bar and handlers are cleaned up with errors ignored.
		_TCommandInfo.ToolSteps.TerminateFunction()
		Try
			If _TCommandInfo.DoDialog Then
				If Not Dialog Is Nothing Then
					Dialog.Hide()
				End If
			End If
			ToolBase.SetStatusBar(VALRETIATool.SEApplication, "")
			RemoveAllHandlers(TCommandInfo.DoDialog, _TCommandInfo.DoMouseEvents, _TCommandInfo.DoKeyboardEvents)
		Catch ex As Exception

		End Try
		_SECommand = Nothing
		VALRETIATool.ToolOptions.SaveMyUserChanges()
		_IsDeactivated = False
		_IsStarted = False
	End Sub

	Private Sub Cmd_Idle(ByVal lCount As Integer, ByRef pbMore As Boolean)
		'Sub must be hold small
		If _IsDeactivated Then Exit Sub
		If VALRETIATool.SEApplication.WindowState = SolidEdgeConstants.WindowState.seWindowStateMinimized Then
			FormToTop(True)
		Else
			FormToTop(False)
		End If
	End Sub
	Private Sub Cmd_KeyPress(ByRef KeyAscii As Short)
		' An AbortCommand result from a key press ends the command, as from a click.
		If _TCommandInfo.ToolSteps.DoStepKeyPress(KeyAscii) = CommandSteps.CommandStepsResult.AbortCommand Then
			TerminateCommand()
		End If
	End Sub
	Private Sub Mouse_MouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal pWindowDispatch As Object, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object)
		If _TCommandInfo.ToolSteps.DoStepMouseClick(sButton, sShift, dX, dY, dZ, lKeyPointType, pGraphicDispatch) = CommandSteps.CommandStepsResult.AbortCommand Then
			TerminateCommand()
		End If
	End Sub
End Class
