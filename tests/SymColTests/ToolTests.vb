Imports System.IO

''' <summary>
''' The tool's identity, initialisation (texts, version check, options from SymCol.xml) and
''' command rules, through SymColTool and VALRETIAToolInfo as the add-in calls them.
''' </summary>
<TestFixture>
Public Class ToolTests

    <Test>
    Public Sub InitialiseGivesTextsOptionsAndTheDraftCommand()
        ' Prefs changes three elements of the default SymCol.xml; the list value is split at "|"
        ' into two string items.
        Dim tool As SymColTool = InitTool(New Application, "GroupName=Notes", "DataSourceForGeneralData=Model",
                                            "ListPlaceholderDefinitions=(a)(2)Ra 1,6|(b)Rz 25")

        ' There is one command, at index 0.
        Assert.AreEqual(1, tool.GetCommandCount)
        Assert.AreEqual("Collect symbols", tool.GetCommandText(0))
        Assert.AreEqual("Symbols", tool.GetCommandGroup(0))
        Assert.AreEqual("SymCol.png", tool.GetCommandIconFile(0))
        Assert.AreEqual(3, tool.GetCommandStyle(0))
        Assert.AreEqual(1, tool.GetHelpContext(0))
        ' Only the draft environment lists command 0; any other environment id gets Nothing, not
        ' an empty list.
        Assert.AreEqual({0}, tool.GetEnvironmentCommands(DRAFT_ENV).ToArray)
        Assert.IsNull(tool.GetEnvironmentCommands("{26618396-09D6-11d1-BA07-080036230602}"))
        ' 1 marks the command as available after a successful initialisation; the locked cases
        ' below return 0.
        Assert.AreEqual(1, tool.GetUpdatedUICommand(0))

        With SymColTool.ToolOptions
            ' HasGlobalPrefs is set because the preferences folder holds SymCol.xml;
            ' GlobalPreferencesAreRequiredWithAHost checks the opposite.
            Assert.IsTrue(.HasGlobalPrefs)
            Assert.AreEqual("Notes", .GlobalConfig.GroupName)
            ' The text "Model" is read into the enum value.
            Assert.AreEqual(ToolGlobalProperties.GeneralDataSource.Model, .GlobalConfig.DataSourceForGeneralData)
            ' The file's list replaces the built-in defaults.
            Assert.AreEqual({"(a)(2)Ra 1,6", "(b)Rz 25"}, .GlobalConfig.ListPlaceholderDefinitions.ToArray)
        End With

        Dim info As New VALRETIAToolInfo
        info.SetLanguage("de-DE")
        ' After SetLanguage("de-DE") the long name is the German text.
        Assert.AreEqual({"SymCol", "Symbolsammlung", "de-DE"}, {info.GetToolShortName, info.GetToolName, info.GetLanguage})
        Assert.AreEqual({11, 107}, {info.GetToolIndex, info.GetToolSEVersion})
        Assert.AreEqual("{14B64356-B85F-475F-AE9E-7BE8FDFF6E1B}", info.GetToolKey)
    End Sub

    <Test>
    Public Sub OtherHostVersionLocksTheCommands()
        ' With CADHOST_VERSION at 106, unlike the 107 the tool reports, initialisation returns
        ' False and the command is locked.
        System.Environment.SetEnvironmentVariable("CADHOST_VERSION", "106")
        Try
            Dim app As New Application
            Dim tool As New SymColTool
            Assert.IsFalse(tool.InitializeToolEx("en-US", app, Prefs()))
            Assert.AreEqual(0, tool.GetUpdatedUICommand(0))
            ' A locked tool starts nothing (a start would build the command list and its dialog).
            Dim draft As Object = OpenDraft(app, Sym("ISOMaterialRemoval", "SamplingLength=""Ra3,2"""))
            tool.StartCommand(0, draft)
            Assert.IsNull(SymColTool.MyCommands)
        Finally
            ' Cleared in Finally so that later tests run without it even when an assertion above
            ' fails.
            System.Environment.SetEnvironmentVariable("CADHOST_VERSION", Nothing)
        End Try
    End Sub

    <Test>
    Public Sub GlobalPreferencesAreRequiredWithAHost()
        Dim app As New Application
        Dim tool As New SymColTool
        Dim ok As Boolean = True
        ' ok starts as True, so the False checked below must come from the call. An empty folder
        ' has no SymCol.xml, and with a host the call shows one message box, which AnswerBoxes
        ' closes.
        Dim captions As List(Of String) = AnswerBoxes(Sub() ok = tool.InitializeToolEx("en-US", app, NewDir()))
        Assert.IsFalse(ok)
        Assert.AreEqual({"Symbol Collection"}, captions.ToArray)
        ' The shared options report no global preferences, and the command stays unavailable.
        Assert.IsFalse(SymColTool.ToolOptions.HasGlobalPrefs)
        Assert.AreEqual(0, tool.GetUpdatedUICommand(0))

        ' InitializeTool, given no preferences folder, also fails with a host.
        Assert.IsFalse(New SymColTool().InitializeTool("en-US", app))
    End Sub

    <Test>
    Public Sub UnknownLanguageFallsBackToGerman()
        Dim tool As New SymColTool
        ' With no host and a valid folder, an unknown language still initialises, and the command
        ' texts are German.
        Assert.IsTrue(tool.InitializeToolEx("fr-FR", Nothing, Prefs()))
        Assert.AreEqual("Symbole sammeln", tool.GetCommandText(0))

        Dim info As New VALRETIAToolInfo
        ' An unknown language shows one message box, and the tool then uses "de-DE".
        Dim captions As List(Of String) = AnswerBoxes(Sub() info.SetLanguage("fr-FR"))
        Assert.AreEqual(1, captions.Count)
        Assert.AreEqual("de-DE", info.GetLanguage)
        Assert.AreEqual("Symbolsammlung", info.GetToolName)
    End Sub

    <Test>
    Public Sub StartCommandIgnoresIndicesBeyondItsCommand()
        Dim app As New Application
        Dim tool As SymColTool = InitTool(app)
        ' Terminating and initialising again must work on the same host.
        tool.TerminateTool()
        tool = InitTool(app)
        ' Index 1 is past the only command, so nothing starts and MyCommands stays Nothing.
        tool.StartCommand(1, app.ActiveDocument)
        Assert.IsNull(SymColTool.MyCommands)
    End Sub

End Class
