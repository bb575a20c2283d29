' Stand-in for the CAD host's command objects and application extras (no code of the host):
' CreateCommand gives a command whose Start raises Activate (an SE-type command then ends at once)
' and whose Done raises Terminate; a running command raises Idle whenever the window message loop
' goes idle (System.Windows.Forms.Application.Idle). Global parameters are
' held per application (SetGlobalParameter, or the CADHOST_CLASSESFILE setting for the tolerance
' classes file); hWnd and WindowState describe the host window.
Imports System.Xml.Serialization

Namespace SolidEdgeFramework_VALRETIA

    Public Enum SeCmdTypeConstants
        seCmdTypeSEType = 1
        seCmdTypeDialog = 2
    End Enum

    Public Enum ApplicationGlobalConstants
        seApplicationGlobalHighlightColor = 1
        seApplicationGlobalToleranceClassesFile = 99
    End Enum

    Partial Public Class Application
        Private ReadOnly _GlobalParameters As New Dictionary(Of ApplicationGlobalConstants, Object)

        ''' <summary>Handle of the host's main window (0: none).</summary>
        Public Property hWnd As Integer
        Public Property WindowState As SolidEdgeConstants.WindowState = SolidEdgeConstants.WindowState.seWindowStateNormal

        Public Function CreateCommand(ByVal CmdFlags As SeCmdTypeConstants) As Command
            Return New Command(Me, CmdFlags)
        End Function

        ''' <summary>A value set before, else the setting of the tolerance classes file, else Nothing.</summary>
        Public Sub GetGlobalParameter(ByVal Parameter As ApplicationGlobalConstants, ByRef Value As Object)
            If _GlobalParameters.ContainsKey(Parameter) Then
                Value = _GlobalParameters(Parameter)
            ElseIf Parameter = ApplicationGlobalConstants.seApplicationGlobalToleranceClassesFile Then
                Value = If(System.Environment.GetEnvironmentVariable("CADHOST_CLASSESFILE"), "")
            End If
        End Sub

        Public Sub SetGlobalParameter(ByVal Parameter As ApplicationGlobalConstants, ByVal Value As Object)
            _GlobalParameters(Parameter) = Value
        End Sub
    End Class

    ''' <summary>A host command; the tool hooks its events before Start.</summary>
    Public Class Command
        Public Event Activate()
        Public Event Deactivate()
        Public Event Terminate()
        Public Event Idle(ByVal lCount As Integer, ByRef pbMore As Boolean)
        Public Event KeyPress(ByRef KeyAscii As Short)

        Private ReadOnly _App As Application
        Private _Done As Boolean
        Private _IdleCount As Integer
        Public ReadOnly Property CmdType As SeCmdTypeConstants
        Public ReadOnly Property Mouse As New Mouse

        Friend Sub New(ByVal App As Application, ByVal CmdType As SeCmdTypeConstants)
            _App = App
            Me.CmdType = CmdType
        End Sub

        ''' <summary>Raises Activate; an SE-type command is done right after it.</summary>
        Public Sub Start()
            AddHandler System.Windows.Forms.Application.Idle, AddressOf OnIdle
            RaiseEvent Activate()
            If CmdType = SeCmdTypeConstants.seCmdTypeSEType Then Done = True
        End Sub

        ''' <summary>Setting it the first time ends the command and raises Terminate.</summary>
        Public Property Done As Boolean
            Get
                Return _Done
            End Get
            Set(value As Boolean)
                If Not value OrElse _Done Then Return
                _Done = True
                RemoveHandler System.Windows.Forms.Application.Idle, AddressOf OnIdle
                RaiseEvent Terminate()
            End Set
        End Property

        ''' <summary>The host's window lost (False) or got back (True) the command's focus.</summary>
        Public Sub SetActive(ByVal Active As Boolean)
            If Active Then RaiseEvent Activate() Else RaiseEvent Deactivate()
        End Sub

        Public Sub PressKey(ByVal KeyAscii As Short)
            RaiseEvent KeyPress(KeyAscii)
        End Sub

        Private Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
            Dim more As Boolean
            _IdleCount += 1
            RaiseEvent Idle(_IdleCount, more)
        End Sub
    End Class

    ''' <summary>The mouse of a command; Click raises MouseClick as a click in the host window would.</summary>
    Public Class Mouse
        Public Event MouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double,
                                ByVal pWindowDispatch As Object, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object)

        Public Sub Click(ByVal sButton As Short, ByVal dX As Double, ByVal dY As Double, Optional ByVal Graphic As Object = Nothing)
            RaiseEvent MouseClick(sButton, 0, dX, dY, 0, Nothing, 0, Graphic)
        End Sub
    End Class

End Namespace

Namespace SolidEdgeConstants
    Public Enum WindowState
        seWindowStateNormal = 0
        seWindowStateMinimized = 1
        seWindowStateMaximized = 2
    End Enum
End Namespace
