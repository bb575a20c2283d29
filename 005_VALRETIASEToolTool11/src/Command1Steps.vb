Imports SolidEdgeDraft_VALRETIA

''' <summary>
''' Interactive collection: the dialog asks for the default symbol. Its OK sets step 2, which
''' draws the note with the dialog's Symbol and the placeholder definitions of the global options;
''' Abort sets step 0.
''' </summary>
Friend Class Command1Steps
    Inherits CommandSteps

    Friend Const STEP_DRAW As Integer = 2

    Public Sub New()
        MaxStep = STEP_DRAW
    End Sub

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As ToolCommandInfo) As CommandStepsResult
        ' Every start begins idle; the dialog is shown by the command when this continues.
        SetStep(CommandStepStates.STEP_Idle, "")
        Return MyBase.InitFunctionSteps(TCInfo)
    End Function

    Friend Overrides Function SetStep(ByVal NewStep As Integer, ByVal AddStatusMessage As String) As CommandStepsResult
        SetStep = MyBase.SetStep(NewStep, AddStatusMessage)
        If CommandStep = STEP_DRAW Then
            Try
                Dim oDraft As DraftDocument = TCommandInfo.Parent.SEApplication.ActiveDocument
                DrawSymbolsOnActiveSheet(oDraft, DialogSymbol(), TCommandInfo.Parent.Options.GlobalConfig.ListPlaceholderDefinitions)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' The symbol the dialog built on OK. Kept apart so that only drawing needs the dialog's type
    ''' (a Windows Forms form hosting WPF).
    ''' </summary>
    Private Function DialogSymbol() As SurfFinishSymb
        Return CType(TCommandInfo.Dialog, SurfaceDialog).Symbol
    End Function

End Class
