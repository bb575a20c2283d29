Imports System.IO
Imports System.Reflection

''' <summary>
''' Runs the tool as the add-in would behind the licence check: the tool info's language, then
''' InitializeToolEx with the stand-in host and a global preferences folder, then StartCommand on a
''' draft opened from a document file written here. Message boxes are answered with OK and their
''' texts kept in Messages; the user's own options go to a folder of the test.
''' </summary>
Public MustInherit Class ToolRun
    Protected Const TableLayer As String = "Passmaß"
    Protected App As Application
    Protected Tool As LanreBex.VALRETIATool
    Protected Dir As String
    Protected ReadOnly Messages As New List(Of String)
    Private WithEvents Answerer As New System.Windows.Forms.Timer With {.Interval = 50}

    ''' <summary>A fit (H7), a toleranced size (+0.1/-0.2 mm) and a plain size.</summary>
    Protected Const Dims As String =
        "<Dimensions><Dimension Value='0.025' ToleranceClass='H7'/><Dimension Value='0.04' UpperTolerance='0.0001' LowerTolerance='-0.0002'/>" &
        "<Dimension Value='0.06'/></Dimensions>"

    ''' <summary>A background with a frame 10 mm inside the A3 sheet, a title block at its lower right corner and an old table box.</summary>
    Protected Const Background As String =
        "<Sheet Name='A3' Section='igBackgroundSection'><SheetSetup SheetWidth='0.42' SheetHeight='0.297'/>" &
        "<Layers Active='Default'><Layer Name='Default'/><Layer Name='Passmaß'/></Layers>" &
        "<TextBoxes><TextBox x='0.2' y='0.2' Layer='Passmaß'><Text>old</Text></TextBox></TextBoxes>" &
        "<Lines2d><Line2d x1='0.01' y1='0.01' x2='0.41' y2='0.01'/><Line2d x1='0.41' y1='0.01' x2='0.41' y2='0.287'/>" &
        "<Line2d x1='0.41' y1='0.287' x2='0.01' y2='0.287'/><Line2d x1='0.01' y1='0.287' x2='0.01' y2='0.01'/></Lines2d>" &
        "<BlockOccurrences><BlockOccurrence Name='Title'><BlockView><Lines2d><Line2d x1='0.23' y1='0.01' x2='0.41' y2='0.05'/>" &
        "</Lines2d></BlockView></BlockOccurrence></BlockOccurrences></Sheet>"

    <SetUp> Public Sub StartHost()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dir = Path.Combine(Path.GetTempPath(), "ClsTabTest" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        System.Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Dir)
        File.WriteAllText(Path.Combine(Dir, "classes.txt"), "; class;over;up to;upper;lower (mm)" & vbLf & "H7;10;18;0.018;0" & vbLf & "H7;18;30;0.021;0")
        App = New Application
        App.SetGlobalParameter(ApplicationGlobalConstants.seApplicationGlobalToleranceClassesFile, Path.Combine(Dir, "classes.txt"))
        Messages.Clear()
        Answerer.Start()
    End Sub

    <TearDown> Public Sub StopHost()
        Answerer.Stop()
        System.Environment.SetEnvironmentVariable("CADHOST_VERSION", Nothing)
        System.Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        Directory.Delete(Dir, True)
    End Sub

    Private Sub Answerer_Tick(sender As Object, e As EventArgs) Handles Answerer.Tick
        For Each Dlg As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
            If Dlg.Modal AndAlso Dlg.GetType.Name = "MessageBoxForm" Then
                Messages.Add(CStr(Dlg.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Dlg)))
                Dlg.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        Next
    End Sub

    ''' <summary>Sets the tool info's language and initialises the tool with the given global preferences folder.</summary>
    Protected Function InitTool(Optional ByVal PrefsPath As String = Nothing, Optional ByVal Language As String = "en-US") As Boolean
        Dim Info As New VALRETIAToolInfo
        Info.SetLanguage(Language)
        Tool = New LanreBex.VALRETIATool
        Return Tool.InitializeToolEx(Language, App, If(PrefsPath, Path.Combine(TestContext.CurrentContext.TestDirectory, "Preferences")))
    End Function

    ''' <summary>Writes and opens a draft whose working sheet Sheet1 (on the A3 background Back) holds Content.</summary>
    Protected Function OpenDraft(Optional ByVal Content As String = Dims, Optional ByVal ActiveSheet As String = "Sheet1", Optional ByVal Name As String = "draft",
                                 Optional ByVal Back As String = Background) As DraftDocument
        Dim FileName As String = Path.Combine(Dir, Name & ".dft.xml")
        File.WriteAllText(FileName, ("<DraftDocument Type='igDraftDocument' ActiveSheet='" & ActiveSheet & "'>" &
            "<UnitsOfMeasure><UnitOfMeasure Type='1' Units='17' Name='mm' Factor='1000' Digits='1'/></UnitsOfMeasure><Sheets>" &
            "<Sheet Name='Sheet1' Background='A3' BackgroundVisible='true'><SheetSetup SheetWidth='0.42' SheetHeight='0.297'/>" &
            Content & "</Sheet>" & Back & "</Sheets></DraftDocument>").Replace("'", """"))
        Return CType(App.Documents.Open(FileName), DraftDocument)
    End Function

    Protected Function Sheet(ByVal Doc As DraftDocument, Optional ByVal Name As String = "Sheet1") As Sheet
        Return Doc.Sheets.Item(Name)
    End Function

    ''' <summary>Saves table settings on a sheet as the tool does, starting from the defaults.</summary>
    Protected Sub SaveSettings(ByVal OnSheet As Sheet, ByVal Change As Action(Of TolTableProperties))
        Dim Props As New TolTableProperties With {.AutoAlign = False}
        Change(Props)
        TolTableProperties.SavePasTabAttributes(OnSheet, Props)
    End Sub

    Protected Sub RunCommand(ByVal Doc As DraftDocument, ByVal Index As Short)
        Tool.StartCommand(Index, Doc)
    End Sub

    ''' <summary>The text boxes of the table layer of a sheet.</summary>
    Protected Function Table(ByVal OnSheet As Sheet) As List(Of TextBox)
        Return OnSheet.TextBoxes.List.FindAll(Function(b) b.Layer = TableLayer)
    End Function

    Protected Function Texts(ByVal OnSheet As Sheet) As List(Of String)
        Return Table(OnSheet).ConvertAll(Function(b) b.Text)
    End Function

    Protected Function Cell(ByVal OnSheet As Sheet, ByVal Text As String) As TextBox
        Return Table(OnSheet).Find(Function(b) b.Text = Text)
    End Function
End Class
