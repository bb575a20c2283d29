Imports System.IO

''' <summary>The rules the jobs rest on: filters, limits, widths, positions, where settings live, headers, order, locks.</summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class RuleTests
    Inherits ToolRun

    Private Const FitRow As String = "25.00 H7"
    Private Const TolRow As String = "40.00 "

    ''' <summary>Draws the table of the standard draft (or one on the background Back) with settings saved on Sheet1 and returns its texts.</summary>
    Private Function Draw(ByVal Change As Action(Of TolTableProperties), Optional ByRef Doc As DraftDocument = Nothing, Optional ByVal Back As String = Background) As List(Of String)
        ' Order matters: the draft is opened and the tool initialised before the settings are
        ' written on Sheet1, so the command run next reads them. Doc is handed back ByRef for
        ' tests that need the sheet afterwards.
        Doc = OpenDraft(Back:=Back)
        InitTool()
        SaveSettings(Sheet(Doc), Change)
        RunCommand(Doc, 0)
        Return Texts(Sheet(Doc))
    End Function

    ''' <summary>
    ''' Each case states which of the fit row and the toleranced row survive the filter. The plain
    ''' 0.06 m size, whose text starts with "60", has neither a class nor tolerances and must be
    ''' absent in both cases.
    ''' </summary>
    <TestCase(TolTableProperties.DimFilterConstants.OnlyClasses, True, False)>
    <TestCase(TolTableProperties.DimFilterConstants.OnlyTolerances, False, True)>
    Public Sub Filter_KeepsFitsOrTolerances(ByVal Filter As TolTableProperties.DimFilterConstants, ByVal Fit As Boolean, ByVal Tolerance As Boolean)
        Dim Cells As List(Of String) = Draw(Sub(p) p.Filter = Filter)
        Assert.That({Cells.Contains(FitRow), Cells.Contains(TolRow), Cells.Exists(Function(t) t.StartsWith("60"))}, [Is].EqualTo({Fit, Tolerance, False}))
    End Sub

    <Test> Public Sub Limits_FitWithoutClassEntryGetsNoDeviations()
        ' The class file is replaced by a single H7 entry for sizes over 30 up to 50 mm, so the 25
        ' mm fit finds no entry. Its deviation cell then reads 0 over 0, and both limits equal the
        ' nominal 25.000.
        File.WriteAllText(Path.Combine(Dir, "classes.txt"), "H7;30;50;0.025;0")
        Dim Cells As List(Of String) = Draw(Sub(p) p.TabellenForm = TolTableProperties.TableForm.TolerancesLimits)
        Assert.That(Cells, Has.Member("0" & vbLf & "0").And.Member("25.000" & vbLf & "25.000"))
    End Sub

    <Test> Public Sub ColumnWidths_OnlyGrowToTheHeaderText()
        Dim Prefs As String = Path.Combine(Dir, "prefs")
        Directory.CreateDirectory(Prefs)
        ' The global preferences give a size column width of 0.05 and a deviation column width of
        ' 0.001. Nothing is saved on the sheet, so the run starts from these values and writes its
        ' result back onto Sheet1.
        File.WriteAllText(Path.Combine(Prefs, "ClsTab.xml"), "<ProgramOptions Name=""ClsTab""><TolTableProperties><BreiteMass>0.05</BreiteMass>" &
                          "<BreiteAbmass>0.001</BreiteAbmass></TolTableProperties></ProgramOptions>")
        Dim Doc As DraftDocument = OpenDraft()
        InitTool(Prefs)
        RunCommand(Doc, 0)
        Dim Saved As TolTableProperties = TolTableProperties.ReadPasTabAttributes(Sheet(Doc))
        Assert.That(Saved.BreiteMass, [Is].EqualTo(0.05))
        ' 0.05 is kept because it already exceeds what its header needs, while 0.001 grows to the
        ' header text width: " Deviation " has 11 characters, and 11 × 0.0035 × 0.7 = 0.02695.
        Assert.That(Saved.BreiteAbmass, [Is].EqualTo(" Deviation ".Length * 0.0035 * 0.7).Within(0.000001))
    End Sub

    ''' <summary>Corner offsets 20 mm: the table's box lies against the chosen corner (top corners one line lower).</summary>
    <TestCase(TolTableProperties.TablePosition.BottomLeft, 0.02, Double.NaN, 0.02, Double.NaN)>
    <TestCase(TolTableProperties.TablePosition.BottomRight, Double.NaN, 0.4, 0.02, Double.NaN)>
    <TestCase(TolTableProperties.TablePosition.TopLeft, 0.02, Double.NaN, Double.NaN, 0.27127)>
    <TestCase(TolTableProperties.TablePosition.TopRight, Double.NaN, 0.4, Double.NaN, 0.27127)>
    Public Sub Position_FromCornerOffsets(ByVal Pos As TolTableProperties.TablePosition, ByVal Left As Double, ByVal Right As Double, ByVal Bottom As Double, ByVal Top As Double)
        Dim Doc As DraftDocument = Nothing
        ' All eight corner offsets are set to 0.02 m, so only the selected corner decides which
        ' two edges are checked.
        Draw(Sub(p)
                 p.SelectPos = Pos
                 p.LeftB = 0.02 : p.LeftT = 0.02 : p.RightB = 0.02 : p.RightT = 0.02
                 p.BottomL = 0.02 : p.BottomR = 0.02 : p.TopL = 0.02 : p.TopR = 0.02
             End Sub, Doc)
        Dim Box() As Double = Bounds(Sheet(Doc))
        ' Expected is ordered as Bounds returns its edges (left, bottom, right, top), and NaN
        ' marks an edge a case does not check. For the right corners 0.42 − 0.02 = 0.4. For the
        ' top corners 0.297 − 0.02 = 0.277, and one line lower gives 0.27127.
        Dim Expected() As Double = {Left, Bottom, Right, Top}
        For i As Integer = 0 To 3
            If Not Double.IsNaN(Expected(i)) Then Assert.That(Box(i), [Is].EqualTo(Expected(i)).Within(0.000001), "edge " & i)
        Next
    End Sub

    <Test> Public Sub Position_AutoDockBesideTitleBlockInFrame()
        Dim Doc As DraftDocument = Nothing
        Draw(Sub(p)
                 p.AutoAlign = True
                 p.SelectPos = TolTableProperties.TablePosition.BottomRight
             End Sub, Doc)
        Dim Box() As Double = Bounds(Sheet(Doc))
        ' With AutoAlign the table stands on the frame's bottom line at y = 0.01. Its right edge
        ' meets the left side of the title block at x = 0.23, not the frame's right line at 0.41.
        Assert.That({Box(1), Box(2)}, [Is].EqualTo({0.01, 0.23}).Within(0.000001))
    End Sub

    <Test> Public Sub Position_AutoDockBottomLeftRightOfCornerBlock()
        Dim Doc As DraftDocument = Nothing
        Draw(Sub(p)
                 p.AutoAlign = True
                 p.SelectPos = TolTableProperties.TablePosition.BottomLeft
             End Sub, Doc, Background.Replace("x1='0.23' y1='0.01' x2='0.41'", "x1='0.01' y1='0.01' x2='0.1'"))
        Dim Box() As Double = Bounds(Sheet(Doc))
        ' The title block was moved to the lower left corner, spanning x from 0.01 to 0.1. The
        ' table therefore docks to its right, with its left edge at 0.1 and its bottom on the
        ' frame at 0.01.
        Assert.That({Box(0), Box(1)}, [Is].EqualTo({0.1, 0.01}).Within(0.000001))
    End Sub

    ''' <summary>Background lines without a bottom side give no frame: the table takes the sheet's own corner.</summary>
    <Test> Public Sub Position_AutoDockBackgroundLinesWithoutFrameTakeSheetCorner()
        Dim Doc As DraftDocument = Nothing
        Draw(Sub(p)
                 p.AutoAlign = True
                 p.SelectPos = TolTableProperties.TablePosition.BottomRight
             End Sub, Doc, Background.Replace("<Line2d x1='0.01' y1='0.01' x2='0.41' y2='0.01'/>", ""))
        Dim Box() As Double = Bounds(Sheet(Doc))
        ' Once the frame's bottom line is removed, the table takes the sheet's own corner: bottom
        ' 0 and right 0.42, the sheet width.
        Assert.That({Box(1), Box(2)}, [Is].EqualTo({0.0, 0.42}).Within(0.000001))
    End Sub

    <Test> Public Sub Settings_SheetBeforeBackground()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        ' Conflicting filters are saved on Sheet1 and on its A3 background. The rows drawn show
        ' that Sheet1's OnlyClasses wins.
        SaveSettings(Sheet(Doc), Sub(p) p.Filter = TolTableProperties.DimFilterConstants.OnlyClasses)
        SaveSettings(Sheet(Doc, "A3"), Sub(p) p.Filter = TolTableProperties.DimFilterConstants.OnlyTolerances)
        RunCommand(Doc, 0)
        Assert.That(Texts(Sheet(Doc)), Has.Member(FitRow).And.No.Member(TolRow))
    End Sub

    <Test> Public Sub Settings_SavedOnWorkingSheetThenTakenFromBackground()
        Dim First As DraftDocument = OpenDraft()
        InitTool()
        ' A first run with nothing saved anywhere stores its settings on the working sheet only
        ' and leaves the background without attributes.
        RunCommand(First, 0)
        Assert.That({TolTableProperties.HasPasTabAttributes(Sheet(First)), TolTableProperties.HasPasTabAttributes(Sheet(First, "A3"))}, [Is].EqualTo({True, False}))

        Dim Second As DraftDocument = OpenDraft(Name:="second")
        ' The second draft carries settings only on its background, with OnlyTolerances. The drawn
        ' rows show these are taken when Sheet1 has none.
        SaveSettings(Sheet(Second, "A3"), Sub(p) p.Filter = TolTableProperties.DimFilterConstants.OnlyTolerances)
        RunCommand(Second, 0)
        Assert.That(Texts(Sheet(Second)), Has.Member(TolRow).And.No.Member(FitRow))
    End Sub

    <Test> Public Sub Settings_ReadBackKeepsStoredValuesAndListsOnce()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        SaveSettings(Sheet(Doc), Sub(p) p.Filter = TolTableProperties.DimFilterConstants.OnlyClasses)
        Dim Read As TolTableProperties = TolTableProperties.ReadPasTabAttributes(Sheet(Doc))
        Dim Fresh As New TolTableProperties
        Assert.That(Read.Filter, [Is].EqualTo(TolTableProperties.DimFilterConstants.OnlyClasses))
        ' Only Filter was changed, so every other value read back must equal a fresh default
        ' instance. Comparing the lists would catch a read that appends the stored entries to the
        ' default lists instead of replacing them.
        Assert.That({Read.Decimals, Read.LangList, Read.TableColumnsList}, [Is].EqualTo({Fresh.Decimals, Fresh.LangList, Fresh.TableColumnsList}))
    End Sub

    <Test> Public Sub Settings_AttributePresentGivesItsType()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        SaveSettings(Sheet(Doc), Sub(p) p.Filter = TolTableProperties.DimFilterConstants.OnlyClasses)
        Dim AttrType As Integer
        ' The settings are stored as a text attribute named TolTableAttr in the attribute set
        ' PBUSETools. IsAttributePresent reports the attribute's type through its ByRef argument.
        Assert.That(New SE_Attributes With {.AttributeListName = "PBUSETools"}.IsAttributePresent(Sheet(Doc), "TolTableAttr", AttrType))
        Assert.That(AttrType, [Is].EqualTo(CInt(AttributeTypeConstants.igAttributeText)))
    End Sub

    <Test> Public Sub Headers_SecondLanguageUnderFirst()
        ' Setting a second language adds the German header texts while the English ones stay.
        Dim Cells As List(Of String) = Draw(Sub(p) p.SecondLanguage = "de-DE")
        Assert.That(Cells, Has.Member("Fit").And.Member("Passmaß").And.Member("Deviation").And.Member("Abmaß"))
    End Sub

    <Test> Public Sub Headers_SecondLanguageSetInDialog()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        ' Command 1 opens the properties dialog and leaves it open as the current command's
        ' dialog. This lets the test change the selected properties and press OK itself.
        RunCommand(Doc, 1)
        Dim Dialog As frmMain = CType(LanreBex.VALRETIATool.MyCommands.CurrentCommand.Dialog, frmMain)
        CType(Dialog.PropGrid.SelectedObject, TolTableProperties).SecondLanguage = "de-DE"
        Dialog.BtnOK.PerformClick()
        ' A smaller y means lower on the sheet, so the German deviation header must be drawn below
        ' the English one.
        Assert.That(Cell(Sheet(Doc), "Abmaß").y, [Is].LessThan(Cell(Sheet(Doc), "Deviation").y))
    End Sub

    ''' <summary>Ascending puts the smallest size at the top whether the table hangs from a top or stands on a bottom corner.</summary>
    <TestCase(TolTableProperties.TablePosition.TopLeft, True)>
    <TestCase(TolTableProperties.TablePosition.BottomLeft, True)>
    <TestCase(TolTableProperties.TablePosition.TopLeft, False)>
    Public Sub Sort_DirectionAgainstCorner(ByVal Pos As TolTableProperties.TablePosition, ByVal Ascending As Boolean)
        Dim Doc As DraftDocument = Nothing
        Draw(Sub(p)
                 p.SelectPos = Pos
                 p.SortAscending = Ascending
             End Sub, Doc)
        ' A higher y means higher on the sheet. The 25 mm fit row standing above the 40 mm
        ' toleranced row therefore means the smallest size is at the top.
        Assert.That(Cell(Sheet(Doc), FitRow).y > Cell(Sheet(Doc), TolRow).y, [Is].EqualTo(Ascending))
    End Sub

    <Test> Public Sub Lock_OtherHostVersionLocksCommands()
        ' Setting this variable before initialisation makes InitializeToolEx return False. The
        ' command then reports 0 as its UI state, and running it draws nothing. StopHost clears
        ' the variable after each test.
        System.Environment.SetEnvironmentVariable("CADHOST_VERSION", "106")
        Dim Doc As DraftDocument = OpenDraft()
        Assert.That(InitTool(), [Is].False)
        Assert.That(Tool.GetUpdatedUICommand(0), [Is].EqualTo(0))
        RunCommand(Doc, 0)
        Assert.That(Table(Sheet(Doc)), [Is].Empty)
    End Sub

    <Test> Public Sub Lock_PreferencesRequiredWithHost()
        ' Initialisation fails both with an empty global path and with the test folder, which
        ' holds no ClsTab.xml. Across both attempts, exactly one message about the unreadable
        ' preferences file is shown.
        Assert.That(InitTool(""), [Is].False)
        Assert.That(InitTool(Dir), [Is].False)
        Assert.That(Messages, Has.Exactly(1).StartsWith("The global preferences file ClsTab.xml could not be read"))
        Assert.That(Tool.GetUpdatedUICommand(0), [Is].EqualTo(0))
    End Sub

    <Test> Public Sub Lock_InitAgainAfterTerminate()
        Assert.That(InitTool(), [Is].True)
        Assert.That(Tool.TerminateTool(), [Is].True)
        ' The same tool object is initialised again after TerminateTool, and its command texts
        ' must be available again.
        Assert.That(Tool.InitializeToolEx("en-US", App, Path.Combine(TestContext.CurrentContext.TestDirectory, "Preferences")), [Is].True)
        Assert.That(Tool.GetCommandText(1), [Is].EqualTo("Table properties"))
    End Sub

    ''' <summary>Without host and global path no options are made; terminating must still work.</summary>
    <Test> Public Sub Lock_TerminateAfterInitWithoutHostOrPath()
        ' The test runs in a new domain, so shared state left by earlier tests cannot hide the
        ' case. InitializeTool gets Nothing as its host, and TerminateTool must still not throw.
        Assert.DoesNotThrow(Sub() InFreshDomain(AddressOf InitWithoutHostThenTerminate))
    End Sub

    Private Shared Sub InitWithoutHostThenTerminate()
        Dim Fresh As New LanreBex.VALRETIATool
        Fresh.InitializeTool("en-US", Nothing)
        Fresh.TerminateTool()
    End Sub

    ''' <summary>Table properties made before any tool info set a language.</summary>
    <Test> Public Sub Properties_NewBeforeAnyLanguage()
        ' In a fresh domain no tool info has set the shared language yet, so creating properties
        ' there must not throw.
        Assert.DoesNotThrow(Sub() InFreshDomain(AddressOf NewProperties))
    End Sub

    Private Shared Sub NewProperties()
        Dim Props As New TolTableProperties
    End Sub

    <Test> Public Sub Info_SecondInstanceTakesTheSharedLanguage()
        Dim First As New VALRETIAToolInfo
        First.SetLanguage("en-US")
        Dim Second As New VALRETIAToolInfo
        ' SetLanguage is never called on the second instance, yet it reports "en-US", because the
        ' language set through the first instance is shared.
        Assert.That({Second.GetLanguage, Second.GetToolName}, [Is].EqualTo({"en-US", "Tolerance table"}))
    End Sub

    <Test> Public Sub Command_IndexOutOfRange()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        ' Index 2 lies past the two commands and is ignored without a message, while a negative
        ' index shows "command not implemented -1". Neither index draws a table.
        RunCommand(Doc, 2)
        Assert.That(Messages, [Is].Empty)
        RunCommand(Doc, -1)
        Assert.That(Messages, [Is].EqualTo({"command not implemented -1"}))
        Assert.That(Table(Sheet(Doc)), [Is].Empty)
    End Sub

    <Test> Public Sub Properties_BackgroundSheetAborts()
        ' With the A3 background sheet active, the properties command refuses to start and leaves
        ' no current command. It also keeps the old text box on the background's table layer.
        Dim Doc As DraftDocument = OpenDraft(ActiveSheet:="A3")
        InitTool()
        RunCommand(Doc, 1)
        Assert.That(Messages, [Is].EqualTo({"BG Sheet not allowed"}))
        Assert.That(LanreBex.VALRETIATool.MyCommands.CurrentCommand, [Is].Null)
        Assert.That(Texts(Sheet(Doc, "A3")), [Is].EqualTo({"old"}))
    End Sub

    <Test> Public Sub Properties_CancelEndsWithoutSaving()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        RunCommand(Doc, 1)
        ' Cancel ends the command, and nothing is saved on the sheet.
        CType(LanreBex.VALRETIATool.MyCommands.CurrentCommand.Dialog, frmMain).BtnCancel.PerformClick()
        Assert.That(LanreBex.VALRETIATool.MyCommands.CurrentCommand, [Is].Null)
        Assert.That(TolTableProperties.HasPasTabAttributes(Sheet(Doc)), [Is].False)
    End Sub

    ''' <summary>The dialog works in mm; ended with OK or Cancel it leaves the draft in its own unit (inch, code 59 here).</summary>
    <TestCase(True), TestCase(False)>
    Public Sub Properties_EndKeepsDraftUnit(ByVal PressOK As Boolean)
        Dim Doc As DraftDocument = OpenDraft()
        Dim Distance As UnitOfMeasure = Doc.UnitsOfMeasure.Item(1)
        ' 59 is the draft's unit before the run. While the dialog is open the unit is 17, the mm
        ' code OpenDraft writes, and either button must restore 59.
        Distance.Units = 59
        InitTool()
        RunCommand(Doc, 1)
        Assert.That(Distance.Units, [Is].EqualTo(17))
        Dim Dialog As frmMain = CType(LanreBex.VALRETIATool.MyCommands.CurrentCommand.Dialog, frmMain)
        If PressOK Then Dialog.BtnOK.PerformClick() Else Dialog.BtnCancel.PerformClick()
        Assert.That(Distance.Units, [Is].EqualTo(59))
    End Sub

    ''' <summary>Runs Run in a new application domain, whose shared state is that of a host that has not used the tool yet.</summary>
    Private Shared Sub InFreshDomain(ByVal Run As CrossAppDomainDelegate)
        ' The new domain copies the current domain's setup, so it loads from the same place.
        ' Unload sits in Finally, so the domain is dropped even when Run throws.
        Dim Domain As AppDomain = AppDomain.CreateDomain("fresh", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Domain.DoCallBack(Run)
        Finally
            AppDomain.Unload(Domain)
        End Try
    End Sub

    ''' <summary>Left, bottom, right and top edge of the drawn table.</summary>
    Private Function Bounds(ByVal OnSheet As Sheet) As Double()
        ' Starting at MaxValue and MinValue lets the first box set every edge. With no table
        ' boxes, these starting values are returned unchanged.
        Dim r() As Double = {Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue}
        For Each b As TextBox In Table(OnSheet)
            Dim x1, y1, x2, y2 As Double
            b.Range(x1, y1, x2, y2)
            ' Range returns each box's corners through its ByRef arguments. The array is then
            ' rebuilt from the running minimum of left and bottom and the running maximum of right
            ' and top.
            r = {Math.Min(r(0), x1), Math.Min(r(1), y1), Math.Max(r(2), x2), Math.Max(r(3), y2)}
        Next
        Return r
    End Function
End Class
