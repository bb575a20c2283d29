' Describes one tool command: its id, its owning ClsToolCommands, the CommandSteps object that
' does the work, an optional dialog and the flags that ClsToolCommand reads when it creates the
' host command and routes events. ClsToolCommands passes the same entry to every start of its
' command, so values set here persist between runs.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
''' <summary> Class ToolCommandInfo
''' </summary>
Friend Class ToolCommandInfo
    '
    ' This class manages the information about all commands.

    '
    ' Private Variables
    '
    Dim _CommandID As Integer = 0
    Dim _Dialog As System.Windows.Forms.Form
    Dim _Parent As ClsToolCommands
    Dim _ToolSteps As CommandSteps
    ''' <summary>
    ''' The defaults describe a run-and-terminate command with no dialog and no mouse or keyboard
    ''' events.
    ''' </summary>
    Dim _RunAndTerminate As Boolean = True
    ''' <summary>
    ''' Passed, with the keyboard flag, to the handler setup in ClsToolCommand.
    ''' </summary>
    Dim _DoMouseEvents As Boolean = False
    Dim _DoKeyboardEvents As Boolean = False
    Dim _SEMouse As Mouse
    Dim _HasDialog As Boolean = False
    ''' <summary>
    ''' Only a floating dialog is hidden or raised by ClsToolCommand.FormToTop.
    ''' </summary>
    Dim _DialogFloating As Boolean = False
    '
    ' Constructor
    '
    Friend Sub New(ByVal id As Integer, ByVal parent As ClsToolCommands)
        _CommandID = id
        ' Parent gives ClsToolCommand access to the host application and the program options.
        _Parent = parent
    End Sub
    '
    ' Access to the Private Variables
    '
    Friend ReadOnly Property CommandID() As Integer
        Get
            CommandID = _CommandID
        End Get
    End Property
    '
    Friend ReadOnly Property Parent() As ClsToolCommands
        Get
            Parent = _Parent
        End Get
    End Property

    Friend Property ToolSteps() As CommandSteps
        Get
            ToolSteps = _ToolSteps
        End Get
        Set(Value As CommandSteps)
            _ToolSteps = Value
        End Set
    End Property

    Friend Property RunAndTerminate() As Boolean
        Get
            RunAndTerminate = _RunAndTerminate
        End Get
        Set(Value As Boolean)
            _RunAndTerminate = Value
        End Set
    End Property

    Friend Property DoMouseEvents() As Boolean
        Get
            DoMouseEvents = _DoMouseEvents
        End Get
        Set(Value As Boolean)
            _DoMouseEvents = Value
        End Set
    End Property

    Friend Property DoKeyboardEvents() As Boolean
        Get
            DoKeyboardEvents = _DoKeyboardEvents
        End Get
        Set(Value As Boolean)
            _DoKeyboardEvents = Value
        End Set
    End Property
    '
    Friend Property Dialog() As System.Windows.Forms.Form
        Get
            Dialog = _Dialog
        End Get
        Set(Value As System.Windows.Forms.Form)
            _Dialog = Value
            ' Assigning a dialog keeps HasDialog in step: a form sets it to True and Nothing sets
            ' it to False.
            _HasDialog = Not (_Dialog Is Nothing)
        End Set
    End Property

    Friend Property SEMouse() As Mouse
        Get
            SEMouse = _SEMouse
        End Get
        Set(Value As Mouse)
            _SEMouse = Value
        End Set
    End Property

    Friend Property HasDialog() As Boolean
        Get
            HasDialog = _HasDialog
        End Get
        Set(Value As Boolean)
            ' Set directly, this can differ from Dialog until Dialog is next assigned, and
            ' ClsToolCommand chooses the host command type from this flag, not from Dialog.
            _HasDialog = Value
        End Set
    End Property

    Friend Property DialogFloating() As Boolean
        Get
            DialogFloating = _DialogFloating
        End Get
        Set(Value As Boolean)
            _DialogFloating = Value
        End Set
    End Property

End Class
