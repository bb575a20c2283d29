Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA

''' <summary>
''' Collection from the 3D model (runs and terminates, no dialog): the default symbol and the
''' placeholder symbols are read from the linked model's file properties named in the global
''' options, then the note is drawn on the active sheet.
''' </summary>
Friend Class Command0Steps
    Inherits CommandSteps

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As ToolCommandInfo) As CommandStepsResult
        Dim FuncStepsResult As CommandStepsResult = MyBase.InitFunctionSteps(TCInfo)
        If FuncStepsResult <> CommandStepsResult.ContinueCommand Then Return FuncStepsResult

        Dim UngekennzOberflaechen As String = ""
        Dim PlaceholderSymbols As New List(Of String)
        Dim ErrorMessage As String = ""
        Dim DefaultSymbol As New SurfFinishSymb

        With TCInfo.Parent
            If .SEApplication.ActiveDocumentType = DocumentTypeConstants.igDraftDocument Then
                Dim oDraft As DraftDocument = .SEApplication.ActiveDocument
                Dim GConfig As ToolGlobalProperties = .Options.GlobalConfig

                If getPartInfos(oDraft, .NLS, GConfig.AllowAssemblyDrawings, GConfig.PropertyNameForDefaultSymbol,
                                GConfig.PropertyNameForPlaceholders, UngekennzOberflaechen, PlaceholderSymbols, ErrorMessage) Then
                    DefaultSymbol.GetSymbolFromString(UngekennzOberflaechen)
                    DrawSymbolsOnActiveSheet(oDraft, DefaultSymbol, PlaceholderSymbols)
                ElseIf GConfig.DataSourceStopAtModelError Then
                    ' The model gives nothing: stop with the reason and draw nothing.
                    If ErrorMessage <> "" Then MsgBox(ErrorMessage, MsgBoxStyle.Exclamation, MY_NAME)
                    FuncStepsResult = CommandStepsResult.AbortCommand
                Else
                    DrawSymbolsOnActiveSheet(oDraft, DefaultSymbol, PlaceholderSymbols)
                End If
            End If
        End With

        Return FuncStepsResult
    End Function

End Class
