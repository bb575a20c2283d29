Imports AdvPropPublish

''' <summary>The rules the AdvProp jobs rest on: units, names, recalculation, sums, draft, mapping, dialog, options.</summary>
<TestFixture> Public Class Rules
    Inherits HostSide

    ''' <summary>
    ''' The sheet size option goes into {0} and the scale of view B into {1}. View A shows its scale
    ''' of 5, so the main scale has to come from view B.
    ''' </summary>
    Private Const DRAFT_XML As String = "<DraftDocument><Sheets><Sheet Name=""Sheet1""><SheetSetup SheetSizeOption=""{0}"" /><DrawingViews>" &
                                    "<DrawingView Name=""A"" ScaleFactor=""5"" DisplayScale=""true"" /><DrawingView Name=""B"" ScaleFactor=""{1}"" />" &
                                    "</DrawingViews></Sheet></Sheets></DraftDocument>"

    ''' <summary>
    ''' Rounding to two places: 0.0001234567 m³ at 7850 kg/m³ is 0.969135 kg, which becomes 969.14
    ''' g, and 123.4567 cm³ becomes 123.46. The surface has no unit option, and 0.06 m² comes out as
    ''' 60000 mm².
    ''' </summary>
    <Test> Public Sub SplitValuesAreRoundedInTheConfiguredUnits()
        Init("ToolOptions\SplitNumberAndUnit=True", "ToolOptions\RoundNumbers=2", "ToolOptions\MassUnit=g", "ToolOptions\VolumeUnit=cm^3")
        Open("p.par", PartXml("0.0001234567")).Save()
        Assert.AreEqual({"969.14", "g", "123.46", "cm^3", "60000", "mm^2"}, {FileProp("p.par", "MassNumber"), FileProp("p.par", "MassUnit"),
                        FileProp("p.par", "VolumeNumber"), FileProp("p.par", "VolumeUnit"), FileProp("p.par", "SurfaceNumber"), FileProp("p.par", "SurfaceUnit")})
    End Sub

    <Test> Public Sub SplitValuesCanUseTheDocumentUnits()
        Init("ToolOptions\SplitNumberAndUnit=True", "ToolOptions\UseSolidEdgeUnits=True")
        ' The document's own unit entry for g, with factor 1000 and one digit, takes over from the
        ' options, so the same mass reads 969.1.
        Open("p.par", PartXml("0.0001234567", Inner:="<UnitsOfMeasure><UnitOfMeasure Type=""3"" Name=""g"" Factor=""1000"" Digits=""1"" /></UnitsOfMeasure>")).Save()
        Assert.AreEqual({"969.1", "g"}, {FileProp("p.par", "MassNumber"), FileProp("p.par", "MassUnit")})
    End Sub

    ''' <summary>
    ''' A part that is no longer active keeps its published values on save until its geometry
    ''' version changes.
    ''' </summary>
    <Test> Public Sub PhysicalValuesOfAnInactivePartAreRecalculatedOnlyAfterAGeometryChange()
        Init()
        Dim Part = Open("p.par", PartXml("0.001"))
        Part.Save()
        ' Opening another part makes p.par inactive before its volume is changed.
        Open("other.par", PartXml("0.001"))
        Part.Models.Item(1).Volume = 0.002
        Part.Save()
        ' The doubled volume is ignored: the mass stays 7.85 because the geometry version has not
        ' changed.
        Assert.AreEqual(7.85, Num(FileVar("p.par", "Mass")), 0.000001)
        ' Raising the version to 4 lets the next save recompute 0.002 × 7850 = 15.7 and stamp "4".
        Part.GeometricVersion = 4
        Part.Save()
        Assert.AreEqual(15.7, Num(FileVar("p.par", "Mass")), 0.000001)
        Assert.AreEqual("4", FileProp("p.par", "__PAP_Phys_Version"))
    End Sub

    ''' <summary>
    ''' The quoted formula evaluates to 0.002 × 5.8 = 0.0116 with no message. The unquoted one
    ''' fails, shows one error and leaves a velocity of 1.0.
    ''' </summary>
    <TestCase("""Materialstärke * 5.8""", 0.0116, 0)>
    <TestCase("Dicke * 5.8", 1.0, 1)>
    Public Sub SheetMetalCutVelocityAndCutTimeComeFromTheirFormulas(ByVal VelocityFormula As String, ByVal Velocity As Double, ByVal Shown As Integer)
        Init("ToolOptions\EnableSheetMetalCalculation=True", "SheetMetalOptions\CutVelocityFormula=" & VelocityFormula)
        Open("sheet.psm", Jobs.SheetMetalXml()).Save()
        Assert.AreEqual(Velocity, Num(FileVar("sheet.psm", "CutVelocity")), 0.0000001)
        ' Cut time is the 0.3 m cut length divided by the velocity: about 25.86 in the first case
        ' and 0.3 in the second.
        Assert.AreEqual(0.3 / Velocity, Num(FileVar("sheet.psm", "CutTime")), 0.0000001)
        Assert.AreEqual(Shown, Messages.Where(Function(m) m.StartsWith("Fehler in der Formel für CutVelocity")).Count)
    End Sub

    <Test> Public Sub ABendRadiusSplitAloneStampsTheGeometryVersion()
        ' Physical calculation is off and every other sheet-metal output is blanked, so the
        ' bend-radius split is the only thing left to publish.
        Init("ToolOptions\EnablePhysicalCalculation=False", "ToolOptions\EnableSheetMetalCalculation=True", "ToolOptions\SplitNumberAndUnit=True",
             "SheetMetalOptions\ThicknessPropertyName=", "SheetMetalOptions\ThicknessPropertyNumberName=", "SheetMetalOptions\BendRadiusPropertyName=",
             "SheetMetalOptions\FlatXPropertyNumberName=", "SheetMetalOptions\BendsVariableName=", "SheetMetalOptions\BendsPropertyNumberName=",
             "SheetMetalOptions\MaxBendLengthVariableName=", "SheetMetalOptions\MaxBendLengthPropertyNumberName=",
             "SheetMetalOptions\CutLengthVariableName=", "SheetMetalOptions\CutLengthPropertyNumberName=", "SheetMetalOptions\CutVelocityVariableName=")
        ' The Replace puts a BendRadius attribute of 0.001 on the document element, ahead of
        ' Thickness.
        Open("sheet.psm", Jobs.SheetMetalXml().Replace("Thickness=", "BendRadius=""0.001"" Thickness=")).Save()
        ' The radius is split into 1 and mm, and the geometry stamp is still written, as 0.
        Assert.AreEqual({"1", "mm", "0"}, {FileProp("sheet.psm", "BiegeradiusNumber"), FileProp("sheet.psm", "BiegeradiusUnit"), FileProp("sheet.psm", "__PAP_Phys_Version")})
    End Sub

    ''' <summary>
    ''' Printing makes the draft active. While it is unsaved, saving a part publishes nothing; once
    ''' the draft is saved, the part's next save publishes the mass.
    ''' </summary>
    <Test> Public Sub AnActiveDraftLocksThePartsUntilItIsSaved()
        Init()
        Dim Part = Open("p.par", PartXml("0.001"))
        Dim Draft = Open("d.dft", String.Format(DRAFT_XML, "igIsoA4Tall", "1"))
        Draft.PrintOut()
        Part.Save()
        Assert.IsNull(FileVar("p.par", "Mass"))
        Draft.Save()
        Part.Save()
        Assert.AreEqual(7.85, Num(FileVar("p.par", "Mass")), 0.000001)
    End Sub

    ''' <summary>
    ''' ErrorMode -1 reports the out-of-date assembly with no message, and 0 shows one message. In
    ''' both cases no mass and no stamp are written.
    ''' </summary>
    <TestCase(-1, 0)>
    <TestCase(0, 1)>
    Public Sub AnAssemblyOutOfDateIsReportedByErrorModeAndNotSummed(ByVal ErrorMode As Integer, ByVal Shown As Integer)
        Init("ToolOptions\EnableAssemblyCalculation=True", "AssemblyOptions\SumErrorMode=" & ErrorMode)
        OpenAssembly().Save()
        Assert.AreEqual(Shown, Messages.Count)
        Assert.IsNull(FileVar("asm.asm", "Mass"))
        Assert.IsNull(FileProp("asm.asm", "__PAP_Phys_Version"))
    End Sub

    <Test> Public Sub ReadOnlyPartsAreReportedUnlessSkippedByTheirProperty()
        ' The skip rule names the Custom property Typ with the value Standard, and OpenAssembly is
        ' given that property.
        Init("ToolOptions\EnableAssemblyCalculation=True", "AssemblyOptions\SkipRecalculateParProp=Typ", "AssemblyOptions\SkipRecalculateParPropValue=Standard")
        OpenAssembly("<Properties><Properties Name=""Custom""><Property Name=""Typ"">Standard</Property></Properties></Properties>")
        ' Both part files are made read-only, yet the second of the two messages names only
        ' p1.par, so p2.par is passed over by the skip rule.
        File.SetAttributes(Path.Combine(Dir, "p1.par"), FileAttributes.ReadOnly)
        File.SetAttributes(Path.Combine(Dir, "p2.par"), FileAttributes.ReadOnly)
        Answer = DialogResult.Yes
        App.StartCommand(25038)
        Assert.AreEqual(2, Messages.Count)
        StringAssert.Contains("p1.par is read-only.", Messages(1))
        StringAssert.DoesNotContain("p2.par", Messages(1))
    End Sub

    ''' <summary>
    ''' The same file used by two subassemblies is one document, so it gets 7.85 once. The top
    ''' assembly counts both occurrences: 2 × 7.85 = 15.7.
    ''' </summary>
    <Test> Public Sub APartInTwoSubAssembliesIsOneDocumentAndGetsItsMass()
        Init("ToolOptions\EnableAssemblyCalculation=True")
        WriteDoc("shaft.par", PartXml("0.001"))
        For Each SubAsm As String In {"sub1.asm", "sub2.asm"}
            WriteDoc(SubAsm, "<AssemblyDocument><Occurrences><Occurrence Name=""shaft.par:1"" OccurrenceFileName=""shaft.par"" /></Occurrences></AssemblyDocument>")
        Next
        Dim Top = Open("top.asm", "<AssemblyDocument><Occurrences><Occurrence Name=""sub1.asm:1"" OccurrenceFileName=""sub1.asm"" />" &
                                  "<Occurrence Name=""sub2.asm:1"" OccurrenceFileName=""sub2.asm"" /></Occurrences></AssemblyDocument>")
        Answer = DialogResult.Yes
        App.StartCommand(25038)
        Top.Save()
        Assert.AreEqual(7.85, Num(FileProp("shaft.par", "Mass")), 0.000001)
        Assert.AreEqual(15.7, Num(FileVar("top.asm", "Mass")), 0.000001)
    End Sub

    ''' <summary>
    ''' igIsoA4Tall with scale 2 gives A4 and 2:1, and the custom size gives Custom with 0.25 shown
    ''' as 1:4. The variable keeps the scale as given.
    ''' </summary>
    <TestCase("igIsoA4Tall", "2", "A4", "2:1")>
    <TestCase("igSheetSizeCustom", "0.25", "Custom", "1:4")>
    Public Sub DraftPaperSizeNameAndScaleOfTheFirstViewWithoutShownScale(ByVal Size As String, ByVal Scale As String, ByVal SizeName As String, ByVal ScaleText As String)
        Init("ToolOptions\EnableDraftCalculation=True")
        Open("d.dft", String.Format(DRAFT_XML, Size, Scale)).Save()
        Assert.AreEqual({SizeName, ScaleText, Scale}, {FileProp("d.dft", "SheetSize"), FileProp("d.dft", "MainScale"), FileVar("d.dft", "MainScale")})
    End Sub

    <Test> Public Sub ANewDraftGetsItsPaperSize()
        Init("ToolOptions\EnableDraftCalculation=True")
        ' Adding a draft through the host sets the SheetSize property at once, without any save.
        Dim Draft As Object = App.Documents.Add("SolidEdge.DraftDocument")
        Assert.AreEqual("A3", Draft.Properties.Item("Custom").Item("SheetSize").Value)
    End Sub

    ''' <summary>
    ''' The key Custom|Norm|DIN adds a value to match. Norm DIN maps to "DIN Schraube" and shows no
    ''' dialog; Norm ISO leaves Benennung unset and shows the dialog once.
    ''' </summary>
    <TestCase("DIN", "DIN Schraube", 0)>
    <TestCase("ISO", Nothing, 1)>
    Public Sub AMappingWithAKeyValueMapsAndSkipsTheDialogOnlyWhenTheKeyMatches(ByVal Norm As String, ByVal Mapped As String, ByVal Shown As Integer)
        Init("ToolOptions\EnablePropertyMapping=True", "ToolOptions\EnablePropertyDialog=True", "Mappings\KeyProperty1=Custom|Norm|DIN",
             "Mappings\NoDialogWhenKeyMatch1=True", "Mappings\Mapping1=Custom|Benennung:<Custom|Norm> <SummaryInformation|Title>")
        ' Here the template asks for Title while the file stores Titel, the reverse of the Jobs
        ' mapping test.
        Open("s.par", PartXml("0.001", Inner:="<Properties><Properties Name=""Custom""><Property Name=""Norm"">" & Norm & "</Property></Properties>" &
             "<Properties Name=""SummaryInformation""><Property Name=""Titel"">Schraube</Property></Properties></Properties>")).Save()
        Assert.AreEqual(Mapped, FileProp("s.par", "Benennung"))
        Assert.AreEqual(Shown, Dialogs)
    End Sub

    ''' <summary>
    ''' When the built-in property exists under neither name, one German error is shown and the
    ''' target property is not created.
    ''' </summary>
    <Test> Public Sub AMappedBuiltInPropertyMissingUnderBothNamesIsReportedAndNotWritten()
        Init("ToolOptions\EnablePropertyMapping=True", "Mappings\KeyProperty1=Custom|Norm", "Mappings\Mapping1=Custom|Benennung:<SummaryInformation|Titel>")
        Open("s.par", PartXml("0.001", Inner:="<Properties><Properties Name=""Custom""><Property Name=""Norm"">DIN</Property></Properties></Properties>")).Save()
        Assert.AreEqual("Fehler: Eigenschaft <Titel> ist unbekannt in <SummaryInformation>", Messages.Single)
        Assert.IsNull(FileProp("s.par", "Benennung"))
    End Sub

    <Test> Public Sub ADialogFieldWithoutCollectionDoesNotStopTheMapping()
        ' PropertyName1 has no collection prefix, and the mapping must still write "DIN Schraube"
        ' when command 40001 starts.
        Init("ToolOptions\EnablePropertyMapping=True", "ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Benennung",
             "Mappings\KeyProperty1=Custom|Norm", "Mappings\Mapping1=Custom|Benennung:<Custom|Norm> Schraube")
        Dim Part As Object = Open("s.par", PartXml("0.001", Inner:="<Properties><Properties Name=""Custom""><Property Name=""Norm"">DIN</Property></Properties></Properties>"))
        App.StartCommand(40001)
        Assert.AreEqual("DIN Schraube", Part.Properties.Item("Custom").Item("Benennung").Value)
    End Sub

    ''' <summary>
    ''' SetDocCustomProperty, given the Integer 5 for a property that holds the text 5, reports
    ''' success and changes the stored type to SE_Proptype_Long.
    ''' </summary>
    <Test> Public Sub AnIntegerValueGivesAnExistingTextPropertyTheIntegerType()
        Init()
        Dim Part As Object = Open("p.par", PartXml("0.001", Inner:="<Properties><Properties Name=""Custom""><Property Name=""Stück"">5</Property></Properties></Properties>"))
        Assert.IsTrue(SEPropertyFunctions.SetDocCustomProperty(Part, "Stück", 5))
        Assert.AreEqual(SEPropertyFunctions.SE_Proptype_Long, Part.Properties.Item("Custom").Item("Stück").Type)
    End Sub

    ''' <summary>
    ''' An empty string for a custom property that does not exist counts as success.
    ''' </summary>
    <Test> Public Sub AnEmptyValueForAMissingCustomPropertyIsNoFailure()
        Init()
        Dim Part As Object = Open("p.par", PartXml("0.001"))
        Assert.IsTrue(SEPropertyFunctions.SetDocCustomProperty(Part, "Benennung", ""))
    End Sub

    <Test> Public Sub TheDialogTakesTheFileNameOnFirstSaveAndInsistsOnMandatoryFields()
        ' Field 0 is tied to the file name, and field 1, shown as Name, is mandatory.
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Custom|Zeichnungsnummer", "PropDialog\PropertyFilenameConnect1=True",
             "PropDialog\PropertyName2=Custom|Benennung", "PropDialog\PropertyAlias2=Name", "PropDialog\PropertyMadatory2=1")
        Dim FromName As String = Nothing
        ' The first OK with Name empty shows the mandatory message and leaves the dialog open, so
        ' the callback can fill Name and press OK again.
        OnDialog = Sub(d)
                       FromName = d.InnerTableLayout.GetControlFromPosition(1, 0).Text
                       d.BtnOK.PerformClick()
                       SetField(d, 1, "Welle")
                       d.BtnOK.PerformClick()
                   End Sub
        ' The file-name field takes the name without its extension, 4711-001.
        Open("4711-001.par", PartXml("0.001")).Save()
        Assert.AreEqual("4711-001", FromName)
        Assert.AreEqual("The mandatory field ""Name"" is empty.", Messages.Single)
        Assert.AreEqual({"4711-001", "Welle"}, {FileProp("4711-001.par", "Zeichnungsnummer"), FileProp("4711-001.par", "Benennung")})
    End Sub

    ''' <summary>
    ''' An opened part that already has a Zeichnungsnummer keeps ALT-1 instead of its file name, and
    ''' its Author is left unchanged.
    ''' </summary>
    <Test> Public Sub SavingAnOpenedPartKeepsItsFileNameFieldAndAuthor()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Custom|Zeichnungsnummer", "PropDialog\PropertyFilenameConnect1=True")
        OnDialog = Sub(d) d.BtnOK.PerformClick()
        Open("4711-002.par", PartXml("0.001", Inner:="<Properties><Properties Name=""Custom""><Property Name=""Zeichnungsnummer"">ALT-1</Property></Properties>" &
             "<Properties Name=""SummaryInformation""><Property Name=""Author"">Erika</Property></Properties></Properties>")).Save()
        Assert.AreEqual({"ALT-1", "Erika"}, {FileProp("4711-002.par", "Zeichnungsnummer"), FileProp("4711-002.par", "Author", "SummaryInformation")})
    End Sub

    <Test> Public Sub FavoriteMaterialsAreShownWhenTheOptionIsOn()
        WriteMaterialTable()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\ShowFavoriteMaterials=True", "PropDialog\PropertyName1=MechanicalModeling|Material",
             "PropDialog\PropertyOption1=MATERIAL")
        Dim Shown As String = Nothing
        OnDialog = Sub(d)
                       Shown = String.Join(",", CType(d.InnerTableLayout.GetControlFromPosition(1, 0), ComboBox).Items.Cast(Of Object))
                       d.BtnCancel.PerformClick()
                   End Sub
        ' Applying Steel puts it in the recently used list, and the favourites heading has nothing
        ' under it.
        Dim Part = Open("shaft.par", PartXml("0.001"))
        App.GetMaterialTable().ApplyMaterial(Part, "Steel")
        Part.Save()
        Assert.AreEqual("-- Recently used --,Steel,-- Favorites --", Shown)

        ' A favourite that cannot be read keeps the recently used materials.
        File.WriteAllLines(Path.Combine(Dir, "mat", "Favorites.txt"), {"Plastics|PE"})
        ' After an unreadable favourite, the list drops its favourites heading and shows Aluminium
        ' ahead of Steel, newest first.
        App.GetMaterialTable().ApplyMaterial(Part, "Aluminium")
        Part.Save()
        Assert.AreEqual("-- Recently used --,Aluminium,Steel", Shown)
    End Sub

    ''' <summary>
    ''' With an empty recent list, the material combo box starts disabled and becomes enabled once a
    ''' table is chosen from the context menu.
    ''' </summary>
    <Test> Public Sub SwitchingFromAnEmptyRecentListToATableEnablesTheMaterials()
        WriteMaterialTable()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\ShowFavoriteMaterials=True", "PropDialog\PropertyName1=MechanicalModeling|Material",
             "PropDialog\PropertyOption1=MATERIAL")
        Dim Enabled As String = Nothing
        OnDialog = Sub(d)
                       Dim Cbo As Control = d.InnerTableLayout.GetControlFromPosition(1, 0)
                       Enabled = Cbo.Enabled.ToString
                       ' The menu raises ItemClicked as a click on its second table would.
                       GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                           .Invoke(d.ContextMenuMaterialTables, {New ToolStripItemClickedEventArgs(d.ContextMenuMaterialTables.Items(1))})
                       ' This is read after the menu handler has run, so the second value shows
                       ' the state after switching.
                       Enabled &= "," & Cbo.Enabled.ToString
                       d.BtnCancel.PerformClick()
                   End Sub
        Open("shaft.par", PartXml("0.001")).Save()
        Assert.AreEqual("False,True", Enabled)
    End Sub

    ''' <summary>
    ''' NOASM disables the only field for assemblies, yet the dialog must still open once and raise
    ''' no message.
    ''' </summary>
    <Test> Public Sub AnAssemblyDialogWithEveryFieldDisabledOpens()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Custom|Benennung", "PropDialog\PropertyOption1=NOASM")
        Open("top.asm", "<AssemblyDocument />").Save()
        Assert.AreEqual(1, Dialogs)
        Assert.IsEmpty(Messages)
    End Sub

    ''' <summary>
    ''' Both the form and its first field must lie inside the primary screen.
    ''' </summary>
    <Test> Public Sub TheDialogWithDefaultWidthsFitsTheScreen()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Custom|Benennung")
        Dim Form, Field As Drawing.Rectangle
        OnDialog = Sub(d)
                       Form = d.Bounds
                       ' RectangleToScreen converts the field from table coordinates, so both
                       ' rectangles are compared in screen space.
                       Field = d.InnerTableLayout.RectangleToScreen(d.InnerTableLayout.GetControlFromPosition(1, 0).Bounds)
                       d.BtnCancel.PerformClick()
                   End Sub
        Open("p.par", PartXml("0.001")).Save()
        Assert.IsTrue(Screen.PrimaryScreen.Bounds.Contains(Form) AndAlso Screen.PrimaryScreen.Bounds.Contains(Field), Form.ToString & " " & Field.ToString)
    End Sub

    ''' <summary>
    ''' An option file with its keys under ToolOptions is rewritten on start: MassPropertyName moves
    ''' to PhysicalOptions, 1 becomes True, and the version V102 is added.
    ''' </summary>
    <Test> Public Sub AnOldOptionFileIsMovedIntoSections()
        Dim IniFile As String = Path.Combine(Dir, "old.ini")
        WriteIni(IniFile, {"ToolOptions\MassPropertyName=Gewicht", "ToolOptions\EnableDraftCalculation=1"})
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(REG_PATH).SetValue("OptionsFile", IniFile)
        Tool = New AdvPropPublish.VALRETIATool
        Tool.InitializeTool("de-DE", App)
        Dim Text As String = File.ReadAllText(IniFile)
        ' Carriage returns are removed so that the section and its key are found as adjacent lines
        ' whatever the line ending.
        StringAssert.Contains("[PhysicalOptions]" & vbLf & "MassPropertyName=Gewicht", Text.Replace(vbCr, ""))
        StringAssert.Contains("EnableDraftCalculation=True", Text)
        StringAssert.Contains("Version=V102", Text)
        ' The moved key still takes effect: the mass is published as Gewicht.
        Open("p.par", PartXml("0.001")).Save()
        Assert.AreEqual(7.85, Num(FileProp("p.par", "Gewicht")), 0.000001)
    End Sub

    <Test> Public Sub AWrongOptionFileVersionIsRefusedAndNothingIsPublished()
        ' A version other than V102 produces one message, and nothing is published.
        Init("ToolOptions\Version=V999")
        Open("p.par", PartXml("0.001")).Save()
        StringAssert.StartsWith("Wrong Option File: ", Messages.Single)
        Assert.IsNull(FileVar("p.par", "Mass"))
    End Sub

    <Test> Public Sub AnotherHostVersionLeavesTheToolUnattached()
        ' A host version of 106 differs from the 107 the tool reports, so Init returns False and a
        ' save publishes nothing.
        Environment.SetEnvironmentVariable("CADHOST_VERSION", "106")
        Assert.IsFalse(Init())
        Open("p.par", PartXml("0.001")).Save()
        Assert.IsNull(FileVar("p.par", "Mass"))
    End Sub

    <Test> Public Sub NothingIsPublishedAfterTerminateTool()
        Init("ToolOptions\EnablePropertyDialog=True", "PropDialog\PropertyName1=Custom|Benennung")
        ' After TerminateTool, the tool must neither publish values nor show its dialog.
        Tool.TerminateTool()
        Tool = Nothing
        Open("p.par", PartXml("0.001")).Save()
        Assert.IsNull(FileVar("p.par", "Mass"))
        Assert.AreEqual(0, Dialogs)
    End Sub
End Class
