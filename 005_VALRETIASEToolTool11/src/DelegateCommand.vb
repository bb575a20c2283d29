' Adapts an execute delegate and an optional can-execute predicate to the WPF ICommand interface,
' so a view model can expose its own methods as bindable commands. CanExecute falls back to true
' when no predicate was supplied, and CanExecuteChanged fires only when the owner calls
' RaiseCanExecuteChanged.
Imports System.Windows.Input

Public Class DelegateCommand
	Implements ICommand

	Private ReadOnly _canExecute As Predicate(Of Object)
	Private ReadOnly _execute As Action(Of Object)

	Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

	Public Sub New(ByVal execute As Action(Of Object))
		' Passing Nothing for the predicate makes every CanExecute call return True.
		Me.New(execute, Nothing)
	End Sub

	Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
		'######################################################################################################
		'Purpose: Constructor
		'
		'######################################################################################################
		_execute = execute
		_canExecute = canExecute
	End Sub

	''' <summary>
	''' OrElse short-circuits, so a missing predicate is never invoked and the parameter is passed
	''' unchanged to a present one.
	''' </summary>
	Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
		'######################################################################################################
		'Purpose: Predicate to return if the command is executable. If it is null it is always executable
		'
		'######################################################################################################
		Return _canExecute Is Nothing OrElse _canExecute.Invoke(parameter)
	End Function

	''' <summary>
	''' Execute does not consult CanExecute; the delegate runs whenever this is called.
	''' </summary>
	Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
		'######################################################################################################
		'Purpose: Execute delegate
		'
		'######################################################################################################
		_execute(parameter)
	End Sub

	''' <summary>
	''' Nothing inside this class calls this, so the owner must call it whenever the predicate's
	''' answer may have changed.
	''' </summary>
	Public Sub RaiseCanExecuteChanged()
		'######################################################################################################
		'Purpose: Raises event if CanExecute has changed
		'
		'######################################################################################################
		RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
	End Sub

End Class
