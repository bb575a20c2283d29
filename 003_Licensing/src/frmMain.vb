' Lets the user view and change which add-in tools are enabled and licensed, using licenses read
' from the computer or loaded from a license file. FrmMain_Load sets up text lookups, window
' position and the global preferences path, then calls InitForm for the captions and FillForm to
' load tools and computer licenses. OpenLicenseFile and RereadFromRegistry switch the license
' source and both redraw the list through DisplayLicenseModel. StoreNewLicenses saves whichever
' source is active plus the checkbox states. The flag m_WaitForUserChanges is cleared around every
' rebuild so that rows checked by code are not treated as user edits.
Imports VALRETIAToolInterface10
Imports VALRETIA.Framework.Text

Public Class frmMain


#Region "Declaration"
    ''' <summary>
    ''' Looks up every displayed text by key. The language can change at run time through the
    ''' language menu.
    ''' </summary>
    Private MyNLS As NLS
    ''' <summary>
    ''' Receives the error code of the latest MyNLS lookup. InitForm treats 0 as success, and the
    ''' title fallback in Load treats any value above 0 as a failed lookup.
    ''' </summary>
    Private NLSErr As Integer
    ''' <summary>
    ''' Holds the private settings kept between runs: window bounds and the last folder used for
    ''' license files. They are written back through SaveMyUserChanges.
    ''' </summary>
    Private ProgOptions As MyProgramOptions

    ''' <summary>
    ''' The loaded tools, keyed by tool index. Each list row stores that index in its Tag, and the
    ''' handlers use it to find the tool again.
    ''' </summary>
    Private MyTools As SEAddinTools

    ''' <summary>
    ''' Licenses read from the computer by ReadAllLicenses for the detected SEVersion.
    ''' </summary>
    Private m_ComputerLics As VALRETIATools_Licenses
    ''' <summary>
    ''' Licenses parsed from a chosen file. The object is created on first use and reused for later
    ''' files.
    ''' </summary>
    Private m_FileLics As VALRETIATools_Licenses
    ''' <summary>
    ''' Tell StoreNewLicenses which source to save. The file source wins when both flags are set.
    ''' </summary>
    Private m_IsFileLicenses As Boolean
    Private m_IsRegLicenses As Boolean

    ''' <summary>
    ''' When False, lvwProducts_ItemChecked ignores check changes, so rows filled by code do not
    ''' enable Save or get unchecked again. It is set False before each rebuild and True after it.
    ''' </summary>
    Private m_WaitForUserChanges As Boolean

    Private LangToolStripItems As List(Of ToolStripMenuItem)

    ''' <summary>
    ''' Title used when the "MainForm.Title" lookup fails.
    ''' </summary>
    Private Const PROG_TITLE As String = "VALRETIA SE Tools License manager"

#End Region

    ''' <summary>
    ''' The order matters here. Texts must load before any message. The tool path is needed before
    ''' the global path checks. Window settings are clamped before they are applied. InitForm and
    ''' FillForm run with user changes blocked.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        'load the Pref File
        ProgOptions = New MyProgramOptions("")

        'Tools loaden
        MyTools = New SEAddinTools

        MyNLS = New NLS
        MyNLS.AppName = My.Application.Info.AssemblyName
        MyNLS.LangFilePath = My.Application.Info.DirectoryPath & "\Languages"
        ' If loading the language file sets LastError, the user is warned and the default language
        ' is used. The form still loads.
        MyNLS.Language = MyTools.Culture
        If MyNLS.LastError <> "" Then MsgBox("Error while loading texts: " & vbNewLine & MyNLS.LastError & vbNewLine & vbNewLine & "using default Language", MsgBoxStyle.Exclamation)

        Dim AppTitle As String
        ' An SEVersion of 0 means no installed version was found. InitForm then also disables the
        ' license file button and colours this label dark red.
        If MyTools.SEVersion <> 0 Then
            labInstalledSEVersion.Text = MyNLS.GetNLString("MainForm.ComputerInfo", NLSErr, My.Computer.Name, MyTools.SEVersion.ToString)
        Else
            labInstalledSEVersion.Text = MyNLS.GetNLString("MainForm.ComputerInfoSEUnknown", NLSErr, My.Computer.Name)
        End If

        ' Tools are expected in a "Tools" folder next to the executable.
        MyTools.ToolPath = My.Application.Info.DirectoryPath & "\Tools"
        If MyTools.ToolPath <> "" Then
            ' When the saved global preferences path is missing, the code tells apart a fallback
            ' to the default path, a network path, the default path itself, and another path. For
            ' the last case it offers to reset to the default.
            If MyTools.GlobalPathExists Then
                txtGlobalPref.Text = MyTools.SavedGlobalPreferencesPath
                If MyTools.GlobalPathIsOffline Then
                    MsgBox(MyNLS.GetNLString("Errors.GlobalPathOffline", NLSErr, MyTools.OfflineHours.ToString), MsgBoxStyle.Exclamation)
                End If
            Else
                txtGlobalPref.Text = MyTools.SavedGlobalPreferencesPath
                ' After falling back, the default folder is also checked, so the user learns when
                ' neither folder exists.
                If MyTools.GlobalPathFallbackToDefault Then
                    MsgBox(MyNLS.GetNLString("Errors.GlobalPathUseDefault", NLSErr), MsgBoxStyle.Exclamation)
                    If Not IO.Directory.Exists(MyTools.GlobalPreferencesPath) Then
                        MsgBox(MyNLS.GetNLString("Errors.GlobalDefaultPathError", NLSErr), MsgBoxStyle.Exclamation)
                    End If
                ElseIf MyTools.GlobalPathIsOnNetwork Then
                    BtnPreferences.Visible = False
                ElseIf MyTools.GlobalPreferencesPath = MyTools.DefaultGlobalPreferencesPath Then
                    If Not IO.Directory.Exists(MyTools.GlobalPreferencesPath) Then
                        MsgBox(MyNLS.GetNLString("Errors.GlobalDefaultPathError", NLSErr), MsgBoxStyle.Exclamation)
                    End If
                Else
                    ' Answering Yes stores the default path. The text box then shows the saved
                    ' path that SetGlobalPath produced.
                    Dim ActionAnswer As DialogResult = MsgBox(MyNLS.GetNLString("Errors.GLobalPathNotFound", NLSErr), MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                    If ActionAnswer = Windows.Forms.DialogResult.Yes Then
                        MyTools.SetGlobalPath(MyTools.DefaultGlobalPreferencesPath)
                        txtGlobalPref.Text = MyTools.SavedGlobalPreferencesPath
                    End If
                End If
            End If
        End If
        ' CorrectWindowPositions clamps the stored bounds first, so a window saved on a screen
        ' that is now gone still opens in a visible area.
        Dim MyConfig As ToolPrivateProperties = ProgOptions.PrivateConfig
        CorrectWindowPositions()
        Me.Top = MyConfig.MainFormTop
        Me.Left = MyConfig.MainFormLeft
        Me.Width = MyConfig.MainFormWidth
        Me.Height = MyConfig.MainFormHeight
        ' Gives the first open-file dialog a starting folder, the Documents folder, when no
        ' license folder has been remembered yet.
        If MyConfig.LastUsedLicPath = "" Then
            MyConfig.LastUsedLicPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        End If
        MyConfig = Nothing

        AppTitle = MyNLS.GetNLString("MainForm.Title", NLSErr)
        ' If the title key cannot be resolved, the constant English title is used instead.
        If NLSErr > 0 Then AppTitle = PROG_TITLE

        ' For example, version 2.5.31 gives a title that ends in " -  V 2.5.31". The revision
        ' number is left out.
        Me.Text = AppTitle & " -  V " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

        m_IsFileLicenses = False
        m_IsRegLicenses = False
        ' Blocks the ItemChecked logic while the list is first filled.
        m_WaitForUserChanges = False
        InitForm(MyTools)
        FillForm(MyTools)

        m_WaitForUserChanges = True
    End Sub

    ''' <summary>
    ''' Copies the current bounds into the settings, clamps them, then saves. A window closed while
    ''' partly off-screen is stored already pulled back into view.
    ''' </summary>
    Private Sub FrmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim MyConfig As ToolPrivateProperties = ProgOptions.PrivateConfig
        MyConfig.MainFormTop = Me.Top
        MyConfig.MainFormLeft = Me.Left
        MyConfig.MainFormHeight = Me.Height
        MyConfig.MainFormWidth = Me.Width
        MyConfig = Nothing
        ' The returned flag is ignored here. Only the clamping of the stored values matters.
        CorrectWindowPositions()
        ProgOptions.SaveMyUserChanges()
    End Sub

    ''' <summary>
    ''' Keeps the stored window inside the rectangle that covers all screens' working areas. The
    ''' result is True when any value had to change. The 50-pixel margins keep at least a strip of
    ''' the window reachable. Example: two 1920×1040 screens side by side give 0..3840 by 0..1040. A
    ''' stored height of 1200 becomes 990, a top of 1000 becomes 990 and a left of -100 becomes 0.
    ''' </summary>
    Private Function CorrectWindowPositions() As Boolean
        Dim RectLeft As Integer = 0
        Dim RectRight As Integer = 1
        Dim RectTop As Integer = 0
        Dim RectBottom As Integer = 1
        Dim Retval As Boolean = False

        ' Builds the union rectangle. The first screen sets the start values and every other
        ' screen can only widen it. With no screens the start values 0..1 would remain.
        For i As Integer = 0 To System.Windows.Forms.Screen.AllScreens.Count - 1
            With System.Windows.Forms.Screen.AllScreens(i)
                If i = 0 Then
                    RectLeft = .WorkingArea.Left
                    RectRight = .WorkingArea.Right
                    RectTop = .WorkingArea.Top
                    RectBottom = .WorkingArea.Bottom
                Else
                    If RectLeft > .WorkingArea.Left Then RectLeft = .WorkingArea.Left
                    If RectRight < .WorkingArea.Right Then RectRight = .WorkingArea.Right
                    If RectTop > .WorkingArea.Top Then RectTop = .WorkingArea.Top
                    If RectBottom < .WorkingArea.Bottom Then RectBottom = .WorkingArea.Bottom
                End If
            End With
        Next

        ' Width and height are corrected before position, so the position limits are checked
        ' against the rectangle and not against the old size.
        With ProgOptions.PrivateConfig
            If .MainFormHeight > RectBottom - RectTop Then
                .MainFormHeight = RectBottom - RectTop - 50
                Retval = True
            End If
            If .MainFormWidth > RectRight - RectLeft Then
                .MainFormWidth = RectRight - RectLeft - 50
                Retval = True
            End If
            If .MainFormTop < RectTop Then
                .MainFormTop = RectTop
                Retval = True
            ' The top edge may not go lower than 50 pixels above the bottom, so the title bar
            ' stays on screen. The left edge is limited the same way against the right side.
            ElseIf .MainFormTop >= RectBottom - 50 Then
                .MainFormTop = RectBottom - 50
                Retval = True
            End If
            If .MainFormLeft < RectLeft Then
                .MainFormLeft = RectLeft
                Retval = True
            ElseIf .MainFormLeft >= RectRight - 50 Then
                .MainFormLeft = RectRight - 50
                Retval = True
            End If
        End With
        Return Retval
    End Function

    ''' <summary>
    ''' On OK, the file is shown and evaluated at once. Its folder is saved right away, so the next
    ''' dialog opens there even if the program ends without closing normally.
    ''' </summary>
    Private Sub OpenFile_Click(sender As Object, e As System.EventArgs) Handles btnOpenFile.Click
        OpenFileDialog.FileName = ""
        OpenFileDialog.Title = MyNLS.GetNLString("MainForm.FileDialogTitle", NLSErr)
        OpenFileDialog.InitialDirectory = ProgOptions.PrivateConfig.LastUsedLicPath
        Select Case OpenFileDialog.ShowDialog
            Case Windows.Forms.DialogResult.Cancel
            Case Windows.Forms.DialogResult.OK
                txtInputFile.Text = OpenFileDialog.FileName
                OpenLicenseFile(OpenFileDialog.FileName.ToString)
                btnSave.Focus()
                ' GetParent of the chosen file gives its folder, for example "C:\Lic\a.lic" gives
                ' "C:\Lic".
                ProgOptions.PrivateConfig.LastUsedLicPath = IO.Directory.GetParent(OpenFileDialog.FileName).FullName
                ProgOptions.SaveMyUserChanges()
        End Select
    End Sub

    ''' <summary>
    ''' Starts the folder dialog at the current global path. On OK, the text box shows the path as
    ''' SetGlobalPath stored it, which may differ from the raw selection.
    ''' </summary>
    Private Sub btnPreferencePath_Click(sender As System.Object, e As System.EventArgs) Handles btnPreferencePath.Click
        FolderBrowserDialog.Reset()
        FolderBrowserDialog.SelectedPath = MyTools.GlobalPreferencesPath
        FolderBrowserDialog.Description = MyNLS.GetNLString("MainForm.FolderDialogTitle", NLSErr)
        Select Case FolderBrowserDialog.ShowDialog
            Case Windows.Forms.DialogResult.Cancel
            Case Windows.Forms.DialogResult.OK
                MyTools.SetGlobalPath(FolderBrowserDialog.SelectedPath)
                txtGlobalPref.Text = MyTools.SavedGlobalPreferencesPath
        End Select
    End Sub

    ''' <summary>
    ''' An empty path resets to the default. The box shows GlobalPreferencesPath, because the saved
    ''' path is empty after the reset.
    ''' </summary>
    Private Sub BtnPrefReset_Click(sender As System.Object, e As System.EventArgs) Handles BtnPrefReset.Click
        MyTools.SetGlobalPath("")
        txtGlobalPref.Text = MyTools.GlobalPreferencesPath
    End Sub

    Private Sub ButtonReread_Click(sender As Object, e As System.EventArgs) Handles btnReread.Click
        RereadFromRegistry()
    End Sub

    ''' <summary>
    ''' An enabled Save button is used as the sign of unsaved changes. The user is asked once, and a
    ''' failed save shows the same message as ButtonSave_Click.
    ''' </summary>
    Private Sub ButtonAbbrechen_Click(sender As Object, e As System.EventArgs) Handles btnAbbrechen.Click
        Dim MyAnswer As MsgBoxResult
        Dim MyResult As Boolean
        ' Both branches end with End, which stops the program at once. FormClosing does not run on
        ' this path, so window bounds are not saved here.
        If btnSave.Enabled = True Then
            MyAnswer = MsgBox(MyNLS.GetNLString("Save.AskSave", NLSErr), MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
            If MyAnswer = MsgBoxResult.Yes Then
                'Save Needed
                MyResult = StoreNewLicenses()
                If MyResult = False Then
                    MsgBox(MyNLS.GetNLString("Errors.SaveNoAdmin", NLSErr), MsgBoxStyle.Exclamation)
                End If
            End If
            End
        Else
            End
        End If
    End Sub

    ''' <summary>
    ''' The save result is checked only after the list has been reread, so the user sees the stored
    ''' state even when saving failed.
    ''' </summary>
    Private Sub ButtonSave_Click(sender As Object, e As System.EventArgs) Handles btnSave.Click
        Dim Success As Boolean = StoreNewLicenses()

        ' RereadFromRegistry sets both buttons from the reread licenses. On success they are
        ' disabled again below.
        RereadFromRegistry()
        If Success = False Then
            MsgBox(MyNLS.GetNLString("Errors.SaveNoAdmin", NLSErr), MsgBoxStyle.Exclamation)
        Else
            btnReread.Enabled = False
            btnSave.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' With a row selected, it shows details, license state and command list for that tool. Without
    ''' a selection, it shows a one-line summary for every loaded tool.
    ''' </summary>
    Private Sub btnInfo_Click(sender As System.Object, e As System.EventArgs) Handles btnInfo.Click
        Dim ToolInfo As String
        If lvwProducts.SelectedItems.Count > 0 Then
            ' The row Tag holds the tool index. Rows for licenses whose tool did not load have no
            ' key in MyTools and show the "not found" message.
            Dim Tooli As Integer = lvwProducts.SelectedItems(0).Tag
            If MyTools.ContainsKey(Tooli) Then
                With MyTools.Item(Tooli)
                    ToolInfo = MyNLS.GetNLString("ToolsInfo.ToolInfo", NLSErr, MyTools.Item(Tooli).AsmName) & vbNewLine
                    ToolInfo = ToolInfo & MyNLS.GetNLString("ToolsInfo.FileVersion", NLSErr, MyTools.Item(Tooli).AsmVersion) & vbNewLine & vbNewLine
                    ToolInfo = ToolInfo & MyNLS.GetNLString("ToolsInfo.ToolName", NLSErr, MyTools.Item(Tooli).ToolName) & vbNewLine
                    ToolInfo = ToolInfo & MyNLS.GetNLString("ToolsInfo.ToolInternalName", NLSErr, MyTools.Item(Tooli).ToolShortName) & vbNewLine
                    ToolInfo = ToolInfo & MyNLS.GetNLString("ToolsInfo.ToolDescription", NLSErr, MyTools.Item(Tooli).ToolDescription) & vbNewLine
                    ToolInfo = ToolInfo & MyNLS.GetNLString("ToolsInfo.ToolID", NLSErr, MyTools.Item(Tooli).ToolIndex.ToString) & vbNewLine
                    ToolInfo = ToolInfo & MyNLS.GetNLString("ToolsInfo.ToolLanguage", NLSErr, MyTools.Item(Tooli).DefaultLanguage) & vbNewLine & vbNewLine
                    ToolInfo = ToolInfo & GetLicenseString(MyTools.Item(Tooli))
                    ' The tool is initialized without an application object before its command
                    ' data is read. CommandCount and the command arrays are read only after this
                    ' call.
                    MyTools.Item(Tooli).DoInitialize(Nothing, MyTools.GlobalPreferencesPath, MyTools.HelpPath)

                    Dim CCount As Short = .CommandCount
                    ToolInfo = ToolInfo & vbNewLine & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommands", NLSErr, CCount.ToString)
                    If .Commands.Count > 0 Then
                        ' Command entries are read by position from parallel arrays. Entry Cmdi of
                        ' Commands, ToolTipTexts, StatusBarTexts, Groups, Icons and CommandStyles
                        ' all describe the same command.
                        For Cmdi As Short = 0 To CCount - 1
                            ToolInfo = ToolInfo & vbNewLine & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommand", NLSErr, Cmdi.ToString)
                            ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommandName", NLSErr, .Commands(Cmdi))
                            ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommandDesc", NLSErr, .ToolTipTexts(Cmdi))
                            ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommandStatusBar", NLSErr, .StatusBarTexts(Cmdi))
                            ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommandGroup", NLSErr, .Groups(Cmdi))
                            ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommandIcon", NLSErr, .Icons(Cmdi))
                            ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.ToolCommandStyle", NLSErr, .CommandStyles(Cmdi).ToString)
                        Next
                    End If
                    If Not MyTools.Item(Tooli).HasValidID Then
                        ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.WrongToolID", NLSErr, MyTools.Item(Tooli).ToolIndex)
                    End If
                    If Not MyTools.Item(Tooli).HasValidVersion Then
                        ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.WrongToolVersion", NLSErr, MyTools.Item(Tooli).ToolSEVersion)
                    End If
                End With

                MsgBox(ToolInfo, MsgBoxStyle.Information)
            Else
                ToolInfo = MyNLS.GetNLString("ToolsInfo.ToolNotFound", NLSErr)
                MsgBox(ToolInfo, MsgBoxStyle.Exclamation)
            End If
        Else
            ' Summary columns are tab-separated: assembly, name, short name, SE version, language,
            ' "Lic" or "-", and assembly version. "Lic" is shown for any nonzero ToolIndex.
            ToolInfo = MyNLS.GetNLString("ToolsInfo.ToolsInfo", NLSErr, MyTools.ToolPath) & vbNewLine
            If MyTools.Count > 0 Then
                For ti As Integer = 0 To MyTools.Count - 1
                    ToolInfo = ToolInfo & vbNewLine & MyTools.Values(ti).AsmName & vbTab & MyTools.Values(ti).ToolName & vbTab & MyTools.Values(ti).ToolShortName _
                        & vbTab & MyTools.Values(ti).ToolSEVersion & vbTab & MyTools.Values(ti).DefaultLanguage _
                        & vbTab & IIf(MyTools.Values(ti).ToolIndex = 0, "-", "Lic").ToString & vbTab & MyTools.Values(ti).AsmVersion
                Next
            Else
                ToolInfo = ToolInfo & vbNewLine & MyNLS.GetNLString("ToolsInfo.NoTools", NLSErr)
            End If
            MsgBox(ToolInfo, MsgBoxStyle.Information)
        End If

    End Sub

    ''' <summary>
    ''' Switches the language by the menu item's Tag, such as the code after the colon in a
    ''' "MainForm.LanguageN" entry. It then rebuilds all captions and the list with user changes
    ''' blocked.
    ''' </summary>
    Private Sub ToolStripLang_Click(sender As Object, e As EventArgs)
        MyNLS.Language = CType(sender, ToolStripMenuItem).Tag.ToString
        m_WaitForUserChanges = False
        InitForm(MyTools)
        FillForm(MyTools)
        m_WaitForUserChanges = True
    End Sub

    ''' <summary>
    ''' Runs for every check change. When changes are blocked during rebuilds it does nothing.
    ''' </summary>
    Private Sub lvwProducts_ItemChecked(sender As Object, e As System.Windows.Forms.ItemCheckedEventArgs) Handles lvwProducts.ItemChecked
        'hier sollte geprüft werden, ob ein Häkchen gesetzt wurde, für welches keine Lizenz vorhanden ist
        If m_WaitForUserChanges Then
            Dim Tooli As Integer = e.Item.Tag
            If MyTools.ContainsKey(Tooli) Then
                With MyTools.Item(Tooli)
                    ' A check is kept only for a tool that needs no license or has one. For
                    ' example, a tool with NeedsLicense True and IsLicensed False is unchecked
                    ' again at once. A kept change, including an uncheck, enables Save and Reread.
                    If Not .NeedsLicense Or (.NeedsLicense And .IsLicensed) Then
                        btnSave.Enabled = True
                        btnReread.Enabled = True
                    Else
                        e.Item.Checked = False
                    End If
                End With
            Else
                e.Item.Checked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables the preferences button only for tools that declare global preference types. The
    ''' highlight colour shows when it applies.
    ''' </summary>
    Private Sub lvwProducts_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lvwProducts.SelectedIndexChanged
        If lvwProducts.SelectedItems.Count > 0 Then
            Dim Tooli As Integer = lvwProducts.SelectedItems(0).Tag
            If MyTools.ContainsKey(Tooli) Then
                BtnPreferences.Enabled = MyTools.Item(Tooli).ToolGlobalPrefTypes.Count > 0
                If BtnPreferences.Enabled Then
                    BtnPreferences.BackColor = System.Drawing.SystemColors.MenuHighlight
                Else
                    BtnPreferences.BackColor = System.Drawing.SystemColors.Control
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Preferences dialog gets the shared options, tools and texts before InitForm. It is shown
    ''' only if InitForm reports success.
    ''' </summary>
    Private Sub BtnPreferences_Click(sender As System.Object, e As System.EventArgs) Handles BtnPreferences.Click
        If lvwProducts.SelectedItems.Count > 0 Then
            Dim Tooli As Integer = lvwProducts.SelectedItems(0).Tag
            If MyTools.ContainsKey(Tooli) Then
                With MyTools.Item(Tooli)
                    If .ToolGlobalPrefTypes.Count > 0 Then
                        Dim PrefForm As New Preferences
                        PrefForm.ProgramOptions = ProgOptions
                        PrefForm.Tools = MyTools
                        PrefForm.ToolIndex = Tooli
                        PrefForm.MsgNLS = MyNLS
                        PrefForm.ToolName = .ToolName
                        PrefForm.EditMode = True
                        PrefForm.InitForm()
                        If PrefForm.IsInitialized Then PrefForm.ShowDialog()
                    End If
                End With
            End If
        End If
    End Sub

#Region "Form Handling"

    ''' <summary>
    ''' Sets every caption from the current language and rebuilds the language menu. It also resets
    ''' Save and Reread to disabled. Because it runs again after each language switch, the menu is
    ''' cleared first.
    ''' </summary>
    Private Sub InitForm(Tools As SEAddinTools)
        Dim MyLangIndex As Integer = 0
        ToolStripMenuItem1.DropDownItems.Clear()
        Try
            ' Language keys are numbered from 1. The loop reads "MainForm.Language1",
            ' "MainForm.Language2" and so on until a lookup sets NLSErr to nonzero.
            MyLangIndex += 1
            Do
                Dim LangEntry As String = MyNLS.GetNLString("MainForm.Language" & MyLangIndex.ToString, NLSErr)
                If NLSErr = 0 Then
                    ' An entry must have exactly one colon. For example, "English:en" gives the
                    ' menu text "English" and the Tag "en", and it is checked when "en" is the
                    ' current language. Entries without one colon are skipped but the loop goes
                    ' on.
                    Dim EntryParts() As String = LangEntry.Split(":"c)
                    If EntryParts.Length = 2 Then
                        Dim LangItem As New ToolStripMenuItem
                        With LangItem
                            .Text = EntryParts(0)
                            .Tag = EntryParts(1)
                            .Checked = (EntryParts(1) = MyNLS.Language)
                            ToolStripMenuItem1.DropDownItems.Add(LangItem)
                            AddHandler LangItem.Click, AddressOf ToolStripLang_Click
                        End With
                    End If
                End If
                ' The counter goes up even for skipped entries, so a malformed entry does not stop
                ' the later ones.
                MyLangIndex += 1
            Loop While NLSErr = 0
        Catch ex As Exception

        End Try
        ToolStripMenuItem1.Text = MyNLS.GetNLString("MainForm.LanguageMenu", NLSErr)


        ' Passes the language on to the tools, so tool names and descriptions follow the form's
        ' language.
        Tools.SetLanguage(MyNLS.Language)
        'Gruppe Preferences
        gboxPreferences.Text = MyNLS.GetNLString("MainForm.GroupGlobalPreferences", NLSErr)

        'Gruppe Lizenz-Datei
        gboxReadLicense.Text = MyNLS.GetNLString("MainForm.GroupReadLic", NLSErr)

        txtInputFile.Text = MyNLS.GetNLString("MainForm.FileReadText", NLSErr)
        'Gruppe Lizenz-Auswertung
        gboxLicenses.Text = MyNLS.GetNLString("MainForm.GroupLicsComputer", NLSErr)
        'Label Version                           'Label aktiv, Text Version : ___
        labVersion.Text = MyNLS.GetNLString("MainForm.LableVersion", NLSErr, "?")
        'Label Lizenz-Typ                         'Label aktiv, Text Lizenz-Type : ___
        labLicType.Text = MyNLS.GetNLString("MainForm.LableLicType", NLSErr, "?")
        'Label Gültig bis
        labVonBis.Text = ""


        ' Enter triggers Save and Escape triggers the close button with its save question.
        AcceptButton = btnSave
        CancelButton = btnAbbrechen

        ToolTip1.SetToolTip(btnPreferencePath, MyNLS.GetNLString("MainForm.BtnGlobPathTip", NLSErr))
        BtnPrefReset.Text = MyNLS.GetNLString("MainForm.BtnResetGlobal", NLSErr)
        ToolTip1.SetToolTip(BtnPrefReset, MyNLS.GetNLString("MainForm.BtnResetGlobalTip", NLSErr))
        ToolTip1.SetToolTip(btnOpenFile, MyNLS.GetNLString("MainForm.BtnLicFileTip", NLSErr))
        btnAbbrechen.Text = MyNLS.GetNLString("MainForm.BtnAbort", NLSErr)
        ToolTip1.SetToolTip(btnAbbrechen, MyNLS.GetNLString("MainForm.BtnAbortTip", NLSErr))
        ' Both buttons start disabled after a rebuild. They are enabled only by a user check
        ' change, a loaded license file, or a reread without a license version.
        btnReread.Enabled = False
        btnReread.Text = MyNLS.GetNLString("MainForm.BtnReread", NLSErr)
        ToolTip1.SetToolTip(btnReread, MyNLS.GetNLString("MainForm.BtnRereadTip", NLSErr))
        btnSave.Enabled = False
        btnSave.Text = MyNLS.GetNLString("MainForm.BtnSave", NLSErr)
        ToolTip1.SetToolTip(btnSave, MyNLS.GetNLString("MainForm.BtnSaveTip", NLSErr))
        btnInfo.Text = MyNLS.GetNLString("MainForm.BtnInfo", NLSErr)
        ToolTip1.SetToolTip(btnInfo, MyNLS.GetNLString("MainForm.BtnInfoTip", NLSErr))
        ToolTip1.SetToolTip(BtnPreferences, MyNLS.GetNLString("MainForm.BtnPreferencesTip", NLSErr))

        ' The legend colours match the row colours used in DisplayLicenseModel: light blue
        ' licensed, wheat not licensed, light green free, light pink error.
        TextBoxLicense.Text = MyNLS.GetNLString("MainForm.ListLegendLicensed", NLSErr)
        TextBoxLicense.BackColor = Color.LightBlue

        TextBoxNoLicense.Text = MyNLS.GetNLString("MainForm.ListLegendNotLicensed", NLSErr)
        TextBoxNoLicense.BackColor = Color.Wheat

        TextBoxFree.Text = MyNLS.GetNLString("MainForm.ListLegendFree", NLSErr)
        TextBoxFree.BackColor = Color.LightGreen

        TextBoxError.Text = MyNLS.GetNLString("MainForm.ListLegendError", NLSErr)
        TextBoxError.BackColor = Color.LightPink

        ' Without a detected SE version no license file can be evaluated, so the open button is
        ' disabled.
        If Tools.SEVersion = 0 Then
            btnOpenFile.Enabled = False
            labInstalledSEVersion.ForeColor = Color.DarkRed
        End If
        BtnPreferences.Visible = True
    End Sub

#End Region

#Region "License Handling"

    ''' <summary>
    ''' Does nothing unless an SE version was detected. It reads the computer licenses, loads the
    ''' tools, and then fills the list either with licensed tools or with an error row.
    ''' </summary>
    Private Sub FillForm(Tools As SEAddinTools)
        Dim MyToolPath As String = ""
        If Tools.SEVersion > 0 Then
            m_ComputerLics = New VALRETIATools_Licenses
            m_ComputerLics.ReadAllLicenses(Tools.SEVersion)
            If Tools.ToolPath = "" Then
                MyToolPath = MyNLS.GetNLString("ToolsInfo.NoTools", NLSErr)
                MsgBox(MyNLS.GetNLString("MainForm.NoTools", NLSErr, MyTools.ToolErrors), MsgBoxStyle.Exclamation)
                btnInfo.Enabled = False
            Else
                ' Load All Tools first
                Tools.LoadPBUSETools(Nothing, Nothing, False, MyNLS)
                ' Check for tool load Errors
                If Tools.ToolErrors <> "" Then
                    MsgBox(MyNLS.GetNLString("MainForm.ToolError", NLSErr) & vbNewLine & Tools.ToolErrors, MsgBoxStyle.Exclamation)
                End If
            End If

            ' Licenses are applied to tools only when tools exist, the licenses are valid, and
            ' they carry a version. In every other case the list is drawn with MyToolPath, which
            ' holds the "no tools" text only when the tool path was empty.
            If Tools.ToolPath <> "" And m_ComputerLics.ValidLicenses And m_ComputerLics.LicenseVersion > 0 Then
                gboxLicenses.Text = MyNLS.GetNLString("MainForm.GroupLicsComputer", NLSErr)
                Tools.SetAllToolLicenses(m_ComputerLics)
                DisplayLicenseModel(m_ComputerLics, "")
                ' Selecting the first row raises SelectedIndexChanged, which sets the preferences
                ' button for that tool.
                lvwProducts.Items(0).Selected = True
                m_IsRegLicenses = True
            Else
                gboxLicenses.Text = MyNLS.GetNLString("MainForm.GroupLicsComputer", NLSErr)
                DisplayLicenseModel(m_ComputerLics, MyToolPath)
                m_IsRegLicenses = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops any file licenses from the tools and reloads the computer licenses. It then reapplies
    ''' them and refreshes each tool's enabled state before redrawing.
    ''' </summary>
    Private Sub RereadFromRegistry()
        m_WaitForUserChanges = False
        txtInputFile.Text = MyNLS.GetNLString("MainForm.FileReadText", NLSErr)
        ' Clearing first means that tools licensed only by a loaded file lose that license before
        ' the computer licenses are applied.
        ClearToolLics()
        m_ComputerLics.ReadAllLicenses(MyTools.SEVersion)
        MyTools.SetAllToolLicenses(m_ComputerLics)
        MyTools.RefreshAllEnabled(MyTools.SEVersion)
        ' With a license version, the list matches what is stored, so Save and Reread are
        ' disabled. Without one, Reread stays enabled so the user can try again.
        If m_ComputerLics.LicenseVersion > 0 Then
            DisplayLicenseModel(m_ComputerLics, "")
            btnReread.Enabled = False
            btnSave.Enabled = False
        Else
            m_IsRegLicenses = True
            DisplayLicenseModel(m_ComputerLics, "")
            btnReread.Enabled = True
            btnSave.Enabled = False
        End If
        gboxLicenses.Text = MyNLS.GetNLString("MainForm.GroupLicsComputer", NLSErr)
        m_WaitForUserChanges = True
    End Sub

    ''' <summary>
    ''' File licenses are saved only when their version is above 0, and tool checks are written only
    ''' after that save succeeds. Computer licenses need only the checks. With neither source active
    ''' the result stays False.
    ''' </summary>
    Private Function StoreNewLicenses() As Boolean
        Dim Retval As Boolean
        If m_IsFileLicenses Then
            If m_FileLics.LicenseVersion > 0 Then
                Retval = m_FileLics.SaveAllLicenses
                If Retval Then
                    Retval = SaveToolChecksToReg(MyTools)
                End If
            End If
        ElseIf m_IsRegLicenses Then
            Retval = SaveToolChecksToReg(MyTools)
        End If
        m_WaitForUserChanges = True
        Return Retval
    End Function

    ''' <summary>
    ''' Writes each row's checkbox to its tool's enabled state. Rows for unlicensed tools with index
    ''' below 100 are left unchanged. Errors on one row are swallowed so the remaining rows are
    ''' still written, and the result is always True.
    ''' </summary>
    Private Function SaveToolChecksToReg(TheTools As SEAddinTools) As Boolean
        Dim Retval As Boolean = True
        For i As Integer = 0 To lvwProducts.Items.Count - 1
            Dim MyToolI As Integer = lvwProducts.Items(i).Tag
            Try
                If TheTools.Count > 0 And TheTools.ContainsKey(MyToolI) Then
                    Dim MyToolSE As Integer = TheTools.Item(MyToolI).ToolSEVersion
                    ' Index 100 and up marks the free tools listed by DisplayLicenseModel. Such
                    ' tools are enabled from the checkbox only when their SE version is 0 (any) or
                    ' equals the installed one. Otherwise they are disabled whatever the checkbox
                    ' shows. For example, tool 105 with version 0 follows its checkbox.
                    If MyToolI >= 100 Or TheTools.Item(MyToolI).LicenseStatus = SEAddinToolInfo.LicenseStatusEnum.LicenseOK Then
                        If MyToolSE = 0 Or MyToolSE = TheTools.SEVersion Then
                            TheTools.Item(MyToolI).SetEnabled(lvwProducts.Items(i).Checked)
                        Else
                            TheTools.Item(MyToolI).SetEnabled(False)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
        Return Retval
    End Function

    ''' <summary>
    ''' Reads and evaluates a license file. On success the file becomes the license source and Save
    ''' is enabled. On failure the list shows the reason and Save is disabled, while Reread stays
    ''' enabled so the computer licenses can be restored.
    ''' </summary>
    Private Sub OpenLicenseFile(InputFile As String)
        If m_FileLics Is Nothing Then m_FileLics = New VALRETIATools_Licenses
        Dim ReadText As String = ReadLicenseFile(InputFile)
        m_WaitForUserChanges = False
        ClearToolLics()
        gboxLicenses.Text = MyNLS.GetNLString("MainForm.GroupLicsFile", NLSErr)
        ' A positive result from EvaluateLicenseString counts as valid. The licenses are then tied
        ' to the installed SE version before they are given to the tools.
        If m_FileLics.EvaluateLicenseString(ReadText, MyTools.SEVersion) > 0 Then
            m_FileLics.ForceSEVersion(MyTools.SEVersion)
            m_IsFileLicenses = True
            m_IsRegLicenses = False
            btnSave.Enabled = True
            btnReread.Enabled = True
            MyTools.SetAllToolLicenses(m_FileLics)
            DisplayLicenseModel(m_FileLics, "")
        Else
            btnReread.Enabled = True
            gboxLicenses.Text = MyNLS.GetNLString("MainForm.GroupLicsFileError", NLSErr)
            ' A file made for an older SE version than the installed one gets a version message.
            ' Any other failure gets the general invalid-file message. The tools keep no licenses
            ' until a reread.
            If m_FileLics.LicenseFileVersion < MyTools.SEVersion Then
                DisplayLicenseModel(m_FileLics, MyNLS.GetNLString("MainForm.InvalidSolidEdgeVersion", NLSErr, m_FileLics.LicenseFileVersion.ToString))
                btnSave.Enabled = False
            Else
                DisplayLicenseModel(m_FileLics, MyNLS.GetNLString("MainForm.NoValidLicenseFile", NLSErr))
                btnSave.Enabled = False
            End If
        End If
        m_WaitForUserChanges = True
    End Sub

    ''' <summary>
    ''' Returns the decrypted first data line joined with the remaining lines, each of which is
    ''' prefixed with "#".
    ''' </summary>
    Public Function ReadLicenseFile(FileName As String) As String
        Dim LicStream As System.IO.FileStream = New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
        Dim LicReader As System.IO.StreamReader = New System.IO.StreamReader(LicStream)
        Dim Retval As String = ""
        Dim ValCode0 As String
        Dim NextLine As String = ""
        ' Leading lines that start with ";" are skipped. The first other line is the encrypted
        ' code.
        Do
            ValCode0 = LicReader.ReadLine
        Loop While ValCode0.StartsWith(";")
        ' For example, the lines ";x", "K", "A", "B" give DecryptText("K") & "#A#B".
        Do Until LicReader.EndOfStream
            NextLine = NextLine & "#" & LicReader.ReadLine
        Loop
        LicReader.Close()
        LicStream.Close()
        ' Only the first data line is decrypted. The "#"-joined rest is appended unchanged.
        Retval = MOD_Crypt.DecryptText(ValCode0) & NextLine
        Return Retval
    End Function

    ''' <summary>
    ''' Passing Nothing removes the licenses from all tools, so no old license state remains before
    ''' a new source is applied.
    ''' </summary>
    Private Sub ClearToolLics()
        MyTools.SetAllToolLicenses(Nothing)
    End Sub

    ''' <summary>
    ''' Sets the version and type labels from the given licenses, then rebuilds the list. A
    ''' non-empty ErrorString replaces the list with a single error row. Otherwise rows are added in
    ''' this order: licensed tools, unlicensed tools, and free tools from index 100.
    ''' </summary>
    Private Sub DisplayLicenseModel(VALRETIALics As VALRETIATools_Licenses, ErrorString As String)
        Dim tstr As String
        If VALRETIALics.LicenseVersion = 0 Then
            labVersion.Text = MyNLS.GetNLString("MainForm.LableVersion", NLSErr, "?")
        Else
            ' When the file version and the license version differ, both are shown. For example,
            ' 12 and 11 give "12  ((11))".
            If VALRETIALics.LicenseFileVersion > 0 And VALRETIALics.LicenseFileVersion <> VALRETIALics.LicenseVersion Then
                tstr = VALRETIALics.LicenseFileVersion.ToString & "  ((" & VALRETIALics.LicenseVersion.ToString & "))"
                labVersion.Text = MyNLS.GetNLString("MainForm.LableVersion", NLSErr, tstr)
            Else
                labVersion.Text = MyNLS.GetNLString("MainForm.LableVersion", NLSErr, VALRETIALics.LicenseVersion.ToString)
            End If
            If Not VALRETIALics.ValidLicenses Then
                labVersion.Text = labVersion.Text & ":: Error"
                labVersion.ForeColor = Color.Red
            End If
        End If
        Select Case VALRETIALics.LicenseForm
            Case VALRETIATools_Licenses.eLicenseForm.Demo
                labLicType.Text = MyNLS.GetNLString("MainForm.LableLicType", NLSErr, VALRETIALics.LicenseFormName)
                labVonBis.Text = MyNLS.GetNLString("MainForm.LableLicDates", NLSErr, _
                                                   FormatDateTime(VALRETIALics.LicenseValidFrom, DateFormat.ShortDate), _
                                                   FormatDateTime(VALRETIALics.LicenseValidTo, DateFormat.ShortDate))
                ' The end date counts as a full day. With a valid-to date of the 10th, the label
                ' stays green until midnight at the end of the 10th.
                If Now >= VALRETIALics.LicenseValidFrom And Now < VALRETIALics.LicenseValidTo.AddDays(1) Then
                    labVonBis.ForeColor = Color.Green
                Else
                    labVonBis.ForeColor = Color.Red
                End If
            Case VALRETIATools_Licenses.eLicenseForm.Subscription
                labLicType.Text = MyNLS.GetNLString("MainForm.LableLicType", NLSErr, VALRETIALics.LicenseFormName)
                labVonBis.Text = MyNLS.GetNLString("MainForm.LableLicSubscrDates", NLSErr, _
                                                   FormatDateTime(VALRETIALics.LicenseValidTo, DateFormat.ShortDate), _
                                                   VALRETIALics.DaysToLicenseEnd(Now).ToString)
                If Now >= VALRETIALics.LicenseValidFrom And Now < VALRETIALics.LicenseValidTo.AddDays(1) Then
                    labVonBis.ForeColor = Color.Green
                Else
                    labVonBis.ForeColor = Color.Red
                End If
            Case VALRETIATools_Licenses.eLicenseForm.Normal
                labLicType.Text = MyNLS.GetNLString("MainForm.LableLicType", NLSErr, VALRETIALics.LicenseFormName)
                labVonBis.Text = ""
            ' Unknown clears the list but still goes on to rebuild it below. Undefined exits
            ' before the list is touched again.
            Case VALRETIATools_Licenses.eLicenseForm.Unknown
                labLicType.Text = MyNLS.GetNLString("MainForm.LableInvalidLicType", NLSErr)
                labVonBis.Text = ""
                lvwProducts.Items.Clear()
            Case VALRETIATools_Licenses.eLicenseForm.Undefined
                labLicType.Text = MyNLS.GetNLString("MainForm.LableNoLicenses", NLSErr, CType(VALRETIALics.LicenseForm, Integer))
                labVonBis.Text = ""
                lvwProducts.Items.Clear()
                Exit Sub
        End Select
        lvwProducts.CheckBoxes = True
        lvwProducts.View = View.Details
        lvwProducts.FullRowSelect = True
        lvwProducts.ShowItemToolTips = True
        lvwProducts.Items.Clear()
        lvwProducts.FullRowSelect = True
        ' Column titles and widths both come from the language file, so each language can size its
        ' own columns.
        If ErrorString = "" And Not MyTools Is Nothing Then
            lvwProducts.Columns.Clear()
            lvwProducts.Columns.Add(MyNLS.GetNLString("MainForm.ListColName", NLSErr), MyNLS.GetNLInt("MainForm.ListColNameWidth", NLSErr), HorizontalAlignment.Left)
            lvwProducts.Columns.Add(MyNLS.GetNLString("MainForm.ListColID", NLSErr), MyNLS.GetNLInt("MainForm.ListColIDWidth", NLSErr), HorizontalAlignment.Center)
            lvwProducts.Columns.Add(MyNLS.GetNLString("MainForm.ListColVersion", NLSErr), MyNLS.GetNLInt("MainForm.ListColVersionWidth", NLSErr), HorizontalAlignment.Center)
            lvwProducts.Columns.Add(MyNLS.GetNLString("MainForm.ListColTool", NLSErr), MyNLS.GetNLInt("MainForm.ListColToolWidth", NLSErr), HorizontalAlignment.Left)

            ' Invalid licenses show their error text in the date label. Free tools from index 100
            ' are still listed below.
            If VALRETIALics Is Nothing Then
                labLicType.Text = MyNLS.GetNLString("MainForm.LableNoLicenses", NLSErr)
                labVonBis.Text = ""
                lvwProducts.Items.Clear()
            ElseIf Not VALRETIALics.ValidLicenses Then
                labLicType.Text = MyNLS.GetNLString("MainForm.LableNoLicenses", NLSErr)
                labVonBis.Text = VALRETIALics.LicenseErrorText
                lvwProducts.Items.Clear()
            Else
                ' Licensed rows are added only while the license has days left. Each row uses the
                ' license name until the matching tool is found, and a pink row marks a license
                ' whose tool did not load.
                If VALRETIALics.ValidLicenses AndAlso VALRETIALics.DaysToLicenseEnd(Now) > 0 Then
                    Dim TN As String
                    Dim LicInfo As VALRETIATools_Licenses.tLicense
                    For i As Integer = 0 To VALRETIALics.MaxIndex - 1
                        LicInfo = VALRETIALics(i)
                        TN = LicInfo.LicName
                        If TN <> "" Then
                            Try
                                Dim MyItem As New ListViewItem(LicInfo.LicName)
                                ' The Tag stores the license index, which is also the MyTools key
                                ' used by the checkbox, info and save code.
                                MyItem.Tag = VALRETIALics(i).LicIndex

                                MyItem.SubItems.Add(LicInfo.LicIndex.ToString)


                                If Not MyTools.ContainsKey(LicInfo.LicIndex) Then
                                    MyItem.BackColor = Color.LightPink
                                    MyItem.ToolTipText = MyNLS.GetNLString("MainForm.ToolNotFound", NLSErr)
                                    MyItem.Checked = False
                                Else
                                    MyItem.Text = MyTools.Item(LicInfo.LicIndex).ToolName
                                    MyItem.SubItems.Add(MyTools.Item(LicInfo.LicIndex).ToolSEVersion.ToString)
                                    MyItem.SubItems.Add(MyTools.Item(LicInfo.LicIndex).AsmName)
                                    MyItem.Checked = MyTools.Item(LicInfo.LicIndex).Enabled
                                    MyItem.ToolTipText = GetVersionString(MyTools.Item(LicInfo.LicIndex))
                                    MyItem.ToolTipText &= vbNewLine & " " & GetLicenseString(MyTools.Item(LicInfo.LicIndex))
                                    ' A tool built for another SE version is shown unchecked and
                                    ' in red, with the version problem added to its tooltip, even
                                    ' when it is enabled.
                                    If MyTools.SEVersion = MyTools.Item(LicInfo.LicIndex).ToolSEVersion Then
                                        MyItem.Checked = MyTools.Item(LicInfo.LicIndex).Enabled
                                    Else
                                        MyItem.Checked = False
                                        MyItem.ToolTipText &= vbNewLine & " " & MyNLS.GetNLString("ToolsInfo.WrongToolVersion", NLSErr, MyTools.Item(LicInfo.LicIndex).ToolSEVersion)
                                        MyItem.ForeColor = Color.Red
                                    End If
                                    MyItem.BackColor = Color.LightBlue
                                End If
                                lvwProducts.Items.Add(MyItem)
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
                Application.DoEvents()
                ' Adds every tool that needs a license but lacks a valid one, unchecked.
                ' lvwProducts_ItemChecked later refuses checks on these rows.
                For i As Integer = 0 To MyTools.Count - 1
                    Dim ToolI As SEAddinToolInfo = MyTools.Values(i)
                    With ToolI
                        If .NeedsLicense And (.LicenseStatus <> SEAddinToolInfo.LicenseStatusEnum.LicenseOK) Then
                            Try
                                Dim MyItem As New ListViewItem(.ToolName)
                                MyItem.Tag = .ToolIndex
                                MyItem.SubItems.Add(.ToolIndex.ToString)
                                MyItem.Checked = False
                                MyItem.SubItems.Add(.ToolSEVersion.ToString)
                                MyItem.SubItems.Add(.AsmName)
                                MyItem.ToolTipText = GetVersionString(ToolI)
                                MyItem.ToolTipText &= vbNewLine & " " & GetLicenseString(ToolI)
                                If MyTools.SEVersion = .ToolSEVersion Then
                                    MyItem.ForeColor = Color.Gray
                                Else
                                    MyItem.ToolTipText &= vbNewLine & " " & MyNLS.GetNLString("ToolsInfo.WrongToolVersion", NLSErr, .ToolSEVersion)
                                    MyItem.ForeColor = Color.Red
                                End If
                                MyItem.BackColor = Color.Wheat
                                lvwProducts.Items.Add(MyItem)
                            Catch ex As Exception

                            End Try
                        End If
                    End With
                Next
            End If
            Application.DoEvents()
            ' Free tools are expected at consecutive keys from 100. The loop stops at the first
            ' missing key, so with keys 100, 101 and 103, only 100 and 101 are listed.
            For i As Integer = 100 To 200
                If Not MyTools.ContainsKey(i) Then Exit For
                Dim ToolI As SEAddinToolInfo = MyTools.Item(i)
                Dim MyItem As New ListViewItem(ToolI.ToolName)
                MyItem.Tag = i
                MyItem.SubItems.Add("-")
                MyItem.SubItems.Add(ToolI.ToolSEVersion.ToString)
                MyItem.Checked = MyTools.Item(i).Enabled
                MyItem.BackColor = Color.LightGreen
                MyItem.ToolTipText = GetVersionString(MyTools.Item(i))
                MyItem.ToolTipText &= vbNewLine & " " & GetLicenseString(MyTools.Item(i))
                MyItem.SubItems.Add(ToolI.AsmName)

                ' Version 0 means the tool runs on any SE version. Only a different nonzero
                ' version forces the row unchecked and red.
                If MyTools.SEVersion = MyTools.Item(i).ToolSEVersion Or MyTools.Item(i).ToolSEVersion = 0 Then
                    MyItem.Checked = MyTools.Item(i).Enabled
                Else
                    MyItem.Checked = False
                    MyItem.ToolTipText &= vbNewLine & " " & MyNLS.GetNLString("ToolsInfo.WrongToolVersion", NLSErr, MyTools.Item(i).ToolSEVersion)
                    MyItem.ForeColor = Color.Red
                End If
                lvwProducts.Items.Add(MyItem)
            Next
        Else
            ' The error view has no checkboxes and one fixed-width column holding the error text.
            lvwProducts.CheckBoxes = False
            lvwProducts.Columns.Clear()
            lvwProducts.Columns.Add(MyNLS.GetNLString("MainForm.ToolError", NLSErr), 340, HorizontalAlignment.Left)
            Dim MyItem As New ListViewItem(ErrorString)

            lvwProducts.Items.Add(MyItem)
        End If

    End Sub

    ''' <summary>
    ''' Returns the tool description. When the assembly version text has a comma, its first two
    ''' comma-separated parts are also added through "MainForm.ListTT". For example, "A,B,C" passes
    ''' "A" and "B".
    ''' </summary>
    Private Function GetVersionString(TInfo As SEAddinToolInfo) As String
        Dim verstr As String = TInfo.AsmVersion
        Dim verparts As String()
        verparts = verstr.Split(",")
        Dim Retval As String = TInfo.ToolDescription
        ' Without a comma there is only one part, and the tooltip shows just the description.
        If verparts.Length > 1 Then
            Retval = Retval & vbNewLine & vbNewLine & MyNLS.GetNLString("MainForm.ListTT", NLSErr, verparts(0), verparts(1))
        End If
        Return Retval
    End Function

    ''' <summary>
    ''' Maps a tool's license state to its display text. Free tools get the "free" legend text, and
    ''' LicenseNotFound or any unlisted status gives an empty string.
    ''' </summary>
    Private Function GetLicenseString(TInfo As SEAddinToolInfo) As String
        If TInfo.NeedsLicense Then
            Select Case TInfo.LicenseStatus
                Case SEAddinToolInfo.LicenseStatusEnum.LicenseOK
                    Return MyNLS.GetNLString("MainForm.LicOK", NLSErr)
                Case SEAddinToolInfo.LicenseStatusEnum.LicenseInvalid
                    Return MyNLS.GetNLString("MainForm.LicInvalid", NLSErr)
                Case SEAddinToolInfo.LicenseStatusEnum.LicenseDateFail
                    Return MyNLS.GetNLString("MainForm.LicDate", NLSErr)
                Case SEAddinToolInfo.LicenseStatusEnum.LicenseNoTool
                    Return MyNLS.GetNLString("MainForm.LicTool", NLSErr)
                Case SEAddinToolInfo.LicenseStatusEnum.LicenseVersionFail
                    Return MyNLS.GetNLString("MainForm.LicVers", NLSErr)
                ' LicenseNotFound has no text of its own and falls through to the empty result.
                Case SEAddinToolInfo.LicenseStatusEnum.LicenseNotFound
            End Select
        Else
            Return MyNLS.GetNLString("MainForm.ListLegendFree", NLSErr)
        End If
        Return ""
    End Function

#End Region

End Class
