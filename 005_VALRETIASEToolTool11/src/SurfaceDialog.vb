' Collects a surface-finish symbol choice for the active Solid Edge draft and ends the running
' command. On load the form sets localized captions, positions itself through SetFormMode and,
' only when a draft is active, binds the embedded WPF control to a LocalWPFOptions built from the
' global config, the NLS strings and the active sheet. Each time the form is shown, those options
' are refreshed from the current sheet. OK builds the symbol from the combo boxes, saves the
' options back to the sheet and moves the command to its drawing step. Abort moves it to idle.
' MyTCommandInfo must be assigned before the form loads, because every handler reaches through it.
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports SolidEdgeConstants_VALRETIA



Partial Class SurfaceDialog

    ''' <summary>
    ''' Starts as an empty symbol and is replaced by a new instance each time OK runs
    ''' GetStartSymbol.
    ''' </summary>
    Private _symbol As New SurfFinishSymb
    Private _MyTCommandInfo As ToolCommandInfo

#Region " Constructors -------------------------------------------------------------------"

    Public Sub New()
        Me.InitializeComponent()
    End Sub

#End Region
#Region " Framework -------------------------------------------------------------------"

    ''' <summary>
    ''' Supplies the application, NLS strings, options and step tracker used by every handler, so it
    ''' must be set before Load fires.
    ''' </summary>
    Friend Property MyTCommandInfo() As ToolCommandInfo
        Get
            Return Me._MyTCommandInfo
        End Get
        Set(value As ToolCommandInfo)
            Me._MyTCommandInfo = value
        End Set
    End Property

#End Region

#Region " Property Properties -------------------------------------------------------------------"
    ''' <summary>
    ''' Returns whatever GetStartSymbol last built, or the initial empty symbol if OK was never
    ''' pressed.
    ''' </summary>
    Friend ReadOnly Property Symbol As SurfFinishSymb
        Get
            Return Me._symbol
        End Get
    End Property

#End Region
#Region " Private Procedures  -------------------------------------------------------------------"

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The caption is chosen in order of priority: a non-empty dialog header, then the command
        ' text, then the literal fallback when both NLS lookups return empty strings.
        Me.Text = Me.MyTCommandInfo.Parent.NLS.GetNLString("Cmd3.CmdText", 0)
        If Not Me.Text.Length > 0 Then
            Me.Text = "Symbol Collection"
        End If
        Dim Header As String = Me.MyTCommandInfo.Parent.NLS.GetNLString("SurfaceDialog.DlgHeader", 0)
        If Header.Length > 0 Then Me.Text = Header
        btnOK.Text = Me.MyTCommandInfo.Parent.NLS.GetNLString("SurfaceDialog.BtnOK", 0)
        BtnAbort.Text = Me.MyTCommandInfo.Parent.NLS.GetNLString("SurfaceDialog.BtnAbort", 0)

        With Me.MyTCommandInfo.Parent
            Call SetFormMode(Me, .SEApplication, False, Me.MyTCommandInfo.DialogFloating, .Options.PrivateConfig.Form1Left, .Options.PrivateConfig.Form1Top)
        End With

        Dim objDraftDoc As SolidEdgeDraft_VALRETIA.DraftDocument = Nothing
        Dim objSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing

        ' For any other document type the control's DataContext stays Nothing. The VisibleChanged
        ' handler checks for this before using it.
        If Me.MyTCommandInfo.Parent.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then

            objDraftDoc = Me.MyTCommandInfo.Parent.SEApplication.ActiveDocument
            objSheet = objDraftDoc.ActiveSheet
            Me.UcSurface1.DataContext = New LocalWPFOptions(VALRETIATool.ToolOptions.GlobalConfig, Me.MyTCommandInfo.Parent.NLS, objSheet)
        End If

        ReleaseCOM(objSheet)
        ReleaseCOM(objDraftDoc)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim objSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
        Dim objDraftDoc As SolidEdgeDraft_VALRETIA.DraftDocument = Nothing
        ' The result is set before the form is hidden, so a caller reading DialogResult sees OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Dim opts As LocalWPFOptions = CType(Me.UcSurface1.DataContext, LocalWPFOptions)

        ' The symbol is built before the sheet save. Any exception from the save is caught and
        ' ignored, so the command still proceeds to the drawing step.
        Me.GetStartSymbol()
        Try
            objDraftDoc = Me.MyTCommandInfo.Parent.SEApplication.ActiveDocument
            objSheet = objDraftDoc.ActiveSheet
            opts.SaveDataToSheet(objSheet)
        Catch ex As Exception

        Finally
            ReleaseCOM(objSheet)
            ReleaseCOM(objDraftDoc)
        End Try

        Me.Hide()
        ' The step is advanced before TerminateCommand runs, so the drawing step is what is
        ' recorded when the command ends.
        Me.MyTCommandInfo.ToolSteps.SetStep(Command1Steps.STEP_DRAW, "")
        Me.MyTCommandInfo.Parent.TerminateCommand()
    End Sub

    Private Sub BtnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAbort.Click
        Me.DialogResult = Windows.Forms.DialogResult.Abort
        Me.Hide()
        ' Abort resets the step to idle instead of advancing to drawing, then ends the command the
        ' same way OK does.
        Me.MyTCommandInfo.ToolSteps.SetStep(CommandSteps.CommandStepStates.STEP_Idle, "")
        Me.MyTCommandInfo.Parent.TerminateCommand()
    End Sub

    Private Sub SurfaceDialog_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        With Me.MyTCommandInfo
            ' Passes the floating flag and the private config's left and top values to
            ' GetCurrentLocation before the command is ended.
            Call GetCurrentLocation(Me, .DialogFloating, .Parent.Options.PrivateConfig.Form1Left, .Parent.Options.PrivateConfig.Form1Top)
            Me.MyTCommandInfo.Parent.TerminateCommand()
        End With
    End Sub

    Private Sub SurfaceDialog_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            If Me.MyTCommandInfo.DoMouseEvents Then
            End If

            Dim objDraftDoc As SolidEdgeDraft_VALRETIA.DraftDocument = Nothing
            Dim objSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
            If Me.MyTCommandInfo.Parent.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
                objDraftDoc = Me.MyTCommandInfo.Parent.SEApplication.ActiveDocument
                objSheet = objDraftDoc.ActiveSheet
                If Not Me.UcSurface1.DataContext Is Nothing Then
                    Dim opts As LocalWPFOptions = CType(Me.UcSurface1.DataContext, LocalWPFOptions)

                    ' Re-reads the global config and the active sheet on every show, so the
                    ' control reflects a sheet that may have changed since the form was loaded.
                    opts.Update(VALRETIATool.ToolOptions.GlobalConfig, objSheet)
                End If
                ReleaseCOM(objSheet)
                ReleaseCOM(objDraftDoc)
            End If
        Else
            With Me.MyTCommandInfo
                ' Hiding records the position the same way closing does, because OK and Abort hide
                ' the form instead of closing it.
                Call GetCurrentLocation(Me, .DialogFloating, .Parent.Options.PrivateConfig.Form1Left, .Parent.Options.PrivateConfig.Form1Top)
            End With
        End If
    End Sub

    ''' <summary>
    ''' A selected combo item takes precedence over typed text. Each "/" becomes a carriage return,
    ''' so "Ra 3.2/Rz 25" is placed on two lines.
    ''' </summary>
    Private Function GetStartSymbol()
        _symbol = New SurfFinishSymb

        If Me.UcSurface1.comboSurfaceRoughness.SelectedItem IsNot Nothing Then
            _symbol.SamplingLength = Me.UcSurface1.comboSurfaceRoughness.SelectedItem.Replace("/", vbCr)
        End If

        ' This falls back to free-typed text only when nothing usable was selected.
        If (String.IsNullOrEmpty(_symbol.SamplingLength) And Not String.IsNullOrEmpty(Me.UcSurface1.comboSurfaceRoughness.Text)) Then
            _symbol.SamplingLength = Me.UcSurface1.comboSurfaceRoughness.Text.Replace("/", vbCr)
        End If

        If Me.UcSurface1.comboProductionMethod.SelectedItem IsNot Nothing Then
            _symbol.ProductionMethod = Me.UcSurface1.comboProductionMethod.SelectedItem.Replace("/", vbCr)
        End If

        If (String.IsNullOrEmpty(_symbol.ProductionMethod) And Not String.IsNullOrEmpty(Me.UcSurface1.comboProductionMethod.Text)) Then
            _symbol.ProductionMethod = Me.UcSurface1.comboProductionMethod.Text.Replace("/", vbCr)
        End If

        ' True when either text field is non-empty. It decides whether the "WithoutBar" variant of
        ' the chosen symbol family is used.
        Dim HasText As Boolean = Not String.IsNullOrEmpty(_symbol.SamplingLength) Or Not String.IsNullOrEmpty(_symbol.ProductionMethod)

        ' Index 0, 1 and 2 map to the Sub, NoMachining and Each families. For example, index 1
        ' with "Ra 6.3" yields NoMachiningWithoutBarSchematic. Any other index, such as -1 when
        ' nothing is selected, leaves SurfaceFinishSymbol at its SurfFinishSymb default.
        Select Case Me.UcSurface1.comboSymbol.SelectedIndex
            Case 0
                If HasText Then
                    _symbol.SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.igDimSurfTextureSubWithoutBarSchematic
                Else
                    _symbol.SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.igDimSurfTextureSubSchematic
                End If
            Case 1
                If HasText Then
                    _symbol.SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.igDimSurfTextureNoMachiningWithoutBarSchematic
                Else
                    _symbol.SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.igDimSurfTextureNoMachiningSchematic
                End If
            Case 2
                If HasText Then
                    _symbol.SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.igDimSurfTextureEachWithoutBarSchematic
                Else
                    _symbol.SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.igDimSurfTextureEachSchematic
                End If
        End Select

        Return _symbol
    End Function

#End Region
End Class
