Imports Microsoft.Win32
Imports AdvPropPublish

''' <summary>One test per job of AdvProp, run behind the licence check.</summary>
<TestFixture> Public Class Jobs
    Inherits HostSide

    ''' <summary>
    ''' Checks the identity values the info object reports, then that the first start writes a
    ''' default option file whose path the tool records in the registry under REG_PATH.
    ''' </summary>
    <Test> Public Sub InfoAndFirstStartWritesTheDefaultOptionFile()
        Dim Info As New VALRETIAToolInfo
        Info.SetLanguage("en-US")
        Assert.AreEqual({"7", "AdvProp", "107"}, {Info.GetToolIndex.ToString, Info.GetToolShortName, Info.GetToolSEVersion.ToString})
        StringAssert.StartsWith("Advanced properties as variables", Info.GetToolDescription)

        ' XDG_CONFIG_HOME points at the test folder only while InitializeTool runs, so the default
        ' file is written there. The Finally block restores the old value even if initialisation
        ' throws, so later tests see the original environment.
        Dim OldHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Dir)
        Try
            Tool = New AdvPropPublish.VALRETIATool
            Assert.IsTrue(Tool.InitializeTool("en-US", App))
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", OldHome)
        End Try
        ' The registry entry must point into Dir, which shows the file came from the redirected
        ' folder.
        Dim IniFile As String = CStr(Registry.CurrentUser.OpenSubKey(REG_PATH).GetValue("OptionsFile"))
        StringAssert.StartsWith(Dir, IniFile)
        Dim Text As String = File.ReadAllText(IniFile)
        ' V102 is the option file version that the Rules tests expect after migration and compare
        ' against a wrong version.
        StringAssert.Contains("Version=V102", Text)
        StringAssert.Contains("MassPropertyName=Mass", Text)
    End Sub

    ''' <summary>
    ''' With default options, one save publishes mass both as a file variable and as a property.
    ''' 7.85 kg for a volume of 0.001 means a density of 7850.
    ''' </summary>
    <Test> Public Sub SavingAPartPublishesMassVolumeAndSurface()
        Init()
        Open("shaft.par", PartXml("0.001")).Save()
        Assert.AreEqual(7.85, Num(FileVar("shaft.par", "Mass")), 0.000001)
        Assert.AreEqual(7.85, Num(FileProp("shaft.par", "Mass")), 0.000001)
        Assert.AreEqual(0.001, Num(FileProp("shaft.par", "Volume")), 0.000000001)
        Assert.AreEqual(0.06, Num(FileProp("shaft.par", "Surface")), 0.000000001)
        ' The stamp holds the document's geometry version; Rules sets that version to 4 and then
        ' reads "4" in this property.
        Assert.AreEqual("3", FileProp("shaft.par", "__PAP_Phys_Version"))
    End Sub

    ''' <summary>A 100 x 50 mm flat pattern bent once: two flanges and a bend zone on top.</summary>
    Public Shared Function FlatBody() As String
        ' The eight points run round the outline. The extra pairs at x = 0.04 and x = 0.045 on
        ' both long sides mark where the 5 mm bend zone starts and ends.
        Dim P(,) As Double = {{0, 0}, {0.04, 0}, {0.045, 0}, {0.1, 0}, {0.1, 0.05}, {0.045, 0.05}, {0.04, 0.05}, {0, 0.05}}
        Dim Edges As New Text.StringBuilder
        ' The three top faces are the left flange (edges 1, 7, 8, 9), the bend zone (edges 2, 6,
        ' 9, 10) and the right flange (edges 3, 4, 5, 10). The last face is the bottom, which is
        ' given only a normal.
        Dim Faces As New Text.StringBuilder("<Face Edges=""1 7 8 9"" /><Face Edges=""2 6 9 10"" /><Face Edges=""3 4 5 10"" /><Face Normal=""0 0 -1"" />")
        ' InvariantCulture keeps the decimal point in coordinates under cultures such as de-DE.
        ' The i Mod 8 lets edge 8 close the outline back to point 0.
        Dim Pt = Function(i As Integer, z As String) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", P(i Mod 8, 0), P(i Mod 8, 1), z)
        For i As Integer = 0 To 7
            ' Top edges 1 to 8 lie at z = 0 and bottom edges 11 to 18 lie at z = -0.002, the 2 mm
            ' thickness. Each side face pairs edge i + 1 with edge i + 11.
            Edges.AppendFormat("<Edge Id=""{0}"" Start=""{1}"" End=""{2}"" />", i + 1, Pt(i, "0"), Pt(i + 1, "0"))
            Edges.AppendFormat("<Edge Id=""{0}"" Start=""{1}"" End=""{2}"" />", i + 11, Pt(i, "-0.002"), Pt(i + 1, "-0.002"))
            Faces.AppendFormat("<Face Normal=""1 0 0"" Edges=""{0} {1}"" />", i + 1, i + 11)
        Next
        ' Edges 9 and 10 are the bend lines across the 50 mm width. Each is 0.05 long, which is
        ' the MaxBendLength the sheet-metal test expects.
        Edges.Append("<Edge Id=""9"" Start=""0.04 0 0"" End=""0.04 0.05 0"" /><Edge Id=""10"" Start=""0.045 0 0"" End=""0.045 0.05 0"" />")
        Return "<Body><FaceList>" & Faces.ToString & "</FaceList><EdgeList>" & Edges.ToString & "</EdgeList></Body>"
    End Function

    ''' <summary>A sheet-metal part 2 mm thick with that flat pattern.</summary>
    Public Shared Function SheetMetalXml() As String
        ' Density 7850 and model volume 0.00001 give the 0.0785 kg mass asserted later. The cut
        ' sizes 0.1 and 0.05 match the flat pattern's outline.
        Return "<SheetMetalDocument Density=""7850"" Thickness=""0.002""><Variables><variable Name=""MaterialThickness"" Value=""0.002"" />" &
               "<variable Name=""BendRadius"" Value=""0.001"" /><variable Name=""Flat_Pattern_Model_CutSizeX"" Value=""0.1"" />" &
               "<variable Name=""Flat_Pattern_Model_CutSizeY"" Value=""0.05"" /></Variables><Models><Model Volume=""0.00001"" Area=""0.0103"" /></Models>" &
               "<FlatPatternModels><FlatPatternModel CutSizeX=""0.1"" CutSizeY=""0.05"">" & FlatBody() & "</FlatPatternModel></FlatPatternModels>" &
               "<BendTable BendCount=""1"" /></SheetMetalDocument>"
    End Function

    <Test> Public Sub SavingASheetMetalPartPublishesFlatSizeThicknessAndBends()
        ' Blank names for cut velocity and cut time switch those outputs off. Splitting adds
        ' Number and Unit properties next to each value.
        Init("ToolOptions\EnableSheetMetalCalculation=True", "ToolOptions\SplitNumberAndUnit=True",
             "SheetMetalOptions\EnableSheetMetalPublishFlatDimension=True", "SheetMetalOptions\CutVelocityVariableName=",
             "SheetMetalOptions\CutTimeVariableName=")
        Open("sheet.psm", SheetMetalXml()).Save()
        ' Cut sizes of 0.1 m and 0.05 m and a thickness of 0.002 m come out as 100, 50 and 2 with
        ' the unit mm. Bends takes its value from BendCount = 1.
        Assert.AreEqual({"100", "50", "2", "mm", "1"}, {FileProp("sheet.psm", "Abwicklung_x_SchnittgrößeNumber"), FileProp("sheet.psm", "Abwicklung_y_SchnittgrößeNumber"),
                        FileProp("sheet.psm", "MaterialstärkeNumber"), FileProp("sheet.psm", "MaterialstärkeUnit"), FileProp("sheet.psm", "Bends")})
        ' The unsplit property keeps the thickness in metres.
        Assert.AreEqual(0.002, Num(FileProp("sheet.psm", "Materialstärke")))
        ' The cut length is the outline perimeter: 0.04 + 0.005 + 0.055 + 0.05 + 0.055 + 0.005 +
        ' 0.04 + 0.05 = 0.3.
        Assert.AreEqual(0.3, Num(FileVar("sheet.psm", "CutLength")), 0.0000001)
        Assert.AreEqual(0.05, Num(FileVar("sheet.psm", "MaxBendLength")), 0.0000001)
        Assert.AreEqual(0.0785, Num(FileProp("sheet.psm", "Mass")), 0.0000001)
    End Sub

    ''' <summary>
    ''' Answer = Yes pre-answers the host's question, so starting the command sums the assembly and
    ''' updates its parts. The save then publishes the sum, and exactly one report message is
    ''' expected.
    ''' </summary>
    <Test> Public Sub PhysicalPropertiesCommandSumsTheAssemblyAndUpdatesItsParts()
        Init("ToolOptions\EnableAssemblyCalculation=True")
        Dim Doc = OpenAssembly()
        Answer = DialogResult.Yes
        App.StartCommand(25038)
        Doc.Save()
        StringAssert.StartsWith("The physical properties of ""asm.asm""", Messages.Single)
        Assert.AreEqual(13.25, Num(FileVar("asm.asm", "Mass")), 0.000001)
        Assert.AreEqual(13.25, Num(FileProp("asm.asm", "Mass")), 0.000001)
        Assert.AreEqual(5.4, Num(FileProp("p2.par", "Mass")), 0.000001)
    End Sub

    ''' <summary>
    ''' A view scale factor of 0.5 is published as the number 0.5 and as the text 1:2, and the sheet
    ''' option igIsoA3Wide is named A3. The saved file also gets 0.5 as its default view scale.
    ''' </summary>
    <Test> Public Sub SavingADraftPublishesMainViewScaleAndPaperSize()
        Init("ToolOptions\EnableDraftCalculation=True")
        Open("draw.dft", "<DraftDocument><Sheets><Sheet Name=""Sheet1""><SheetSetup SheetSizeOption=""igIsoA3Wide"" />" &
             "<DrawingViews><DrawingView Name=""A"" ScaleFactor=""0.5"" /></DrawingViews></Sheet></Sheets></DraftDocument>").Save()
        Assert.AreEqual({"0.5", "0.5", "1:2", "A3"}, {FileVar("draw.dft", "MainScale"), FileProp("draw.dft", "MainScaleFactor"),
                        FileProp("draw.dft", "MainScale"), FileProp("draw.dft", "SheetSize")})
        StringAssert.Contains("DefaultDrawingViewScale=""0.5""", File.ReadAllText(Path.Combine(Dir, "draw.dft")))
    End Sub

    ''' <summary>
    ''' The template names SummaryInformation|Titel while the file stores Title, yet the result is
    ''' "DIN 912 Schraube". So either name of that built-in property is accepted.
    ''' </summary>
    <Test> Public Sub SavingMapsPropertiesIntoTheFile()
        Init("ToolOptions\EnablePropertyMapping=True", "Mappings\KeyProperty1=Custom|Norm",
             "Mappings\Mapping1=Custom|Benennung:<Custom|Norm> <SummaryInformation|Titel>")
        Open("screw.par", PartXml("0.001", Inner:="<Properties><Properties Name=""Custom""><Property Name=""Norm"">DIN 912</Property></Properties>" &
             "<Properties Name=""SummaryInformation""><Property Name=""Title"">Schraube</Property></Properties></Properties>")).Save()
        Assert.AreEqual("DIN 912 Schraube", FileProp("screw.par", "Benennung"))
    End Sub

    ''' <summary>
    ''' The material table is written before Init so that the combo box can list Steel and
    ''' Aluminium.
    ''' </summary>
    <Test> Public Sub AskPropertiesDialogWritesItsFieldsAndTheMaterial()
        WriteMaterialTable()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Custom|Benennung", "PropDialog\PropertyAlias1=Name",
             "PropDialog\PropertyName2=MechanicalModeling|Material", "PropDialog\PropertyOption2=MATERIAL")
        Dim Shown As String = Nothing
        ' OnDialog runs while the dialog is shown. Cell (1, 1) holds the field of the second
        ' configured property, the material. Its text and list are recorded before Aluminium is
        ' chosen and field 0 is filled.
        OnDialog = Sub(d)
                       Dim Cbo As ComboBox = CType(d.InnerTableLayout.GetControlFromPosition(1, 1), ComboBox)
                       Shown = Cbo.Text & "|" & String.Join(",", Cbo.Items.Cast(Of Object))
                       Cbo.SelectedIndex = Cbo.FindStringExact("Aluminium")
                       SetField(d, 0, "Welle")
                       d.BtnOK.PerformClick()
                   End Sub
        Open("shaft.par", PartXml("0.001").Replace("<PartDocument", "<PartDocument Material=""Steel""")).Save()
        Assert.AreEqual("Steel|Steel,Aluminium", Shown)
        Assert.AreEqual({"Welle", "Aluminium"}, {FileProp("shaft.par", "Benennung"), FileProp("shaft.par", "Material", "MechanicalModeling")})
        ' Choosing Aluminium also changes the part's density to 2700 in the saved file, not just
        ' the property.
        StringAssert.Contains("Material=""Aluminium"" Density=""2700""", File.ReadAllText(Path.Combine(Dir, "shaft.par")))
    End Sub

    ''' <summary>
    ''' Checks that the tool reacts to host events without a save: a part opened during a command
    ''' gets the dialog, and printing another part triggers the calculation.
    ''' </summary>
    <Test> Public Sub HostCommandsAndDocumentEventsTriggerTheTool()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Custom|Benennung")
        OnDialog = Sub(d)
                       SetField(d, 0, "Inplace")
                       d.BtnOK.PerformClick()
                   End Sub
        Open("top.asm", "<AssemblyDocument />")
        Dim InPlace As Object = Nothing
        ' The handler opens inplace.par only when command 10350 is about to run, so the part
        ' appears while that command runs. The dialog then fills Benennung with Inplace.
        AddHandler App.Events.BeforeCommandRun, Sub(id) If id = 10350 Then InPlace = App.Documents.Open(WriteDoc("inplace.par", PartXml("0.001")))
        App.StartCommand(10350)
        Assert.AreEqual(1, Dialogs)
        Assert.AreEqual("Inplace", InPlace.Properties.Item("Custom").Item("Benennung").Value)
        Dim Other = Open("other.par", PartXml("0.002"))
        ' Merely opening a second part shows no dialog and publishes no mass.
        Assert.AreEqual(1, Dialogs)
        Assert.IsNull(Other.Variables.Translate("Mass"))
        ' Printing triggers the calculation: 0.002 at a density of 7850 gives 15.7, twice the mass
        ' of the 0.001 parts.
        Other.PrintOut()
        Assert.AreEqual(15.7, Other.Variables.Translate("Mass").Value, 0.000001)
    End Sub
End Class
