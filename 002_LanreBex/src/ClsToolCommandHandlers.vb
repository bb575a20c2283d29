Partial Friend Class ClsToolCommand
	''' <summary>
	''' Hooks the host command's events to this command's handlers: Activate, Deactivate,
	''' Terminate and Idle always, key presses and mouse clicks only when asked.
	''' </summary>
	Private Sub AddAllHandlers(ByVal DoDialog As Boolean, ByVal DoMouseEvents As Boolean, ByVal DoKeyboardEvents As Boolean)
		AddHandler _SECommand.Activate, AddressOf Cmd_Activate
		AddHandler _SECommand.Deactivate, AddressOf Cmd_Deactivate
		AddHandler _SECommand.Terminate, AddressOf Cmd_Terminate
		AddHandler _SECommand.Idle, AddressOf Cmd_Idle
		If DoKeyboardEvents Then AddHandler _SECommand.KeyPress, AddressOf Cmd_KeyPress
		If DoMouseEvents Then
			_SEMouse = _SECommand.Mouse
			AddHandler _SEMouse.MouseClick, AddressOf Mouse_MouseClick
		End If
	End Sub

	''' <summary>
	''' Unhooks what AddAllHandlers hooked, with the same flags.
	''' </summary>
	Private Sub RemoveAllHandlers(ByVal DoDialog As Boolean, ByVal DoMouseEvents As Boolean, ByVal DoKeyboardEvents As Boolean)
		RemoveHandler _SECommand.Activate, AddressOf Cmd_Activate
		RemoveHandler _SECommand.Deactivate, AddressOf Cmd_Deactivate
		RemoveHandler _SECommand.Terminate, AddressOf Cmd_Terminate
		RemoveHandler _SECommand.Idle, AddressOf Cmd_Idle
		If DoKeyboardEvents Then RemoveHandler _SECommand.KeyPress, AddressOf Cmd_KeyPress
		If DoMouseEvents And Not _SEMouse Is Nothing Then
			RemoveHandler _SEMouse.MouseClick, AddressOf Mouse_MouseClick
			_SEMouse = Nothing
		End If
	End Sub
End Class
