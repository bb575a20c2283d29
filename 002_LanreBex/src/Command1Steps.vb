' Prepares the table properties command. It creates the dialog when the command info asks for one.
' Then, on a draft sheet, it fills TabAttributes from the attributes saved with the drawing or,
' when none are found, from a corrected copy of the global or user preset; that copy also replaces
' the user preset in ToolOptions. Unlike the refresh steps, it draws nothing and aborts on a sheet
' that is not allowed. TerminateFunction detaches, closes and disposes the dialog before it
' releases the table objects.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeConstants_VALRETIA

Friend Class Command1Steps
    Inherits CommandSteps

    ''' <summary>
    ''' Holds the attributes prepared in InitFunctionSteps; the code uses the field and the property
    ''' interchangeably.
    ''' </summary>
    Private _TabAttributes As TolTableProperties
    Friend Property TabAttributes As TolTableProperties
        Get
            Return _TabAttributes
        End Get
        
        Set(value As TolTableProperties)
            _TabAttributes = value
        End Set
    End Property
    
    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As ClsToolCommand) As CommandStepsResult
        Dim FuncStepsResult As CommandStepsResult = MyBase.InitFunctionSteps(TCInfo)

        ' The dialog is created before the base result is checked, so it exists even when the
        ' command stops right after. A failed construction is swallowed and leaves Dialog as it
        ' was.
        If TCInfo.TCommandInfo.DoDialog Then
            Try
                TCInfo.Dialog = New frmMain
            Catch ex As Exception
            End Try
        End If
        If FuncStepsResult <> CommandStepsResult.ContinueCommand Then Return FuncStepsResult

        If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            Dim PasTabProp As TolTableProperties
            Dim SaveLocation As TolTabelle.PasTabSaveLocation
            TolTabelle.InitObjects(TCInfo)
            If TolTabelle.IsSheetAllowedForPMTable() Then
                PasTabProp = TolTabelle.GetSavedPassTabAttributes(SaveLocation)
                If SaveLocation = TolTabelle.PasTabSaveLocation.NotFound Then
                    If VALRETIATool.ToolOptions.HasGlobalPrefs Then
                        TabAttributes = VALRETIATool.ToolOptions.GlobalTableAttributes.ShallowCopy
                    Else
                        TabAttributes = VALRETIATool.ToolOptions.UserTableAttributes.ShallowCopy
                    End If
                    TolTabelle.CorrectColWiths(TabAttributes, TCInfo.SETable.HeaderTexts)
                    TolTabelle.CorrectRowHeight(TabAttributes)
                    ' The corrected preset becomes the new user preset; nothing is saved to the
                    ' drawing in this path.
                    VALRETIATool.ToolOptions.UserTableAttributes = _TabAttributes.ShallowCopy
                Else
                    _TabAttributes = PasTabProp.ShallowCopy
                End If
            Else
                ' Unlike the refresh command, this ends the command.
                MsgBox("BG Sheet not allowed", vbOKOnly)
                Return CommandStepsResult.AbortCommand
            End If

        End If

        Return CommandStepsResult.ContinueCommand

    End Function
    Friend Overrides Sub TerminateFunction()
        _StatusText = ""
        SetStatusBar(VALRETIATool.SEApplication, _StatusText)
        DeactivateFunction()
        ' The form is detached from the host window, and the host gets two idle passes before the
        ' form is closed, disposed and dropped from the command.
        If CurrentCommand.TCommandInfo.DoDialog Then
            With CurrentCommand
                RemoveFormFromParent(.Dialog)
                VALRETIATool.SEApplication.DoIdle()
                VALRETIATool.SEApplication.DoIdle()
                CType(CurrentCommand.Dialog, frmMain).Close()
                CType(CurrentCommand.Dialog, frmMain).Dispose()
                CurrentCommand.Dialog = Nothing
            End With
        End If
        TolTabelle.ReleaseObjects()
        MyBase.TerminateFunction()
    End Sub
End Class
