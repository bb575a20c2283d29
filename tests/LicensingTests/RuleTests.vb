Imports System.IO
Imports Microsoft.Win32
Imports Licensing
Imports VALRETIA.Framework.Text

''' <summary>
''' The rules the licence manager's jobs rest on: global path fallbacks, licence file reading and
''' refusal, window bounds, product list checks and Save, preferences modes and version check.
''' </summary>
<TestFixture>
Public Class RuleTests
    Inherits LicensingTestBase

    ''' <summary>
    ''' The exact English texts the start-up checks are compared with. Where both appear, the
    ''' fallback notice comes before the note that the default folder is missing.
    ''' </summary>
    Private Const USE_DEFAULT As String = "The global preferences path cannot be read. The default path is used."
    Private Const NO_DEFAULT As String = "The default global preferences path does not exist."
    ''' <summary>
    ''' A UNC path the tests expect to be unreachable. With no usable offline copy, it falls back to
    ''' the default just as a missing folder does.
    ''' </summary>
    Private Const NETWORK_PATH As String = "\\server\share\prefs"

    ''' <summary>
    ''' Holds the window opened last, so assertions after StartMessages can inspect it; the base
    ''' class disposes every opened form in TearDown.
    ''' </summary>
    Private Main As frmMain

    ''' <summary>Opens the window with the saved global path (Nothing: as it is) and returns the start messages.</summary>
    Private Function StartMessages(ByVal Saved As String) As String()
        ' Nothing leaves the saved value as an earlier step set it, so a test can change other
        ' registry values (such as the sync date) and reopen with the same path.
        If Saved IsNot Nothing Then SetGlobalPath(Saved)
        ' Cleared before each opening so the returned array holds only this window's start
        ' messages, not those of earlier windows in the same test.
        Dialogs.Texts.Clear()
        Main = OpenMain()
        Return Dialogs.Texts.ToArray
    End Function

    <Test>
    Public Sub Texts_OfACultureWithoutFile_AreTheDefaultLanguage()
        ' No language file exists for fr-FR. The load error names the missing file, the texts stay
        ' German and the language menu keeps Deutsch checked.
        Registry.SetValue(USER_KEY, "DefaultCulture", "fr-FR")
        Main = OpenMain()

        Assert.That(Dialogs.Texts(0), Does.StartWith("Error while loading texts").And.Contain("Licensing_lan_fr-FR.txt"))
        Assert.That(Main.btnSave.Text, [Is].EqualTo("Speichern"))
        Dim Menu As ToolStripItemCollection = Main.ToolStripMenuItem1.DropDownItems
        ' Each item is rendered as its text plus "*" when checked, so the expected array fixes
        ' both the order of the entries and which one is checked.
        Assert.That(Menu.Cast(Of ToolStripMenuItem).Select(Function(M) M.Text & If(M.Checked, "*", "")), [Is].EqualTo({"Deutsch*", "English"}))
    End Sub

    <Test>
    Public Sub GlobalPath_FallsBackToTheDefault()
        ' An empty saved path means the default, here missing; a missing folder or an unreachable
        ' network path without offline copy falls back to it.
        Assert.That(StartMessages(""), [Is].EqualTo({NO_DEFAULT}))
        ' A saved path that does not exist gives two messages in order; the empty path above gives
        ' only the second.
        Assert.That(StartMessages(Path.Combine(Temp, "gone")), [Is].EqualTo({USE_DEFAULT, NO_DEFAULT}))
        Assert.That(StartMessages(NETWORK_PATH), [Is].EqualTo({USE_DEFAULT, NO_DEFAULT}))
        ' Main is the window from the network path case just above.
        Assert.That(ToolsOf(Main).GlobalPreferencesPath, [Is].EqualTo(ToolsOf(Main).DefaultGlobalPreferencesPath))

        ' Once the default folder exists, an empty saved path opens without any message.
        Directory.CreateDirectory(ToolsOf(Main).DefaultGlobalPreferencesPath)
        Assert.That(StartMessages(""), [Is].Empty)

        ' An existing local folder is used and clears the offline state.
        Dim Local As String = Directory.CreateDirectory(Path.Combine(Temp, "prefs")).FullName
        ' A sync date is recorded first so the test can show that using a reachable local folder
        ' resets it to an empty string.
        Registry.SetValue(VersionKey(TEST_SE), "GlobalsLastSyncDate", Now.ToString)
        Assert.That(StartMessages(Local), [Is].Empty)
        Assert.That(ToolsOf(Main).GlobalPreferencesPath, [Is].EqualTo(Local))
        Assert.That(Registry.GetValue(VersionKey(TEST_SE), "GlobalsLastSyncDate", Nothing), [Is].EqualTo(""))
    End Sub

    <Test>
    Public Sub GlobalPath_UnreachableNetworkPath_UsesTheOfflineCopy()
        ' The offline copy sits in the per-user folder under Temp, which SetUpHost made the config
        ' home; the folder alone is not enough, a recorded sync date is also needed.
        Directory.CreateDirectory(Path.Combine(Temp, "VALRETIA", "VALRETIA_Tools", "Offline"))
        ' Five hours back; the message reports it in whole hours as "5 hours ago".
        Registry.SetValue(VersionKey(TEST_SE), "GlobalsLastSyncDate", Now.AddHours(-5).ToString)

        Assert.That(StartMessages(NETWORK_PATH), [Is].EqualTo({"The global preferences path cannot be reached. The offline copy is used (last synchronised 5 hours ago)."}))
        ' The text box still shows the saved network path while the tools read from the offline
        ' copy.
        Assert.That(Main.txtGlobalPref.Text, [Is].EqualTo(NETWORK_PATH))
        Assert.That(ToolsOf(Main).GlobalPreferencesPath, Does.EndWith("Offline"))
        ' The offline state is kept in the registry as the string "True".
        Assert.That(Registry.GetValue(VersionKey(TEST_SE), "GlobalsOffline", Nothing), [Is].EqualTo("True"))

        ' A sync date in the future (a clock change) is set to now.
        Registry.SetValue(VersionKey(TEST_SE), "GlobalsLastSyncDate", Now.AddHours(3).ToString)
        ' Nothing keeps the network path saved above, so the same unreachable path is checked with
        ' the future date.
        StartMessages(Nothing)
        ' A date 3 hours ahead gives -3, so the hours are taken before the stored date is reset to
        ' now.
        Assert.That(ToolsOf(Main).OfflineHours, [Is].EqualTo(-3))
        Dim Synced As Date = CDate(Registry.GetValue(VersionKey(TEST_SE), "GlobalsLastSyncDate", Nothing))
        ' One minute of tolerance covers the time between writing and reading the date.
        Assert.That(Synced, [Is].EqualTo(Now).Within(TimeSpan.FromMinutes(1)))

        ' Without a recorded sync (a partial copy) the offline copy is not used: the default is.
        Registry.SetValue(VersionKey(TEST_SE), "GlobalsLastSyncDate", "")
        ' With an empty sync date the offline folder still exists, yet both fallback messages
        ' appear.
        Assert.That(StartMessages(Nothing), [Is].EqualTo({USE_DEFAULT, NO_DEFAULT}))
        Assert.That(ToolsOf(Main).GlobalPreferencesPath, [Is].EqualTo(ToolsOf(Main).DefaultGlobalPreferencesPath))
    End Sub

    <Test>
    Public Sub LicenceFile_SkipsComments_DecryptsHeader_AppendsTheRest()
        ' Skipped comment lines come first, then the encrypted header, then body lines. For
        ' example, {";one", ";two", crypt("HEAD"), "a", ";b"} gives "HEAD#a#;b": leading ";" lines
        ' are dropped, the header is decrypted, and later lines, even ";b", are joined with "#".
        Dim LicFile As String = Path.Combine(Temp, "test.lic")
        File.WriteAllLines(LicFile, {";one", ";two", MOD_Crypt.CryptText("HEAD"), "a", ";b"})
        ' ReadLicenseFile works on a window that was never shown.
        Using Form As New frmMain
            Assert.That(Form.ReadLicenseFile(LicFile), [Is].EqualTo("HEAD#a#;b"))
        End Using
    End Sub

    <Test>
    Public Sub LicenceFile_WithoutHostVersion_IsNotValid()
        ' Version 0 counts as no host version: the label says so and the Open button is disabled.
        SetHostVersion(0)
        Main = OpenMain()
        Assert.That(Main.labInstalledSEVersion.Text, Does.EndWith("no Solid Edge version found"))
        Assert.That(Main.btnOpenFile.Enabled, [Is].False)
        Dim LicFile As String = Path.Combine(Temp, "test.lic")
        File.WriteAllLines(LicFile, {MOD_Crypt.CryptText("HEAD")})

        ' OpenLicenseFile is private and its button is disabled, so it is invoked through
        ' reflection with the file path.
        GetType(frmMain).GetMethod("OpenLicenseFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Main, {LicFile})

        ' The refusal is shown as the first product list row, and Save stays disabled.
        Assert.That(Main.lvwProducts.Items(0).Text, [Is].EqualTo("The license file is not valid."))
        Assert.That(Main.btnSave.Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub WindowBounds_AreClampedToTheScreens()
        ' The folder must exist before the file is written; the window reads the file while
        ' starting.
        Directory.CreateDirectory(Path.GetDirectoryName(PrivateFile))
        ' Stored bounds place the top above the screen, and the left edge and the size far beyond
        ' it.
        File.WriteAllText(PrivateFile, "<ProgramOptions Name=""Licensing""><ToolPrivateProperties><MainFormTop>-500</MainFormTop>" &
                          "<MainFormLeft>100000</MainFormLeft><MainFormWidth>100000</MainFormWidth><MainFormHeight>100000</MainFormHeight>" &
                          "</ToolPrivateProperties></ProgramOptions>")
        Dim Area As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea

        Main = OpenMain()

        ' Left becomes the working area's right edge minus 50, Top rises to the area's top, and
        ' width and height shrink to the area's size minus 50.
        Assert.That({Main.Left, Main.Top, Main.Width, Main.Height}, [Is].EqualTo({Area.Right - 50, Area.Top, Area.Width - 50, Area.Height - 50}))
        Main.Close()
        ' Closing saves the clamped position, not the value that was read.
        Assert.That(File.ReadAllText(PrivateFile), Does.Contain("<MainFormLeft>" & (Area.Right - 50) & "</MainFormLeft>"))
    End Sub

    <Test>
    Public Sub ProductList_CheckOfAnUnlicensedTool_IsReverted()
        Main = OpenMain()
        ' Key 55 belongs to no loaded tool.
        Dim Paid As ListViewItem = AddRow(Main, PAID_KEY)
        Dim Unknown As ListViewItem = AddRow(Main, 55)
        Paid.Checked = True
        Unknown.Checked = True
        ' Or over the three values is False only when both checks were reverted and Save is still
        ' disabled.
        Assert.That(Paid.Checked Or Unknown.Checked Or Main.btnSave.Enabled, [Is].False)

        ' With the loaded tool's licence set to OK, the same check stays and enables Save.
        ToolsOf(Main).Item(PAID_KEY).LicenseStatus = SEAddinToolInfo.LicenseStatusEnum.LicenseOK
        Paid.Checked = True
        Assert.That(Paid.Checked And Main.btnSave.Enabled, [Is].True)
    End Sub

    <Test>
    Public Sub Save_ForcesOffALicensedToolOfAnotherSEVersion()
        ' The host reports 902, so LicPaid, made for 901, belongs to another SE version.
        SetHostVersion(TEST_SE + 1)
        Main = OpenMain()
        Dim Tools As SEAddinTools = ToolsOf(Main)
        Tools.Item(PAID_KEY).LicenseStatus = SEAddinToolInfo.LicenseStatusEnum.LicenseOK
        AddRow(Main, PAID_KEY).Checked = True
        ' Reread reloads the licences and drops the status set above, so the status is set again
        ' and the rows are added anew.
        Main.btnReread.PerformClick()
        ' Reread took the licences again; the tool's licence is set once more.
        Tools.Item(PAID_KEY).LicenseStatus = SEAddinToolInfo.LicenseStatusEnum.LicenseOK
        AddRow(Main, PAID_KEY).Checked = True
        AddRow(Main, FREE_KEY).Checked = True

        Main.btnSave.PerformClick()

        ' The checked paid tool is written as "False" under its own version's key; the free tool
        ' is enabled under the host version's key.
        Assert.That(EnabledFlag(TEST_SE, "LicPaid"), [Is].EqualTo("False"))
        Assert.That(EnabledFlag(TEST_SE + 1, "LicFree"), [Is].EqualTo("True"))
        ' A selected row of the paid tool makes Info show a box whose text ends with the tool's SE
        ' version.
        AddRow(Main, PAID_KEY).Selected = True
        Main.btnInfo.PerformClick()
        Assert.That(Dialogs.Texts.Last, Does.EndWith("Tool made for Solid Edge version 901"))
    End Sub

    ''' <summary>The Preferences dialog of the free test tool as BtnPreferences sets it up.</summary>
    Private Function InitPreferences() As Preferences
        ' Set up for the free tool, with empty program options and EditMode requested; ToolName
        ' selects the file LicFree.xml.
        Dim Prefs As New Preferences With {.ProgramOptions = New MyProgramOptions(""), .Tools = ToolsOf(Main), .ToolIndex = FREE_KEY,
                                           .MsgNLS = CType(FieldOf(Main, "MyNLS"), NLS), .ToolName = "LicFree", .EditMode = True}
        Prefs.InitForm()
        Return Prefs
    End Function

    <Test>
    Public Sub Preferences_WithoutGlobalPath_ShowTheDefaultsReadOnly()
        Main = OpenMain()
        ' The file goes into the default folder; no global path is saved, so the dialog falls back
        ' to it.
        WritePrefs(ToolsOf(Main).DefaultGlobalPreferencesPath, 2, "default file")

        Using Prefs As Preferences = InitPreferences()
            Assert.That(Prefs.IsInitialized, [Is].True)
            ' The requested EditMode is switched off and Save is disabled: the defaults are
            ' read-only.
            Assert.That(Prefs.EditMode Or Prefs.BtnSave.Enabled, [Is].False)
            Assert.That(Prefs.LblStatus.Text, [Is].EqualTo("Global preferences LicFree.xml not found, the defaults are shown"))
            Dim Options As Object = CType(Prefs.TabControl1.TabPages(0).Controls(0), PropertyGrid).SelectedObject
            ' The late-bound read shows the file's value rather than the class default "default".
            Assert.That(Options.Setting, [Is].EqualTo("default file"))
        End Using
    End Sub

    <Test>
    Public Sub Preferences_OfClsTab_AreTheOptionTypesOfItsDefaultFile()
        Main = OpenMain()
        Dim Tools As SEAddinTools = ToolsOf(Main)
        ' Tools are reloaded from a ClsTab folder beside the test assembly.
        Tools.ToolPath = Path.Combine(Path.GetDirectoryName(GetType(RuleTests).Assembly.Location), "ClsTab")
        Tools.LoadPBUSETools(Nothing, Nothing, False, Nothing)

        Using Prefs As New Preferences With {.ProgramOptions = New MyProgramOptions(""), .Tools = Tools, .ToolIndex = 4,
                                             .MsgNLS = CType(FieldOf(Main, "MyNLS"), NLS), .ToolName = "ClsTab"}
            Prefs.InitForm()
            Assert.That(Prefs.IsInitialized, [Is].True)
            ' One tab, named after the option type found in the default file.
            Assert.That(Prefs.TabControl1.TabPages.Cast(Of TabPage).Select(Function(T) T.Text), [Is].EqualTo({"TolTableProperties"}))
            ' Either form is accepted, because the label may show the unresolved relative path.
            Assert.That(Prefs.LblPrefPath.Text, [Is].EqualTo(Path.Combine(Tools.ToolPath, "..", "Preferences")).Or.EqualTo(Tools.DefaultGlobalPreferencesPath))
        End Using
    End Sub

    <Test>
    Public Sub Preferences_OfAnotherFileVersion_AreRefused()
        ' File version 1 against the tool's expected version 2; the folder is saved as the global
        ' path before the window opens.
        SetGlobalPath(Path.GetDirectoryName(WritePrefs(Path.Combine(Temp, "prefs"), 1, "old")))
        Main = OpenMain()

        Using Prefs As Preferences = InitPreferences()
            ' A version mismatch leaves the dialog uninitialised, and the message names both
            ' versions.
            Assert.That(Prefs.IsInitialized, [Is].False)
            Assert.That(Dialogs.Texts.Last, Does.Contain("Program version 2, file version 1"))
        End Using
    End Sub

End Class
