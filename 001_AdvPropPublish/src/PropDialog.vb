' Builds and runs a property-entry dialog for the open Solid Edge document from the field list in
' SE_AskProperties.aPropFields, with one table row per field holding a label and an input control.
' Load builds the layout once through InitForm, then FillFormValues loads each field from the
' current properties, defaults or model values. OK writes the values back through
' UpdatePropListFromForm and closes only when every required field is filled. The material combo
' box, the table context menu and the filename button each add their own path through
' SE_AskProperties and SE_PropMapping. Field idx always sits in column 1 of row idx, and the other
' methods rely on that to find its control.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.Marshal
Imports SolidEdgeFramework_VALRETIA
Imports System.Reflection
Imports System.Security
Imports System.Collections.Generic
Imports System.Drawing
Imports AMS.Profile

Public Class PropDialog
    ''' <summary>
    ''' Guards InitForm so that the controls and row styles are built only once per instance, even
    ''' if Load fires again.
    ''' </summary>
    Private IsFormInialized As Boolean = False
    ''' <summary>
    ''' MandColor and StdColor are parsed in InitForm and used as the background of enabled required
    ''' and optional fields.
    ''' </summary>
    Private MandColor As Color = Nothing
    Private StdColor As Color = Nothing
    Private CboMaterialList As ComboBox
    Private CboMaterial As ComboBox
    Private MaterialButton As Button
    ''' <summary>
    ''' Used only in CboMaterial_DrawItem to draw material entries.
    ''' </summary>
    Private myFont As New Font("Arial", 10, FontStyle.Regular)
    ''' <summary>The width options are in twips.</summary>
    Private Const TWIPS_PER_PIXEL As Integer = 15

    ''' <summary>
    ''' Filled by FillMaterialTableNames and indexed by SE_AskProperties.MatTablesCurrentIndex for
    ''' the tooltip and the material lookup.
    ''' </summary>
    Private MatTableNames As List(Of String) = Nothing
    ''' <summary>
    ''' Passed to SE_AskProperties when material tables and names are read, separately from g_SEApp,
    ''' which the timeouts use.
    ''' </summary>
    Property SEAppl As SolidEdgeFramework_VALRETIA.Application

    ''' <summary>
    ''' Saves the dialog position to the user options and sets the OLE timeouts back to the lower
    ''' value that Load raised.
    ''' </summary>
    Private Sub PropDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim left As Integer
        Dim top As Integer
        Dim timeout As Object

        DialogPosition.GetCurrentLocation(Me, True, left, top)
        g_Options.SetOption("Dialog\FormTop", top)
        g_Options.SetOption("Dialog\FormLeft", left)
        g_Options.SaveUserChanges()
        timeout = 10000
        g_SEApp.SetOLERequestPendingTimeout(timeout)
        g_SEApp.SetOLEServerBusyTimeout(timeout)
    End Sub

    ''' <summary>
    ''' Keeps the dialog on top and raises the OLE timeouts for as long as it is open, ignoring any
    ''' failure. It then restores the saved position and refills the field values on every load.
    ''' </summary>
    Private Sub PropDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim left As Integer
        Dim top As Integer
        Dim timeout As Object
        g_Logging.IndentLog()
        g_Logging.WriteLog("DIAL", 3, "Form load begin")
        Me.TopMost = True
        If g_SEApp IsNot Nothing Then
            Try
                timeout = 600000
                g_SEApp.SetOLERequestPendingTimeout(timeout)
                g_SEApp.SetOLEServerBusyTimeout(timeout)
            Catch ex As Exception
            End Try
        End If

        If Not IsFormInialized Then
            InitForm()
            IsFormInialized = True
        End If
        ' A missing or unreadable saved position is ignored, and the form keeps its default
        ' placement.
        Try
            top = g_Options.GetOption("Dialog\FormTop")
            left = g_Options.GetOption("Dialog\FormLeft")
            DialogPosition.SetFormMode(Me, g_SEApp, False, True, left, top)
        Catch ex As Exception
        End Try
        FillFormValues()

        g_Logging.WriteLog("DIAL", 3, "Form load end")
        g_Logging.UnindentLog()
    End Sub

    Private Sub PropDialog_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        g_Logging.WriteLog("DIAL", 3, "Form Activated")
    End Sub

    ''' <summary>
    ''' Gives focus to the first focusable control in the input column, so a disabled first field is
    ''' skipped.
    ''' </summary>
    Private Sub PropDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim row As Integer
        Dim ctl As Control
        Me.Focus()
        g_Logging.WriteLog("DIAL", 3, "Form shown")
        For row = 0 To InnerTableLayout.RowCount - 1
            ctl = InnerTableLayout.GetControlFromPosition(1, row)
            If ctl IsNot Nothing AndAlso ctl.CanFocus Then
                ctl.Focus()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the dialog layout from the dialog settings and the field list, giving each field a
    ''' label in column 0 and an input control in column 1.
    ''' </summary>
    Private Sub InitForm()
        Dim pos As TableLayoutPanelCellPosition
        Dim fieldControl As Control
        Dim row As Integer
        Dim lbl As Label
        Dim txt As TextBox
        Dim rowHeight As Integer
        g_Logging.IndentLog()
        g_Logging.WriteLog("DIAL", 3, "InitForm")
        ' A value starting with "&H" is read as a hex number by CInt, and all others are taken as
        ' color names. Masking to 24 bits and adding &HFF000000 makes the color opaque; for
        ' example, "&H0000FF" gives 255, then -16776961, which is opaque with blue 255.
        If SE_AskProperties.DialogData.MandColor.StartsWith("&H") Then
            MandColor = Color.FromArgb((CInt(SE_AskProperties.DialogData.MandColor) And &HFFFFFF) + &HFF000000)
        Else
            MandColor = Color.FromName(SE_AskProperties.DialogData.MandColor)
        End If

        If SE_AskProperties.DialogData.StdColor.StartsWith("&H") Then
            StdColor = Color.FromArgb((CInt(SE_AskProperties.DialogData.StdColor) And &HFFFFFF) + &HFF000000)
        Else
            StdColor = Color.FromName(SE_AskProperties.DialogData.StdColor)
        End If


        BtnGetFromFilename.Visible = False

        Me.Text = g_NLS.GetNLString("PropertyDialog.Title")
        ' Example: field widths 1400 and 3600 twips give a form width of 333 + 70 = 403 pixels.
        Me.Width = (SE_AskProperties.DialogData.nFieldWidth1 + SE_AskProperties.DialogData.nFieldWidth2) \ TWIPS_PER_PIXEL + 70

        BtnOK.Text = g_NLS.GetNLString("PropertyDialog.CommandOK")
        BtnCancel.Text = g_NLS.GetNLString("PropertyDialog.CommandCancel")
        BtnFrom3D.Text = g_NLS.GetNLString("PropertyDialog.CommandFrom3D")
        ToolTip1.SetToolTip(BtnFrom3D, g_NLS.GetNLString("PropertyDialog.CmdGetFrom3D_TTip"))
        ToolTip1.SetToolTip(BtnGetFromFilename, g_NLS.GetNLString("PropertyDialog.CmdGetFromFilename_TTip"))

        ' One row per field plus one spare row at the bottom.
        InnerTableLayout.RowCount = SE_AskProperties.aPropFields.Length + 1
        InnerTableLayout.ColumnCount = 3

        InnerTableLayout.ColumnStyles(0).SizeType = SizeType.Absolute
        ' Twips are turned into pixels with floating division, so a width of 1400 twips gives a
        ' column of about 93.3 pixels.
        InnerTableLayout.ColumnStyles(0).Width = SE_AskProperties.DialogData.nFieldWidth1 / TWIPS_PER_PIXEL

        InnerTableLayout.ColumnStyles(1).SizeType = SizeType.Absolute
        InnerTableLayout.ColumnStyles(1).Width = SE_AskProperties.DialogData.nFieldWidth2 / TWIPS_PER_PIXEL

        row = 0
        pos = New TableLayoutPanelCellPosition()

        ' Row height starts at the button height plus 2 and only grows when a taller text box is
        ' created. For example, a button 23 high gives 25, and a text box 20 high leaves it at 25.
        rowHeight = BtnGetFromFilename.Height + 2

        For idx As Integer = 0 To SE_AskProperties.aPropFields.Length - 1
            lbl = New Label
            lbl.Text = SE_AskProperties.aPropFields(idx).DisplayName
            ' The material field reuses one combo box with owner drawing, so that items starting
            ' with "--" can be drawn differently. The material-table label moves into column 2 of
            ' this row.
            If SE_AskProperties.aPropFields(idx).bIsMaterial Then
                pos.Row = row
                pos.Column = 2
                InnerTableLayout.SetCellPosition(LblMatTabs, pos)
                If CboMaterial Is Nothing Then
                    CboMaterial = New ComboBox
                    CboMaterial.DrawMode = DrawMode.OwnerDrawFixed
                    AddHandler CboMaterial.SelectedIndexChanged, AddressOf CboMaterial_SelectedIndexChanged
                    AddHandler CboMaterial.DrawItem, AddressOf CboMaterial_DrawItem

                End If
                ' In drafts and assemblies the combo box is still placed but cleared and disabled;
                ' FillFormValues sets its final state.
                If Not (SE_AskProperties.DialogData.bIsDraft Or SE_AskProperties.DialogData.bIsASM) Then
                    fieldControl = CboMaterial
                    CboMaterial.Enabled = True
                    LblMatTabs.Enabled = True
                Else
                    fieldControl = CboMaterial
                    CboMaterial.Text = ""
                    CboMaterial.Enabled = False
                    LblMatTabs.Enabled = False
                End If
            Else
                txt = New TextBox
                fieldControl = txt
                If rowHeight < txt.Height Then
                    rowHeight = txt.Height
                End If
            End If
            ' Tab order follows row order, starting at 10.
            fieldControl.TabIndex = 10 + row
            ' Row styles that are not there yet are added, and existing ones are set to an
            ' absolute height.
            If row >= InnerTableLayout.RowStyles.Count Then
                If row < InnerTableLayout.RowCount - 1 Then
                    InnerTableLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
                Else
                    InnerTableLayout.RowStyles.Add(New RowStyle(SizeType.Percent))
                End If
            Else
                InnerTableLayout.RowStyles(row).Height = rowHeight
                InnerTableLayout.RowStyles(row).SizeType = SizeType.Absolute
            End If

            InnerTableLayout.Controls.Add(lbl, 0, row)
            InnerTableLayout.Controls.Add(fieldControl, 1, row)
            lbl.Dock = DockStyle.Fill
            lbl.TextAlign = ContentAlignment.MiddleLeft
            fieldControl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            ' The filename button moves to column 2 of a field connected to the filename. If
            ' several fields have that flag, the last one keeps the button. Its row is later read
            ' back in BtnGetFromFilename_Click.
            If SE_AskProperties.aPropFields(idx).bFilenameConnect Then
                pos.Row = row
                pos.Column = 2
                InnerTableLayout.SetCellPosition(BtnGetFromFilename, pos)
                BtnGetFromFilename.Visible = True
            End If
            row += 1
        Next

        ' The height is added up from the outer layout rows and one row-plus-padding height per
        ' inner row, and that size becomes the minimum size.
        Me.Height = TableLayoutPanel1.RowStyles(1).Height + TableLayoutPanel1.RowStyles(2).Height + TableLayoutPanel1.RowStyles(2).Height + (InnerTableLayout.RowCount + 1) * (InnerTableLayout.RowStyles(0).Height + InnerTableLayout.Padding.Top + InnerTableLayout.Padding.Bottom)

        Me.MinimumSize = New Size(Me.Width, Me.Height)
        g_Logging.WriteLog("DIAL", 3, "Init Form done")
        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Sets each field's enabled state, color and value for the current document type, and sets up
    ''' the material controls. It then shows the file and user information and focuses the first
    ''' enabled field.
    ''' </summary>
    Private Sub FillFormValues()
        Dim fieldControl As Control
        Dim firstenabled As Integer

        BtnFrom3D.Visible = SE_AskProperties.DialogData.bIsDraft
        BtnFrom3D.Enabled = SE_AskProperties.DialogData.HasDrawingView
        firstenabled = -1

        For idx As Integer = 0 To SE_AskProperties.aPropFields.Length - 1
            With SE_AskProperties.aPropFields(idx)
                fieldControl = InnerTableLayout.GetControlFromPosition(1, idx)
                ' Fields marked bNoAsm are disabled in assemblies and fields marked bNoDft in
                ' drafts. Disabled fields take the form's background color, and enabled ones show
                ' whether they are required.
                If (.bNoAsm And SE_AskProperties.DialogData.bIsASM) Then
                    fieldControl.Enabled = False
                    fieldControl.BackColor = Me.BackColor
                ElseIf (.bNoDft And SE_AskProperties.DialogData.bIsDraft) Then
                    fieldControl.Enabled = False
                    fieldControl.BackColor = Me.BackColor
                Else
                    fieldControl.Enabled = True
                    If firstenabled = -1 Then
                        firstenabled = idx
                    End If

                    If .ValueRequired Then
                        fieldControl.BackColor = MandColor
                    Else
                        fieldControl.BackColor = StdColor
                    End If
                End If
                ' The material controls are disabled first and turned back on only for parts.
                ' Assemblies show an empty material, and drafts show the model value.
                If .bIsMaterial Then
                    LblMatTabs.Enabled = False
                    CboMaterial.Enabled = False
                    If SE_AskProperties.DialogData.bIsASM Then
                        CboMaterial.SelectedIndex = -1
                        CboMaterial.Text = ""
                    ElseIf SE_AskProperties.DialogData.bIsDraft Then
                        CboMaterial.SelectedIndex = -1
                        CboMaterial.Text = .sDVModelValue
                    Else
                        CboMaterial.Enabled = True
                        LblMatTabs.Enabled = True
                        FillMaterialTableNames(ContextMenuMaterialTables, SE_AskProperties.MatTablesCurrentIndex)
                        ContextMenuMaterialTables.ShowCheckMargin = True
                        ' Guarded by the count because, with no tables, the index cannot select a
                        ' name.
                        If MatTableNames.Count > 0 Then ToolTip1.SetToolTip(LblMatTabs, MatTableNames.Item(SE_AskProperties.MatTablesCurrentIndex))
                        FillMaterialNames(CboMaterial)
                    End If
                    ' The table-switch context menu is attached to the whole inner layout only
                    ' while the material-table label is enabled.
                    If LblMatTabs.Enabled Then
                        InnerTableLayout.ContextMenuStrip = ContextMenuMaterialTables
                    Else
                        InnerTableLayout.ContextMenuStrip = Nothing
                    End If
                Else
                    ' Enabled fields show the stored property. An empty result falls back to the
                    ' model value in drafts and to a non-empty default otherwise. Disabled fields
                    ' always show the model value.
                    If fieldControl.Enabled Then
                        fieldControl.Text = SE_PropMapping.PropertiesIntern.GetProperty(Nothing, .PropCol, .PropName)
                        If SE_AskProperties.DialogData.bIsDraft Then
                            If fieldControl.Text = "" Then
                                fieldControl.Text = .sDVModelValue
                            End If
                        Else
                            If fieldControl.Text = "" And Not (.DefaultValue = "") Then
                                fieldControl.Text = .DefaultValue
                            End If
                        End If
                    Else
                        fieldControl.Text = .sDVModelValue
                    End If
                End If
            End With

        Next
        LblFileInfo.Text = SE_AskProperties.DialogData.sCurrentFile
        LblUserInfo.Text = g_NLS.GetNLString("PropertyDialog.UserInfo", SE_AskProperties.DialogData.sFileAutorName, SE_AskProperties.DialogData.sCalculatedAutorName)
        ' With no enabled field, firstenabled stays -1 and focus goes to row 0.
        fieldControl = InnerTableLayout.GetControlFromPosition(1, Math.Max(firstenabled, 0))
        If fieldControl.CanFocus Then
            fieldControl.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Refreshes the text of non-material fields whose stored property GetProperty reports as
    ''' changed, leaving unchanged fields as the user left them.
    ''' </summary>
    Private Sub UpdateFormValues()
        Dim fieldControl As Control
        Dim pVal As String
        Dim pValChanged As Boolean
        Dim pValMapTarget As Boolean
        For idx As Integer = 0 To SE_AskProperties.aPropFields.Length - 1
            With SE_AskProperties.aPropFields(idx)
                fieldControl = InnerTableLayout.GetControlFromPosition(1, idx)
                If Not .bIsMaterial Then
                    pVal = SE_PropMapping.PropertiesIntern.GetProperty(Nothing, .PropCol, .PropName, pValChanged, pValMapTarget)
                    If pVal IsNot Nothing And pValChanged Then
                        fieldControl.Text = pVal
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Writes the enabled fields into the property store and returns False if any required field is
    ''' empty. Empty required fields are not written, and with DoMessageBox each one gets its own
    ''' warning. The material is written only for parts and only when OK has set sNewMaterial.
    ''' </summary>
    Private Function UpdatePropListFromForm(ByVal DoMessageBox As Boolean) As Boolean
        Dim fieldControl As Control
        Dim allFilled As Boolean = True
        For idx As Integer = 0 To SE_AskProperties.aPropFields.Length - 1
            With SE_AskProperties.aPropFields(idx)
                If .FieldEnabled Then
                    If .bIsMaterial Then
                        If Not (SE_AskProperties.DialogData.bIsASM Or SE_AskProperties.DialogData.bIsDraft) And
                            SE_AskProperties.sNewMaterial IsNot Nothing Then
                            SE_PropMapping.PropertiesIntern.SetPropertyValue(.PropCol, .PropName, SE_AskProperties.sNewMaterial)
                        End If
                    Else
                        fieldControl = InnerTableLayout.GetControlFromPosition(1, idx)
                        If fieldControl.Text IsNot Nothing Then
                            If (fieldControl.Text = "") And .ValueRequired Then
                                allFilled = False
                                If DoMessageBox Then
                                    MsgBox(g_NLS.GetNLString("PropertyDialog.MandatoryNotFilled", .DisplayName), MsgBoxStyle.Exclamation, Me.Text)
                                End If
                            Else
                                SE_PropMapping.PropertiesIntern.SetPropertyValue(.PropCol, .PropName, fieldControl.Text)
                            End If
                        End If
                    End If
                End If
            End With
        Next
        Return allFilled
    End Function

    ''' <summary>
    ''' Rebuilds the context menu with one checked-or-unchecked item per material table.
    ''' CurrentIndex is passed by reference, so an out-of-range index is reset to 0 in the caller;
    ''' for example, index 5 with 3 tables becomes 0.
    ''' </summary>
    Sub FillMaterialTableNames(ByVal CtxMenu As ContextMenuStrip, ByRef CurrentIndex As Integer)
        Dim itm As ToolStripMenuItem

        CtxMenu.Items.Clear()

        MatTableNames = SE_AskProperties.GetMaterialTables(SEAppl)

        If CurrentIndex >= MatTableNames.Count Then
            CurrentIndex = 0

        End If

        For idx As Integer = 0 To MatTableNames.Count - 1
            CtxMenu.Items.Add(MatTableNames.Item(idx))
            itm = CtxMenu.Items(idx)
            itm.Checked = (idx = CurrentIndex)
            itm.RightToLeft = System.Windows.Forms.RightToLeft.Inherit
            ' The Tag holds the table index and is read back in ContextMenuMaterialTables_ItemClicked.
            itm.Tag = idx
            itm = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Fills the combo box with the names from the current table and selects the old material when
    ''' an exact match is found. Otherwise it shows the old material as free text in red with no
    ''' selection.
    ''' </summary>
    Public Sub FillMaterialNames(cboList As ComboBox)
        Dim materialNames As List(Of String)
        Dim foundIndex As Integer

        cboList.Items.Clear()
        materialNames = SE_AskProperties.GetMaterialNames(SEAppl, MatTableNames, SE_AskProperties.MatTablesCurrentIndex)
        ' With no tables, or no names returned, a "no materials" entry is added instead.
        If MatTableNames.Count = 0 Then
            cboList.Items.Add(g_NLS.GetNLString("PropertyDialog.NoMaterials"))
        End If
        cboList.BeginUpdate()
        If materialNames Is Nothing Then
            cboList.Items.Add(g_NLS.GetNLString("PropertyDialog.NoMaterials"))
        Else
            cboList.Items.AddRange(materialNames.ToArray())
        End If
        foundIndex = cboList.FindStringExact(SE_AskProperties.sOldMaterial)
        If foundIndex >= 0 Then
            cboList.SelectedIndex = foundIndex
            cboList.ForeColor = Color.Black
        Else
            cboList.SelectedIndex = -1
            cboList.Text = SE_AskProperties.sOldMaterial
            cboList.ForeColor = Color.Red
        End If
        ' The list is disabled when table 0 gives two items or fewer, or when the list is empty.
        If (SE_AskProperties.MatTablesCurrentIndex = 0 And cboList.Items.Count <= 2) Or (cboList.Items.Count = 0) Then
            cboList.Enabled = False
            ToolTip1.SetToolTip(cboList, g_NLS.GetNLString("PropertyDialog.NoMaterials"))
        Else
            cboList.Enabled = True
            ToolTip1.SetToolTip(cboList, "")
        End If
        cboList.EndUpdate()
    End Sub

    ''' <summary>
    ''' Records the combo text as the new material and flags it as not from the table when nothing
    ''' is selected, meaning free text or an unmatched old material. The dialog closes only when all
    ''' required fields are filled, but Solid Edge is activated in every case.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        If CboMaterial IsNot Nothing Then
            If CboMaterial.SelectedIndex = -1 Then
                SE_AskProperties.sNewMaterial = CboMaterial.Text
                SE_AskProperties.NewMatNotInTable = True
            Else
                SE_AskProperties.sNewMaterial = CboMaterial.Text
                SE_AskProperties.NewMatNotInTable = False
            End If

        End If

        If UpdatePropListFromForm(True) Then
            Me.Hide()
            Me.Close()
        End If
        g_SEApp.Activate()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Hide()
        Me.Close()
        g_SEApp.Activate()
    End Sub

    ''' <summary>
    ''' Copies the model value into every field not marked bNoDft, both in the property store and on
    ''' screen. The button is only visible in drafts and enabled when a drawing view exists.
    ''' </summary>
    Private Sub BtnFrom3D_Click(sender As Object, e As EventArgs) Handles BtnFrom3D.Click
        Dim txt As TextBox
        For idx As Integer = 0 To SE_AskProperties.aPropFields.Length - 1
            With SE_AskProperties.aPropFields(idx)
                If Not .bNoDft Then
                    SE_PropMapping.PropertiesIntern.SetPropertyValue(.PropCol, .PropName, .sDVModelValue)
                    txt = InnerTableLayout.GetControlFromPosition(1, idx)
                    txt.Text = .sDVModelValue
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Saves the current entries silently first, so the mapping sees them, then fills the field in
    ''' the button's row. The mapped value is used when mapping is on and it returns a value;
    ''' otherwise the name taken from the file is used. After the custom values are recalculated,
    ''' any other fields whose properties changed are refreshed.
    ''' </summary>
    Private Sub BtnGetFromFilename_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnGetFromFilename.Click
        Dim pos As TableLayoutPanelCellPosition
        Dim txt As TextBox
        Dim sMappedValue As String
        Dim mapIndex As Integer

        UpdatePropListFromForm(False)
        pos = InnerTableLayout.GetPositionFromControl(BtnGetFromFilename)
        txt = InnerTableLayout.GetControlFromPosition(1, pos.Row)

        If SE_PropMapping.gbMappingEnabled Then
            mapIndex = SE_AskProperties.aPropFields(pos.Row).nMapIndex
            sMappedValue = SE_PropMapping.CalculateMapping(mapIndex, Nothing)
            If sMappedValue Is Nothing Then
                txt.Text = SE_AskProperties.DialogData.sNameFromFile
            Else
                txt.Text = sMappedValue
            End If
        Else
            txt.Text = SE_AskProperties.DialogData.sNameFromFile
        End If
        SE_PropMapping.PropertiesIntern.SetPropertyValue(SE_AskProperties.aPropFields(pos.Row).PropCol, SE_AskProperties.aPropFields(pos.Row).PropName, txt.Text)
        SE_AskProperties.GetCustomValues(SE_AskProperties.DialogData.sCustomer)
        UpdateFormValues()

    End Sub

    ''' <summary>
    ''' Entries starting with "--" are drawn in coral without the selection background or focus
    ''' rectangle. All other entries use the standard background, black text and focus rectangle.
    ''' </summary>
    Private Sub CboMaterial_DrawItem(sender As Object, e As DrawItemEventArgs)

        If IsItemDisabled(CboMaterial.Items(e.Index).ToString) Then
            e.Graphics.DrawString(CboMaterial.Items(e.Index).ToString, myFont, Brushes.Coral, e.Bounds)
        Else
            e.DrawBackground()
            e.Graphics.DrawString(CboMaterial.Items(e.Index).ToString, myFont, Brushes.Black, e.Bounds)
            e.DrawFocusRectangle()
        End If

    End Sub

    ''' <summary>
    ''' In table 0, choosing a "--" entry clears the selection, so such entries work as
    ''' non-selectable separators.
    ''' </summary>
    Private Sub CboMaterial_SelectedIndexChanged(sender As Object, e As EventArgs)
        If SE_AskProperties.MatTablesCurrentIndex = 0 And IsItemDisabled(CboMaterial.SelectedItem) Then

            CboMaterial.SelectedIndex = -1
        End If
    End Sub
    ''' <summary>
    ''' Nothing counts as enabled, and only items whose text starts with "--" count as disabled.
    ''' </summary>
    Private Function IsItemDisabled(CboItem As Object) As Boolean
        If CboItem Is Nothing Then
            IsItemDisabled = False
        Else
            IsItemDisabled = CboItem.ToString.StartsWith("--")
        End If
    End Function

    ''' <summary>
    ''' Reads the table index from the clicked item's Tag and checks only that item. It then makes
    ''' that table current and reloads the material names from it.
    ''' </summary>
    Private Sub ContextMenuMaterialTables_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuMaterialTables.ItemClicked
        Dim itemIndex As Integer = CType(e.ClickedItem, ToolStripMenuItem).Tag
        For v As Integer = 0 To ContextMenuMaterialTables.Items.Count - 1
            CType(ContextMenuMaterialTables.Items(v), ToolStripMenuItem).Checked = (v = itemIndex)
        Next
        SE_AskProperties.MatTablesCurrentIndex = itemIndex
        ToolTip1.SetToolTip(LblMatTabs, MatTableNames.Item(SE_AskProperties.MatTablesCurrentIndex))
        FillMaterialNames(CboMaterial)
    End Sub

End Class
