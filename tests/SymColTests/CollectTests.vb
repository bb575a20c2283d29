Imports System.IO
Imports VALRETIA.Framework.Geometry

''' <summary>
''' Below the dialog: the note drawn by ModuleDrawSymbols (position, stored offset,
''' placeholders), the model link check, and the model command (Command0Steps) run through
''' ClsToolCommand on the host stand-in, with the fallback to the interactive command.
''' </summary>
<TestFixture>
Public Class CollectTests

    ''' <summary>
    ''' The symbol type of most sheet symbols in these fixtures.
    ''' </summary>
    Private Const MR As String = "ISOMaterialRemoval"

    ''' <summary>
    ''' The symbol is parsed from its text form; assigning to the function name sets the return
    ''' value.
    ''' </summary>
    Private Shared Function DefaultSymbol(ByVal Text As String) As SurfFinishSymb
        DefaultSymbol = New SurfFinishSymb
        DefaultSymbol.GetSymbolFromString(Text)
    End Function

    ''' <summary>
    ''' Draws the note as Command1Steps does after OK (the placeholder definitions of the options) or
    ''' as Command0Steps does with the definitions the model gave.
    ''' </summary>
    Private Shared Sub Draw(ByVal Draft As DraftDocument, Optional ByVal Definitions As List(Of String) = Nothing)
        ' When Definitions is Nothing the configured placeholder definitions are used, as after
        ' OK; any given list, even {""}, replaces them.
        ModuleDrawSymbols.DrawSymbolsOnActiveSheet(Draft, DefaultSymbol("(2)Ra 12,5"), If(Definitions, SymColTool.ToolOptions.GlobalConfig.ListPlaceholderDefinitions))
    End Sub

    <Test>
    Public Sub NoteStartsAtThePaperSizePositionAndStoresItsOffset()
        Dim app As New Application
        ' One placeholder definition: letter y stands for "(2)Ra 6,3".
        InitTool(app, "ListPlaceholderDefinitions=(y)(2)Ra 6,3")
        ' Two sheet symbols, one with a value and one with placeholder y, on a wide A4 sheet.
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "SamplingLength=""Ra3,2""") & Sym(MR, "Requirements=""y"""), Paper:="igIsoA4Wide")

        Draw(draft)

        Dim g As Group = Note(draft)
        ' The note's first point is the start point for wide A4.
        Assert.AreEqual({0.087, 0.1}, {g.Points2d.Item(1).x, g.Points2d.Item(1).y})
        Assert.AreEqual("( = )", Texts(g))
        ' The default symbol comes first, then the sheet value, then the letter and its
        ' definition. Values defined as "(2)Ra …" show two spaces after Ra; sheet values show one.
        Assert.AreEqual({"Ra  12,5", "Ra 3,2", "y", "Ra  6,3"}, g.SurfaceFinishSymbols.List.Select(Function(s) s.Requirements & s.SamplingLength).ToArray)
        ' The sheet keeps its own two symbols; the note's symbols live in the group.
        Assert.AreEqual(2, draft.ActiveSheet.SurfaceFinishSymbols.Count)
        ' The offset is read back from the sheet attribute set SymColDefault under SymbolPosDiff.
        Dim offset As Point2D = SymColTool.ToolOptions.ReadAttributesFromSheet(Of Point2D)(draft.ActiveSheet, "SymColDefault", "SymbolPosDiff")
        Assert.AreEqual(0.6 * 0.0025, offset.x, 0.0000001)
        Assert.AreEqual(0.0, offset.y, 0.0000001)
    End Sub

    <Test>
    Public Sub RedrawKeepsAMovedNoteInPlace()
        Dim app As New Application
        InitTool(app)
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "SamplingLength=""Rz25"""))
        Draw(draft)
        Dim g As Group = Note(draft)
        ' Every part of the note is moved by (0.05, 0.02), as when the whole group is dragged.
        For Each s As SurfaceFinishSymbol In g.SurfaceFinishSymbols : s.x += 0.05 : s.y += 0.02 : Next
        For Each p As SolidEdgeFrameworkSupport_VALRETIA.Point2d In g.Points2d : p.x += 0.05 : p.y += 0.02 : Next
        For Each t As TextBox In g.TextBoxes : t.x += 0.05 : t.y += 0.02 : Next

        ' Redrawing replaces the note rather than adding a second group.
        Draw(draft)

        Assert.AreEqual(1, draft.ActiveSheet.Groups.Count)
        ' The default start x of 0.21 plus the move shows that the stored offset kept the moved
        ' place.
        Assert.AreEqual(0.21 + 0.05, Note(draft).Points2d.Item(1).x, 0.0000001)
        Assert.AreEqual(0.1 + 0.02, Note(draft).Points2d.Item(1).y, 0.0000001)
    End Sub

    <Test>
    Public Sub PlaceholdersWithoutDefinitionGetQuestionMarksOrTheDefaultVee()
        Dim app As New Application
        InitTool(app)
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "Requirements=""b""") & Sym("ISOBasic"))

        ' What the model gives when its placeholder property is empty.
        Draw(draft, New List(Of String) From {""})

        Dim g As Group = Note(draft)
        ' Placeholder b has no definition and shows "??". The basic symbol is drawn as a vee with
        ' Rz10.
        Assert.AreEqual(1, g.TextBoxes.List.Where(Function(t) t.Text = "??").Count)
        Assert.AreEqual(2, g.TextBoxes.List.Where(Function(t) t.Text = "=").Count)
        Dim vee As SurfaceFinishSymbol = g.SurfaceFinishSymbols.List.Single(Function(s) s.SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.igDimSurfTextureSymTypeVee)
        Assert.AreEqual("Rz10", vee.Requirements)
    End Sub

    <Test>
    Public Sub TwoPlaceholdersAppearEachWithItsLetterAndDefinition()
        Dim app As New Application
        InitTool(app, "ListPlaceholderDefinitions=(x)(2)Ra 1,6|(y)(2)Rz 25")
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "Requirements=""x""") & Sym(MR, "Requirements=""y"""))

        Draw(draft)

        ' Each definition follows its letter directly, so the letter's index plus one finds it.
        Dim shown As List(Of String) = Note(draft).SurfaceFinishSymbols.List.Select(Function(s) s.Requirements).ToList
        Assert.AreEqual("Ra  1,6", shown(shown.IndexOf("x") + 1))
        Assert.AreEqual("Rz  25", shown(shown.IndexOf("y") + 1))
    End Sub

    <Test>
    Public Sub NothingLeftToCollectOnlyRemovesTheOldNote()
        Dim app As New Application
        InitTool(app)
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "SamplingLength=""Ra3,2"""))
        Draw(draft)
        ' A value the collection does not gather, so the sheet has nothing left to collect.
        draft.ActiveSheet.SurfaceFinishSymbols.Item(1).SamplingLength = "WN238"

        ' Nothing to collect: the old group is deleted and no new note is drawn.
        Draw(draft)

        Assert.AreEqual(0, draft.ActiveSheet.Groups.Count)
    End Sub

    ''' <summary>
    ''' The start x grows with the paper width; a custom sheet size gives the origin.
    ''' </summary>
    <TestCase("igIsoA4Tall", 0.0, 0.1)>
    <TestCase("igIsoA2Wide", 0.384, 0.1)>
    <TestCase("igIsoA0Wide", 0.979, 0.1)>
    <TestCase("igSheetSizeCustom", 0.0, 0.0)>
    Public Sub StartPointFollowsThePaperSize(ByVal Paper As String, ByVal x As Double, ByVal y As Double)
        Dim app As New Application
        InitTool(app)
        Dim p As Point2D = ModuleDrawSymbols.getStartPointFromPaperSize(OpenDraft(app, "", Paper:=Paper).ActiveSheet)
        Assert.AreEqual({x, y}, {p.x, p.y})
    End Sub

    ''' <summary>
    ''' Missing and duplicate links fail, an assembly fails unless allowed, and a part passes either
    ''' way.
    ''' </summary>
    <TestCase("", True, False, "The drawing has no link to a 3D model.")>
    <TestCase("part.par.xml|part.par.xml", True, False, "The drawing has more than one 3D model link.")>
    <TestCase("asm.asm.xml", False, False, "Drawings of assemblies are not allowed.")>
    <TestCase("asm.asm.xml", True, True, "")>
    <TestCase("part.par.xml", False, True, "")>
    Public Sub ModelLinkCheck(ByVal Links As String, ByVal AllowAssemblies As Boolean, ByVal Ok As Boolean, ByVal Message As String)
        Dim app As New Application
        InitTool(app)
        Dim folder As String = NewDir()
        WriteModel(Path.Combine(folder, "part.par.xml"), "PartDocument")
        WriteModel(Path.Combine(folder, "asm.asm.xml"), "AssemblyDocument")
        ' One ModelLink element per non-empty name split on "|", so an empty Links string yields
        ' none.
        Dim linkXml As String = String.Join("", Links.Split("|"c).Where(Function(l) l <> "").Select(Function(l) "<ModelLink FileName=""" & l & """ />"))
        Dim draft As DraftDocument = OpenDraft(app, "", linkXml, Folder:=folder)
        Dim err As String = ""

        Assert.AreEqual(Ok, ModulePart.IsModelLinkOK(draft, SymColTool.ToolNls, False, AllowAssemblies, err))
        ' Only the first line of the message is compared; passing cases leave err empty.
        Assert.AreEqual(Message, err.Split(CChar(vbLf))(0))
    End Sub

    <Test>
    Public Sub ModelCommandDrawsTheNoteFromTheModelAndTheFileShowsIt()
        Dim app As New Application
        InitTool(app, "DataSourceForGeneralData=Model")
        Dim folder As String = NewDir()
        ' The model supplies one surface value with its method and a general placeholder x with
        ' its definition.
        WriteModel(Path.Combine(folder, "block.par.xml"), "PartDocument", "Surfaces=(2)Ra 3,2;ground", "GeneralSymbol=(x)(2)Rz 25")
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "SamplingLength=""Rz6,3"" ProductionMethod=""milled""") &
                                               Sym(MR, "SamplingLength=""Ra1,6""") & Sym(MR, "Requirements=""x"""),
                                               "<ModelLink FileName=""block.par.xml"" />", Folder:=folder)
        ' RunAndTerminate makes the command run its steps and end, so IsStarted is False
        ' afterwards.
        Dim tci As New ToolCommandInfo(CommandId.CmdGenList, NewCommands(app)) With {.ToolSteps = New Command0Steps, .RunAndTerminate = True}
        Dim cmd As New ClsToolCommand

        cmd.StartCommand(tci)
        ' Saving and loading again through HostStorage checks that the note was stored in the
        ' file.
        draft.Save()

        Assert.IsFalse(cmd.IsStarted)
        Dim saved As DraftDocument = CType(HostStorage.Load(draft.FullName), DraftDocument)
        Dim g As Group = saved.ActiveSheet.Groups.Item(1)
        Assert.AreEqual("Oberflaechensymbole", g.UserDefinedName)
        Assert.AreEqual("( = )", Texts(g))
        ' The model's surface comes first. The sheet values follow as Ra 1,6 then Rz 6,3, the
        ' reverse of their order on the sheet, and then the letter and its definition.
        Assert.AreEqual({"Ra  3,2|ground", "Ra 1,6|", "Rz 6,3|milled", "x|", "Rz  25|"},
                        g.SurfaceFinishSymbols.List.Select(Function(s) s.Requirements & s.SamplingLength & "|" & s.ProductionMethod).ToArray)
        ' The three sheet symbols stay in place beside the note.
        Assert.AreEqual(3, saved.ActiveSheet.SurfaceFinishSymbols.Count)
    End Sub

    <Test>
    Public Sub ModelCommandWithoutLinkStopsWithItsMessage()
        Dim app As New Application
        InitTool(app, "DataSourceForGeneralData=Model")
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "SamplingLength=""Ra1,6"""))
        Dim tci As New ToolCommandInfo(CommandId.CmdGenList, NewCommands(app)) With {.ToolSteps = New Command0Steps, .RunAndTerminate = True}

        ' AnswerBoxes collects the captions of the message boxes shown; a single box with the
        ' tool's caption is expected.
        Dim captions As List(Of String) = AnswerBoxes(Sub() Call New ClsToolCommand().StartCommand(tci))

        Assert.AreEqual({"Symbol Collection"}, captions.ToArray)
        Assert.IsNull(Note(draft))
    End Sub

    <TestCase(True)>
    <TestCase(False)>
    Public Sub ModelWithoutValuesGivesItsMessage(ByVal StopAtModelError As Boolean)
        Dim app As New Application
        InitTool(app, "DataSourceForGeneralData=Model", "DataSourceStopAtModelError=" & StopAtModelError.ToString.ToLower)
        Dim folder As String = NewDir()
        WriteModel(Path.Combine(folder, "block.par.xml"), "PartDocument", "Surfaces=", "GeneralSymbol=")
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "Requirements=""x"""), "<ModelLink FileName=""block.par.xml"" />", Folder:=folder)
        Dim tci As New ToolCommandInfo(CommandId.CmdGenList, NewCommands(app)) With {.ToolSteps = New Command0Steps, .RunAndTerminate = True}

        Dim captions As List(Of String) = AnswerBoxes(Sub() Call New ClsToolCommand().StartCommand(tci))

        ' The message alone: an exception would show its own box.
        Assert.AreEqual(1, captions.Count)
        ' With StopAtModelError the note is not drawn; without it the note is drawn despite the
        ' empty model values.
        Assert.AreEqual(StopAtModelError, Note(draft) Is Nothing)
    End Sub

    <Test>
    Public Sub FailedLinkCheckStartsTheInteractiveCommandAndAbortDrawsNothing()
        Dim app As New Application
        InitTool(app, "DataSourceForGeneralData=Model", "DataSourceStopAtModelError=false")
        Dim draft As DraftDocument = OpenDraft(app, Sym(MR, "SamplingLength=""Ra1,6"""))
        Dim cmds As ClsToolCommands = NewCommands(app)
        ' The list InitCommandList makes in model mode, without the fallback's WPF dialog.
        Dim list() As ToolCommandInfo = {New ToolCommandInfo(0, cmds) With {.ToolSteps = New Command0Steps, .RunAndTerminate = True},
                                         New ToolCommandInfo(1, cmds) With {.ToolSteps = New Command1Steps, .RunAndTerminate = False}}
        ' The private command list is replaced through reflection so the fallback runs without its
        ' dialog.
        GetType(ClsToolCommands).GetField("_ToolCommands", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(cmds, list)

        ' No box appears: a failed link check without StopAtModelError switches to the interactive
        ' command silently.
        Assert.IsEmpty(AnswerBoxes(Sub() cmds.StartCommand(CommandId.CmdGenList)))

        Assert.AreEqual(CInt(CommandId.CmdGenListFallback), cmds.CurrentCommand.CommandID)
        ' What the dialog's Abort does.
        list(1).ToolSteps.SetStep(0, "")
        ' After step 0 is cleared, terminating clears the current command and draws no note.
        cmds.TerminateCommand()
        Assert.IsNull(cmds.CurrentCommand)
        Assert.IsNull(Note(draft))
    End Sub

    <Test>
    Public Sub HighlightReusesTheDocumentsOnlySetAndAddsTheSecond()
        Dim app As New Application
        ' The application's highlight colour must end up on the set that already exists in the
        ' document.
        app.SetGlobalParameter(ApplicationGlobalConstants.seApplicationGlobalHighlightColor, 65280)
        Dim draft As DraftDocument = OpenDraft(app, "")
        draft.HighlightSets.Add()
        SE_Tool_Functions.InitSEEnvironment(app)

        SE_Tool_Functions.InitHighlight(app)
        Try
            ' The existing set takes the global colour and a second set is added with 255.
            Assert.AreEqual({65280, 255}, draft.HighlightSets.List.Select(Function(h) h.Color).ToArray)
        Finally
            ' Inside Finally so that a failed assertion still removes the highlight sets.
            SE_Tool_Functions.DeleteHighlight()
        End Try
    End Sub

End Class
