''' <summary>
''' Table properties dialog of command 1: a property grid on the command's TabAttributes. OK loads
''' the second language's headers (the dialog stays open when that fails), saves the attributes on
''' the sheet, redraws the table and ends the command; Cancel only ends the command.
''' </summary>
Friend Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents PropGrid As New PropertyGrid
    Friend WithEvents LblInfo As New Label
    Friend WithEvents BtnOK As New Button
    Friend WithEvents BtnCancel As New Button

    ''' <summary>
    ''' Dialog position of this session, kept between the runs of the command.
    ''' </summary>
    Private Shared _FormLeft As Integer
    Private Shared _FormTop As Integer
    Private _TCmd As ClsToolCommand

    Public Sub New()
        Me.Size = New Size(360, 520)
        Me.StartPosition = FormStartPosition.Manual
        Me.ControlBox = False
        LblInfo.Dock = DockStyle.Top
        LblInfo.Height = 60
        PropGrid.Dock = DockStyle.Fill
        PropGrid.ToolbarVisible = False
        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        Buttons.Controls.Add(BtnCancel)
        Buttons.Controls.Add(BtnOK)
        Me.Controls.Add(PropGrid)
        Me.Controls.Add(LblInfo)
        Me.Controls.Add(Buttons)
        Me.AcceptButton = BtnOK
        Me.CancelButton = BtnCancel
    End Sub

    ''' <summary>
    ''' Takes the running command's attributes and texts and places the dialog.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _TCmd = VALRETIATool.MyCommands.CurrentCommand
        With VALRETIATool.ToolNls
            Me.Text = .GetNLString("FormMain.Title")
            BtnOK.Text = .GetNLString("FormMain.ButtonOK")
            BtnCancel.Text = .GetNLString("FormMain.ButtonCancel")
        End With
        PropGrid.SelectedObject = CType(_TCmd.TCommandInfo.ToolSteps, Command1Steps).TabAttributes
        LblInfo.Text = TolTabelle.GetDraftInfo(_TCmd)
        SetFormMode(Me, VALRETIATool.SEApplication, False, _TCmd.TCommandInfo.DialogFloating, _FormLeft, _FormTop)
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        Dim TabAttributes As TolTableProperties = CType(_TCmd.TCommandInfo.ToolSteps, Command1Steps).TabAttributes
        If Not TabAttributes.UpdateSecondLanguage(TabAttributes.SecondLanguage) Then Exit Sub
        GetCurrentLocation(Me, _TCmd.TCommandInfo.DialogFloating, _FormLeft, _FormTop)
        TolTabelle.SavePassTabAttributes(TabAttributes, False)
        TolTabelle.PasTab_Zeichnen(_TCmd, TabAttributes, Nothing)
        VALRETIATool.MyCommands.TerminateCommand()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        GetCurrentLocation(Me, _TCmd.TCommandInfo.DialogFloating, _FormLeft, _FormTop)
        VALRETIATool.MyCommands.TerminateCommand()
    End Sub
End Class
