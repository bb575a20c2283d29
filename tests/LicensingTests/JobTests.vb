Imports System.IO
Imports Microsoft.Win32
Imports Licensing

''' <summary>
''' One test per job of the licence manager, through frmMain and Preferences as the
''' program builds them.
''' </summary>
<TestFixture>
Public Class JobTests
    Inherits LicensingTestBase

    <Test>
    Public Sub Start_ShowsTextsHostVersionToolsAndNoLicences()
        ' OpenMain builds frmMain as the program does. The two message boxes it opens are answered
        ' by Dialogs, which keeps their texts.
        Dim Main As frmMain = OpenMain()

        StringAssert.StartsWith("VALRETIA SE Tools License manager -  V ", Main.Text)
        Assert.That(Main.labInstalledSEVersion.Text, Does.Contain("Solid Edge version: 901"))
        Assert.That(Main.btnSave.Text, [Is].EqualTo("Save"))
        Dim Tools As SEAddinTools = ToolsOf(Main)
        ' The two tools are LicFree and LicPaid. The paid one has no licence stored, so its status
        ' is LicenseNotFound.
        Assert.That(Tools.Count, [Is].EqualTo(2))
        Assert.That(Tools.Item(FREE_KEY).ToolShortName, [Is].EqualTo("LicFree"))
        Assert.That(Tools.Item(PAID_KEY).LicenseStatus, [Is].EqualTo(SEAddinToolInfo.LicenseStatusEnum.LicenseNotFound))
        ' No saved global path and no default folder: both are reported.
        Assert.That(Dialogs.Texts, [Is].EqualTo({"The global preferences path cannot be read. The default path is used.",
                                                "The default global preferences path does not exist."}))
        Assert.That(Main.labLicType.Text, [Is].EqualTo("No licenses found"))
        Assert.That(Main.lvwProducts.Items.Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub OpenLicenceFile_IsReadAndRefused()
        Dim Main As frmMain = OpenMain()
        Dim LicFile As String = Path.Combine(Temp, "test.lic")
        ' The file holds a comment line, an encrypted header and a tool short name. Setting
        ' Dialogs.FileName makes the open-file dialog pick this file when the button is clicked.
        File.WriteAllLines(LicFile, {";licence for a test", MOD_Crypt.CryptText("HEADER"), "LicPaid"})
        Dialogs.FileName = LicFile

        Main.btnOpenFile.PerformClick()

        Assert.That(Main.txtInputFile.Text, [Is].EqualTo(LicFile))
        Assert.That(Main.gboxLicenses.Text, [Is].EqualTo("License file not valid"))
        Assert.That(Main.labLicType.Text, [Is].EqualTo("License type: invalid"))
        ' The file is read but refused, and the first product row says it names host version 0.
        ' Save stays disabled while Reread is offered.
        Assert.That(Main.lvwProducts.Items(0).Text, [Is].EqualTo("The license file is for Solid Edge version 0."))
        Assert.That(Main.btnSave.Enabled, [Is].False)
        Assert.That(Main.btnReread.Enabled, [Is].True)
        ' The file's folder is kept for the next open.
        Assert.That(File.ReadAllText(PrivateFile), Does.Contain("<LastUsedLicPath>" & Temp & "</LastUsedLicPath>"))
    End Sub

    <Test>
    Public Sub GlobalPreferencesPath_IsChosenAndReset()
        Dim Main As frmMain = OpenMain()
        Dim Folder As String = Directory.CreateDirectory(Path.Combine(Temp, "prefs")).FullName
        ' The folder dialog is answered with this folder. Choosing it fills the registry value
        ' under the host version's key, the text box and the tools' global path.
        Dialogs.FolderName = Folder

        Main.btnPreferencePath.PerformClick()

        Assert.That(Registry.GetValue(VersionKey(TEST_SE), "GlobalPreferencesPath", Nothing), [Is].EqualTo(Folder))
        Assert.That(Main.txtGlobalPref.Text, [Is].EqualTo(Folder))
        Assert.That(ToolsOf(Main).GlobalPreferencesPath, [Is].EqualTo(Folder))

        Main.BtnPrefReset.PerformClick()

        ' Reset stores an empty string rather than removing the value, and the text box then shows
        ' the tools' default path.
        Assert.That(Registry.GetValue(VersionKey(TEST_SE), "GlobalPreferencesPath", Nothing), [Is].EqualTo(""))
        Assert.That(Main.txtGlobalPref.Text, [Is].EqualTo(ToolsOf(Main).DefaultGlobalPreferencesPath))
    End Sub

    <Test>
    Public Sub Info_ListsAllToolsOrTheSelectedOne()
        Dim Main As frmMain = OpenMain()

        Main.btnInfo.PerformClick()
        ' With no row selected, Info lists every tool assembly. With a row selected, it describes
        ' that tool's commands using the tool's own getters ("Command 1", "Tip 1", "Status 1").
        Assert.That(Dialogs.Texts.Last, Does.StartWith("Tools in ").And.Contain("LicFree.dll").And.Contain("LicPaid.dll"))

        AddRow(Main, FREE_KEY).Selected = True
        Main.btnInfo.PerformClick()
        Assert.That(Dialogs.Texts.Last, Does.Contain("Internal name: LicFree").And.Contain("Commands: 2").And.Contain("Command 1").And _
                                        .Contain("Tooltip: Tip 1").And.Contain("Status bar: Status 1").And.Not.Contain("Wrong tool"))

        ' The unlicensed tool is not initialised, so it shows no commands.
        Main.lvwProducts.Items.Clear()
        AddRow(Main, PAID_KEY).Selected = True
        Main.btnInfo.PerformClick()
        Assert.That(Dialogs.Texts.Last, Does.Contain("Internal name: LicPaid").And.Contain("Commands: 0"))
        Assert.That(ToolsOf(Main).Item(PAID_KEY).IsInitalised, [Is].False)
    End Sub

    <Test>
    Public Sub LanguageMenu_SwitchesTextsAndToolLanguage()
        Dim Main As frmMain = OpenMain()
        Dim Menu As ToolStripItemCollection = Main.ToolStripMenuItem1.DropDownItems
        ' Each language is listed with an asterisk marking the checked item; English is checked at
        ' start.
        Assert.That(Menu.Cast(Of ToolStripMenuItem).Select(Function(M) M.Text & If(M.Checked, "*", "")), [Is].EqualTo({"Deutsch", "English*"}))

        ' Choosing Deutsch translates the form, checks that item and switches the tools' language.
        ' It also stores the culture for the user in the registry.
        Menu(0).PerformClick()

        Assert.That(Main.btnSave.Text, [Is].EqualTo("Speichern"))
        Assert.That(Main.ToolStripMenuItem1.Text, [Is].EqualTo("Sprache"))
        Assert.That(CType(Main.ToolStripMenuItem1.DropDownItems(0), ToolStripMenuItem).Checked, [Is].True)
        Assert.That(ToolsOf(Main).Item(FREE_KEY).ToolName, [Is].EqualTo("LicFree (de-DE)"))
        Assert.That(Registry.GetValue(USER_KEY, "DefaultCulture", Nothing), [Is].EqualTo("de-DE"))
    End Sub

    <Test>
    Public Sub ProductList_SaveWritesEnabledFlagsAfterReread()
        Dim Main As frmMain = OpenMain()
        AddRow(Main, PAID_KEY)
        AddRow(Main, FREE_KEY).Checked = True

        ' Without stored licences Save writes nothing at first; it rereads the registry.
        Main.btnSave.PerformClick()
        Assert.That(Dialogs.Texts.Last, [Is].EqualTo("Saving failed. Administrator rights may be needed."))
        Assert.That(EnabledFlag(TEST_SE, "LicFree"), [Is].Null)
        ' The failed save still rereads the registry, which empties the product list, so the rows
        ' must be added again.
        Assert.That(Main.lvwProducts.Items.Count, [Is].EqualTo(0))

        AddRow(Main, PAID_KEY)
        Dim Free As ListViewItem = AddRow(Main, FREE_KEY)
        Free.Checked = True
        ' Checking and then unchecking the free tool leaves it disabled, and Save stores this as
        ' the string "False". The paid tool, which is never touched, gets no flag.
        Free.Checked = False
        Main.btnSave.PerformClick()

        Assert.That(EnabledFlag(TEST_SE, "LicFree"), [Is].EqualTo("False"))
        Assert.That(EnabledFlag(TEST_SE, "LicPaid"), [Is].Null)
        ' After a successful save, both Save and Reread are disabled.
        Assert.That(Main.btnSave.Enabled Or Main.btnReread.Enabled, [Is].False)
        ' The flag is the one the add-in reads.
        Assert.That(ToolsOf(Main).Item(FREE_KEY).Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub Preferences_EditsAndSavesTheGlobalPreferences()
        ' The free tool's global preferences are written with the setting "global", and their
        ' folder becomes the global path before the form opens.
        Dim PrefFile As String = WritePrefs(Path.Combine(Temp, "prefs"), 2, "global")
        SetGlobalPath(Path.GetDirectoryName(PrefFile))
        Dim Main As frmMain = OpenMain()
        AddRow(Main, FREE_KEY).Selected = True
        Assert.That(Main.BtnPreferences.Enabled, [Is].True)
        Dim Status As String = "", TabName As String = "", Setting As String = ""
        ' Yes answers the question whether to save for all users. OnForm runs inside the
        ' Preferences form: it reads the status, the first tab and the setting, then changes the
        ' setting, saves and closes the form.
        Dialogs.Reply = DialogResult.Yes
        Dialogs.OnForm = Sub(Dlg As Form)
                             Dim Prefs As Preferences = CType(Dlg, Preferences)
                             Status = Prefs.LblStatus.Text
                             TabName = Prefs.TabControl1.TabPages(0).Text
                             ' SelectedObject is held as Object, and its Setting property is
                             ' reached by late binding.
                             Dim Options As Object = CType(Prefs.TabControl1.TabPages(0).Controls(0), PropertyGrid).SelectedObject
                             Setting = Options.Setting
                             Options.Setting = "changed"
                             Prefs.BtnSave.PerformClick()
                             Prefs.BntAbort.PerformClick()
                         End Sub

        Main.BtnPreferences.PerformClick()

        Assert.That(Status, [Is].EqualTo("Global preferences LicFree.xml found (edit mode)"))
        Assert.That(TabName, [Is].EqualTo("ToolGlobalProperties"))
        Assert.That(Setting, [Is].EqualTo("global"))
        Assert.That(Dialogs.Texts.Last, [Is].EqualTo("Save the global preferences for all users?"))
        Assert.That(File.ReadAllText(PrefFile), Does.Contain("<Setting>changed</Setting>"))
    End Sub

    ''' <summary>Exit ends the process, so the program runs apart (LicExit starts Licensing.exe).</summary>
    <TestCase("Yes", "False")>
    <TestCase("No", Nothing)>
    Public Sub Exit_AsksToSave(ByVal Answer As String, ByVal Saved As String)
        ' The program runs in its own mono process because Exit ends the process. The answer to
        ' the save question is passed as an argument.
        Dim Start As New ProcessStartInfo("mono", "LicExit.exe " & Answer) With {
            .WorkingDirectory = Path.GetDirectoryName(GetType(frmMain).Assembly.Location),
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim Output As String
        Using Run As Process = Process.Start(Start)
            ' Standard output is read to the end before waiting, so a full output pipe cannot
            ' stall the child process. The output also serves as the message when the exit code is
            ' not zero.
            Output = Run.StandardOutput.ReadToEnd
            Assert.That(Run.WaitForExit(60000), [Is].True)
            Assert.That(Run.ExitCode, [Is].EqualTo(0), Output)
        End Using

        Assert.That(Output, Does.Contain("Save enabled: True" & vbLf & "Save the changes?"))
        ' Answering Yes saves the changed flag as "False"; answering No leaves no flag at all.
        Assert.That(EnabledFlag(TEST_SE, "LicFree"), [Is].EqualTo(Saved))
    End Sub

End Class
