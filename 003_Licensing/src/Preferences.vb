Option Explicit On

Imports VALRETIA.Framework
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports System.Xml.Serialization
Imports System.IO

Friend NotInheritable Class Preferences
    Friend Property ProgramOptions As MyProgramOptions
    Friend Property Tools As SEAddinTools
    Friend Property ToolIndex As Integer
    ''' <summary>
    ''' True only when the file was read and every version matched.
    ''' </summary>
    Friend ReadOnly Property IsInitialized As Boolean
        Get
            Return _IsInitialized
        End Get
    End Property
    Friend Property EditMode As Boolean
    Friend Property ToolName As String = ""
    Friend Property MsgNLS As VALRETIA.Framework.Text.NLS


    Dim _ToolOptions As VALRETIA.Framework.Config.ProgramOptions
    Dim _IsInitialized As Boolean = False
    Dim _ValueWasChanged As Boolean = False

    ''' <summary>
    ''' ProgramOptions, Tools, ToolIndex and MsgNLS must be set before this call and before the form
    ''' is shown.
    ''' </summary>
    Friend Sub InitForm()
        InitFormAndOptions()
    End Sub

    Private Sub Form_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        InitFormPosition()

    End Sub

    Private Sub Preferences_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'Saves the form-position in user.config
        With ProgramOptions.PrivateConfig
            .PrefsFormTop = Me.Top
            .PrefsFormLeft = Me.Left
            .PrefsFormWidth = Me.Width
            .PrefsFormHeight = Me.Height
        End With
        ' The stored values are clamped to the current screens before they are saved.
        CorrectWindowPositions()
        ProgramOptions.SaveMyUserChanges()
    End Sub

    ''' <summary>
    ''' The Cancel DialogResult set in the designer closes the form, so there is nothing to do here.
    ''' </summary>
    Private Sub BntAbort_Click(sender As System.Object, e As System.EventArgs) Handles BntAbort.Click

    End Sub


    Private Sub BtnSave_Click(sender As System.Object, e As System.EventArgs) Handles BtnSave.Click
        Dim SaveIt As MsgBoxResult
        Dim NLSErr As Integer
        SaveIt = MsgBox(MsgNLS.GetNLString("Preferences.PrefSaveWarning", NLSErr), MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
        If SaveIt = MsgBoxResult.Yes Then
            ' A failed save shows the message and leaves the dialog open.
            Try
                _ToolOptions.SaveUserChanges()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If

    End Sub

#Region "Forminitalisierung"

    Private Sub InitFormPosition()
        'set the window position
        With ProgramOptions.PrivateConfig
            'If the window is outside the actual screenarea (e.g. because the added screen where it opened on is removed)
            'then set it to actual main-screen
            CorrectWindowPositions()
            Me.Top = .PrefsFormTop
            Me.Left = .PrefsFormLeft
            Me.Width = .PrefsFormWidth
            Me.Height = .PrefsFormHeight
        End With
    End Sub


    Private Sub InitFormAndOptions()

        Dim NLSErr As Integer
        Dim GlobSettingsFound As Boolean
        Dim DefaultSettingsFound As Boolean

        'Controlnames aus NLS
        BtnSave.Text = MsgNLS.GetNLString("Preferences.ButtonSave", NLSErr)
        BntAbort.Text = MsgNLS.GetNLString("Preferences.ButtonAbort", NLSErr)
        ' The Save button stays off until edit mode is confirmed below.
        BtnSave.Enabled = False

        _IsInitialized = False
        Dim SetErrString As String

        Dim tool As SEAddinToolInfo = Tools.Item(ToolIndex)
        Me.Text = MsgNLS.GetNLString("Preferences.PrefTitle", NLSErr, ToolName)
        'The path set by AddinsManager
        LblPrefPath.Text = tool.GlobalPrefsFileIn(Tools.GlobalPreferencesPath)
        'Can we find a setting in the Usersettings (=EditMode)?
        GlobSettingsFound = LblPrefPath.Text <> ""
        'Do we have a found a default setting?
        DefaultSettingsFound = tool.GlobalPrefsFileIn(Tools.DefaultGlobalPreferencesPath) <> ""
        'Initialise the Programoptions class for our tool (user.config)
        _ToolOptions = New VALRETIA.Framework.Config.ProgramOptions(tool.ToolShortName)
        _ToolOptions.GlobalOptType = Global.VALRETIA.Framework.Config.ProgramOptions.OptTypeGlobal.NoOpt
        _ToolOptions.PrivateOptType = Global.VALRETIA.Framework.Config.ProgramOptions.OptTypePrivate.NoOpt
        ' Edit mode needs a user path and also a path that differs from the default one. Otherwise
        ' the defaults are only shown and cannot be saved.
        If GlobSettingsFound And Tools.GlobalPreferencesPath <> Tools.DefaultGlobalPreferencesPath Then
            EditMode = True
            BtnSave.Enabled = True
            LblStatus.Text = MsgNLS.GetNLString("Preferences.PrefFound", NLSErr, tool.ToolGlobalPrefsFile)
            _ToolOptions.PrivatePath = Tools.GlobalPreferencesPath
        Else
            'Policy Modus. Keine Eingaben möglich bzw. nicht vorgesehen
            EditMode = False
            BtnSave.Enabled = False
            If DefaultSettingsFound Then
                'Globale Usersettings nicht gefunden: Default wird angezeigt!
                LblStatus.Text = MsgNLS.GetNLString("Preferences.PrefNotFound", NLSErr, tool.ToolGlobalPrefsFile)
                LblPrefPath.Text = Tools.DefaultGlobalPreferencesPath
                ' The defaults file is the tool's preferences file found in the default folder.
                _ToolOptions.GlobalFileName = tool.GlobalPrefsFileIn(Tools.DefaultGlobalPreferencesPath)
            Else
                'Kein Default-Pref-File -> Fehler
                MsgBox(MsgNLS.GetNLString("Preferences.PrefDefaultNotFound", NLSErr, Tools.DefaultGlobalPreferencesPath & "\" & tool.ToolGlobalPrefsFile), MsgBoxStyle.Exclamation)
            End If
        End If

        SetErrString = ""
        If GlobSettingsFound Or DefaultSettingsFound Then
            ' The designer's two placeholder tabs are removed. Tab i, the name at i and the type
            ' at i must line up, because the grid is fetched back as control 0 of tab i.
            TabControl1.TabPages.Clear()
            For i As Integer = 0 To tool.ToolGlobalPrefTypes.Count - 1
                Dim prefobj As Object
                prefobj = Activator.CreateInstance(tool.ToolGlobalPrefTypes(i))
                If EditMode Then
                    'Add all the objects including their datastructures to ToolOptions
                    _ToolOptions.AddPrivateOption(prefobj)
                Else
                    _ToolOptions.AddGlobalOption(prefobj)
                End If

                'Add a new tabpage + propertygrid
                TabControl1.TabPages.Add(tool.ToolGlobalPrefNames(i))
                TabControl1.TabPages.Item(i).Controls.Add(New PropertyGrid)

                'init the property grid
                With CType(TabControl1.TabPages.Item(i).Controls.Item(0), PropertyGrid)
                    .Dock = DockStyle.Fill
                    .HelpBackColor = Color.LightBlue
                    .SelectedObject = prefobj
                    .PropertySort = PropertySort.Categorized
                    AddHandler .PropertyValueChanged, AddressOf PropValueChanged
                End With
            Next
            ' The options are all added before the file is read. This reads the private file in
            ' edit mode and the global file otherwise.
            If EditMode Then
                _IsInitialized = _ToolOptions.InitializePrivate()
                SetErrString = _ToolOptions.PrivateError
            Else
                _IsInitialized = _ToolOptions.InitializeGlobal(False)
                SetErrString = _ToolOptions.GlobalError
            End If
        End If


        If _IsInitialized Then
            'Check the version
            Dim VersionErrors As String = ""
            For i As Integer = 0 To tool.ToolGlobalPrefTypes.Count - 1
                Dim LoadedOptions As Object
                Dim CodeVersion As Integer
                Dim FileVersion As Integer

                If EditMode Then
                    LoadedOptions = _ToolOptions.GetPrivateOptionByType(tool.ToolGlobalPrefTypes(i))
                Else
                    LoadedOptions = _ToolOptions.GetGlobalOptionByType(tool.ToolGlobalPrefTypes(i))
                End If

                'Check if the Prefversion changed(reale code-version)
                Try
                    ' Locals declared in a loop without an initializer keep their value between
                    ' passes. If a conversion fails, the value is 0 on the first pass and the
                    ' previous type's value after that. A type without these members is caught
                    ' here without any message.
                    CodeVersion = CInt(LoadedOptions.ToolPrefsVersion)
                Catch ex As Exception
                End Try
                'Check if the Prefversion changed(version in Userconfig files)
                Try
                    FileVersion = CInt(LoadedOptions.FilePrefsVersion)
                Catch ex As Exception
                End Try

                ' All mismatches are gathered into one message. Any mismatch leaves IsInitialized
                ' False even though the file was read.
                If FileVersion <> CodeVersion Then
                    VersionErrors &= MsgNLS.GetNLString("Preferences.PrefWrongVersionInfo", NLSErr, CodeVersion, FileVersion)
                End If
            Next
            If String.IsNullOrEmpty(VersionErrors) Then
                _IsInitialized = True
            Else
                _IsInitialized = False
                VersionErrors = MsgNLS.GetNLString("Preferences.PrefWrongVersion", NLSErr, If(EditMode, _ToolOptions.PrivateFileName, _ToolOptions.GlobalFileName)) & vbCrLf & VersionErrors
                MsgBox(VersionErrors, MsgBoxStyle.Exclamation)
            End If
        Else
            ' Nothing is reported here when neither file was found, because that case was already
            ' reported above.
            If GlobSettingsFound Or DefaultSettingsFound Then
                'Fehler beim Lesen des Prefs-Files
                MsgBox(MsgNLS.GetNLString("Preferences.PrefReadError", NLSErr, LblPrefPath.Text, SetErrString), MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub

    Private Sub PropValueChanged(ByVal s As System.Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs)
        Dim PrefGrid As System.Windows.Forms.PropertyGrid = DirectCast(s, System.Windows.Forms.PropertyGrid)
        'Do not allow the user to modify the Filepref value in the property-grid
        'Instead - write the value which we stored in the prefsclass
        If e.ChangedItem.Label = "FilePrefsVersion" Then
            Try
                PrefGrid.ActiveControl.Text = CType(PrefGrid.SelectedObject.ToolPrefsVersion, String)
            Catch ex As Exception

            End Try
        Else
            _ValueWasChanged = True
            ' Saving is enabled only in edit mode, so a change to the read-only defaults does
            ' nothing.
            If EditMode Then
                BtnSave.Enabled = True
            End If
        End If

    End Sub

    'Überprüfung der Fensterposition und Größe
    Private Function CorrectWindowPositions() As Boolean
        'True: if something was changed
        Dim retval As Boolean
        'Bestimmung der Bildschirme, die im kombinierten Fenster liegen
        Dim Links As Integer = 0
        Dim Rechts As Integer = 1
        Dim Oben As Integer = 0
        Dim Unten As Integer = 1
        retval = False
        For idx As Integer = 0 To Screen.AllScreens.Count - 1
            With Screen.AllScreens(idx)
                If idx = 0 Then
                    Links = .WorkingArea.Left
                    Rechts = .WorkingArea.Right
                    Oben = .WorkingArea.Top
                    Unten = .WorkingArea.Bottom
                Else
                    If Links > .WorkingArea.Left Then Links = .WorkingArea.Left
                    If Rechts < .WorkingArea.Right Then Rechts = .WorkingArea.Right
                    If Oben > .WorkingArea.Top Then Oben = .WorkingArea.Top
                    If Unten < .WorkingArea.Bottom Then Unten = .WorkingArea.Bottom
                End If
            End With
        Next


        'If the window is outside the actual screenarea (e.g. because the added screen where it opened on is removed)
        'then set it to actual main-screen
        With ProgramOptions.PrivateConfig
            'First correct the width and height
            If (.PrefsFormHeight > Unten - Oben) Then
                .PrefsFormHeight = Unten - Oben - 50
                retval = True
            End If
            If (.PrefsFormWidth > Rechts - Links) Then
                .PrefsFormWidth = Rechts - Links - 50
                retval = True
            End If
            'Die Position, so, dass mindestens 50px sichtbar sind
            If .PrefsFormTop < Oben Then
                .PrefsFormTop = Oben
                retval = True
            ElseIf .PrefsFormTop >= Unten - 50 Then
                .PrefsFormTop = Unten - 50
                retval = True
            End If
            If .PrefsFormLeft < Links Then
                .PrefsFormLeft = Links
                retval = True
            ElseIf .PrefsFormLeft >= Rechts - 50 Then
                .PrefsFormLeft = Rechts - 50
                retval = True
            End If
        End With
        Return retval
    End Function

#End Region

End Class
