' Draws the table on the active draft sheet in a single pass. It first lets the base steps decide.
' It then uses the table attributes saved with the drawing. If none are found, it fits a copy of
' the global or user preset to the header texts and row height, and saves that copy before
' drawing. TerminateFunction clears the status bar and releases the table objects that
' InitFunctionSteps set up.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeConstants_VALRETIA


Friend Class Command0Steps
    Inherits CommandSteps

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As ClsToolCommand) As CommandStepsResult
        Dim FuncStepsResult As CommandStepsResult = MyBase.InitFunctionSteps(TCInfo)
        ' Any base result other than ContinueCommand is passed on unchanged.
        If FuncStepsResult <> CommandStepsResult.ContinueCommand Then Return FuncStepsResult

        ' For any other document type nothing is drawn, and the command still continues.
        If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            Dim SaveLocation As TolTabelle.PasTabSaveLocation
            Dim PasTabProp As TolTableProperties
            Dim myNewTabProp As TolTableProperties
            ' InitObjects has to run before the sheet check and the attribute calls;
            ' TerminateFunction undoes it with ReleaseObjects.
            TolTabelle.InitObjects(TCInfo)
            If TolTabelle.IsSheetAllowedForPMTable() Then
                PasTabProp = TolTabelle.GetSavedPassTabAttributes(SaveLocation)
                If SaveLocation = TolTabelle.PasTabSaveLocation.NotFound Then
                    ' Global preferences take precedence over the user preset when they are
                    ' present.
                    If VALRETIATool.ToolOptions.HasGlobalPrefs Then
                        myNewTabProp = VALRETIATool.ToolOptions.GlobalTableAttributes.ShallowCopy
                    Else
                        myNewTabProp = VALRETIATool.ToolOptions.UserTableAttributes.ShallowCopy
                    End If
                    TolTabelle.CorrectColWiths(myNewTabProp, TCInfo.SETable.HeaderTexts)
                    TolTabelle.CorrectRowHeight(myNewTabProp)
                    TolTabelle.SavePassTabAttributes(myNewTabProp, False)
                Else
                    myNewTabProp = PasTabProp.ShallowCopy
                End If
                TolTabelle.PasTab_Zeichnen(TCInfo, myNewTabProp, Nothing)
            End If
            _StatusText = ""
            SetStatusBar(VALRETIATool.SEApplication, _StatusText)
        End If
        ' A sheet that is not allowed also ends here with ContinueCommand, while the properties
        ' command aborts in that case.
        Return CommandStepsResult.ContinueCommand

    End Function

    Friend Overrides Sub TerminateFunction()
        _StatusText = ""
        SetStatusBar(VALRETIATool.SEApplication, _StatusText)
        DeactivateFunction()
        TolTabelle.ReleaseObjects()
        MyBase.TerminateFunction()
    End Sub
End Class
