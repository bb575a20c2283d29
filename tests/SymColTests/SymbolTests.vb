''' <summary>
''' The symbol rules of SurfFinishSymb and ModuleSurfSymbols: reading a sheet symbol
''' (placeholders, cut-off, roughness), the text form, placeholder definitions, key and equality,
''' sort order, and collecting a sheet's symbols with exclusions.
''' </summary>
<TestFixture>
Public Class SymbolTests

    ''' <summary>
    ''' Builds a SurfaceFinishSymbol with only the given fields set and hands it to ReadValues, so
    ''' the returned symbol counts as read; KeyAndEqualityNeedReadSymbols depends on that difference
    ''' from symbols filled from text.
    ''' </summary>
    Private Shared Function Read(ByVal SymType As DimSurfTextureSymTypeConstants, Optional ByVal Sampling As String = "",
                                 Optional ByVal CutOff As String = "", Optional ByVal Method As String = "",
                                 Optional ByVal Requirements As String = "") As SurfFinishSymb
        Dim s As New SurfFinishSymb
        s.ReadValues(New SurfaceFinishSymbol With {.SurfaceFinishSymbol = SymType, .SamplingLength = Sampling,
                                                   .RoughnessWidthCutOff = CutOff, .ProductionMethod = Method, .Requirements = Requirements})
        Return s
    End Function

    ''' <summary>
    ''' A basic symbol with no method or requirements is a placeholder with an empty key;
    ''' requirements " b " give key "b"; an uppercase "B" is not a placeholder yet its key is "?"; a
    ''' production method rules out a placeholder and leaves the key empty, for either type.
    ''' </summary>
    <TestCase(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOBasic, "", "", True, "")>
    <TestCase(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "", " b ", True, "b")>
    <TestCase(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "", "B", False, "?")>
    <TestCase(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "ground", "b", False, "")>
    <TestCase(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialAllowed, "ground", "", False, "")>
    Public Sub ReadingFindsPlaceholders(ByVal SymType As DimSurfTextureSymTypeConstants, ByVal Method As String, ByVal Requirements As String,
                                        ByVal IsPlaceholder As Boolean, ByVal Key As String)
        ' Sampling length and cut-off stay empty, so the outcome rests on type, method and
        ' requirements alone.
        Dim s As SurfFinishSymb = Read(SymType, Method:=Method, Requirements:=Requirements)
        Assert.AreEqual(IsPlaceholder, s.IsPlaceholder)
        Assert.AreEqual(Key, s.PlaceholderKey)
    End Sub

    <Test>
    Public Sub ReadingMovesACutOffToTheSamplingLength()
        ' The cut-off "Rz12,5 fine" ends up in the sampling length as "Rz 12,5", with a space
        ' after the measure type and without the trailing word, and the cut-off is emptied.
        Dim s As SurfFinishSymb = Read(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, CutOff:="Rz12,5 fine")
        Assert.AreEqual({"Rz 12,5", ""}, {s.SamplingLength, s.RoughnessWidthCutOff})
        Assert.AreEqual("Rz", s.RoughnessMeasureType)
        ' The comma in "12,5" is taken as the decimal separator, giving 12.5.
        Assert.AreEqual(12.5, s.RoughnessValue)
        ' Unlike the placeholder cases above, this symbol has a sampling length, and it is not a
        ' placeholder.
        Assert.IsFalse(s.IsPlaceholder)
    End Sub

    ''' <summary>
    ''' A leading "(n)" gives the type: 1 non-available, 2 material removal, 3 previous production
    ''' state, and none also previous production state. The method follows ";" or a space, and "/"
    ''' becomes vbCr in both parts. For example, "(2)Ra 3,2;ground" gives sampling "Ra  3,2" with
    ''' two spaces, method "ground" and value 3.2. A text with no roughness leaves the value at 0.
    ''' </summary>
    <TestCase("(2)Ra 3,2;ground", DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "Ra  3,2", "ground", 3.2)>
    <TestCase("(1)Rz 6.3/ls 0,8;geschliffen/ground", DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISONonavailable, "Rz  6.3" & vbCr & "ls 0,8", "geschliffen" & vbCr & "ground", 6.3)>
    <TestCase("(3)WN238", DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOPreviousProductionState, "WN238", "", 0.0)>
    <TestCase("Rz6,3 milled", DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOPreviousProductionState, "Rz  6,3", "milled", 6.3)>
    <TestCase("Previous production state", DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOPreviousProductionState, "", "", 0.0)>
    Public Sub TextFormGivesTypeRoughnessAndMethod(ByVal Text As String, ByVal SymType As DimSurfTextureSymTypeConstants,
                                                   ByVal Sampling As String, ByVal Method As String, ByVal Value As Double)
        Dim s As New SurfFinishSymb
        ' GetSymbolFromString fills the fields without ReadValues, so this symbol does not count
        ' as read.
        s.GetSymbolFromString(Text)
        Assert.AreEqual(SymType, s.SurfaceFinishSymbol)
        Assert.AreEqual({Sampling, Method}, {s.SamplingLength, s.ProductionMethod})
        Assert.AreEqual(Value, s.RoughnessValue, 0.000001)
    End Sub

    <Test>
    Public Sub PlaceholderDefinitionsCarryTheirKeys()
        ' Each definition is a text form behind a "(key)"; the blank entry is skipped, so three
        ' inputs give two symbols, and "( )" yields an empty key.
        Dim defs As List(Of SurfFinishSymb) = SurfFinishSymb.GetSymbolsForPlaceholders(New List(Of String) From {"(a)(2)Ra 1,6", "  ", "( )Rz10"})
        Assert.AreEqual(2, defs.Count)
        ' After the key, "(2)Ra 1,6" parses like any text form: type 2, with a two-space sampling
        ' length.
        Assert.AreEqual({"a", "Ra  1,6"}, {defs(0).PlaceholderKey, defs(0).SamplingLength})
        Assert.AreEqual(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, defs(0).SurfaceFinishSymbol)
        Assert.AreEqual({"", "Rz  10"}, {defs(1).PlaceholderKey, defs(1).SamplingLength})
        ' A missing list gives Nothing rather than an empty list.
        Assert.IsNull(SurfFinishSymb.GetSymbolsForPlaceholders(Nothing))
    End Sub

    <Test>
    Public Sub KeyAndEqualityNeedReadSymbols()
        ' a and b are read from identical fields, and c differs only in production method, so both
        ' equality and Key take the method into account.
        Dim a As SurfFinishSymb = Read(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "Ra3,2", Method:="ground")
        Dim b As SurfFinishSymb = Read(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "Ra3,2", Method:="ground")
        Dim c As SurfFinishSymb = Read(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "Ra3,2", Method:="milled")
        Assert.IsTrue(a = b)
        Assert.AreEqual(a.Key, b.Key)
        Assert.IsTrue(a <> c)
        Assert.AreNotEqual(a.Key, c.Key)

        ' t is filled only from text: its Key is empty and "=" returns False, even against itself.
        Dim t As New SurfFinishSymb
        t.GetSymbolFromString("(2)Ra 3,2;ground")
        Assert.AreEqual("", t.Key)
        Assert.IsFalse(t = t)
    End Sub

    <Test>
    Public Sub SortPutsRaThenRzByValueThenOthersByText()
        Dim list As New List(Of SurfFinishSymb)
        ' "Rz10" comes before "Rz6,3" here; in text order "Rz 10" would sort first, so the
        ' expected result shows the values are compared as numbers.
        For Each sampling As String In {"xyz", "Rz10", "Ra3,2", "N5", "Ra0,8", "Rz6,3"}
            list.Add(Read(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, sampling))
        Next
        list.Sort()
        ' Ra by value, then Rz by value, then the rest by text; reading also puts a space into
        ' "N5".
        Assert.AreEqual({"Ra 0,8", "Ra 3,2", "Rz 6,3", "Rz 10", "N 5", "xyz"}, list.Select(Function(s) s.SamplingLength).ToArray)
    End Sub

    <Test>
    Public Sub SortPutsASymbolNeverReadAmongTheOthers()
        ' Though it is listed first, the unread symbol has an empty sampling length and sorts
        ' after the read one.
        Dim list As New List(Of SurfFinishSymb) From {New SurfFinishSymb,
            Read(DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval, "Ra3,2")}
        list.Sort()
        Assert.AreEqual({"Ra 3,2", ""}, list.Select(Function(s) s.SamplingLength).ToArray)
    End Sub

    <Test>
    Public Sub SheetSymbolsAreCollectedOncePerKeyWithoutExcludedOnes()
        Dim app As New Application
        InitTool(app)
        ' Nine symbols on one sheet: a duplicated Ra 3,2, the same roughness with a method,
        ' "WN238-4", two allowance texts, two Rz 25 with different methods, and one with only the
        ' requirements "x".
        Dim draft As DraftDocument = OpenDraft(app,
            Sym("ISOMaterialRemoval", "SamplingLength=""Ra3,2""") &
            Sym("ISOMaterialRemoval", "SamplingLength=""Ra3,2""") &
            Sym("ISOMaterialRemoval", "SamplingLength=""Ra3,2"" ProductionMethod=""ground""") &
            Sym("ISOMaterialRemoval", "SamplingLength=""WN238-4""") &
            Sym("ISOMaterialRemoval", "SamplingLength=""manufacturing  allowance""") &
            Sym("ISOMaterialRemoval", "SamplingLength=""manufacturing allowance 2""") &
            Sym("ISOMaterialRemoval", "SamplingLength=""Rz25"" ProductionMethod=""Lackiert grau""") &
            Sym("ISOMaterialRemoval", "SamplingLength=""Rz25"" ProductionMethod=""unlackiert""") &
            Sym("ISOMaterialRemoval", "Requirements=""x"""))

        ' The global configuration comes from the default SymCol.xml that InitTool loaded, so the
        ' exclusions checked below are that file's.
        Dim found As Dictionary(Of String, SurfFinishSymb) = ModuleSurfSymbols.getSymbols(draft.ActiveSheet, SymColTool.ToolOptions.GlobalConfig)

        ' The duplicate Ra 3,2 appears once. "WN238-4", the double-spaced allowance and "Lackiert
        ' grau" are left out, while "manufacturing allowance 2" and "unlackiert" stay. The
        ' expected order is the sheet's order.
        Assert.AreEqual({"Ra 3,2|", "Ra 3,2|ground", "manufacturing allowance 2|", "Rz 25|unlackiert", "|"},
                        found.Values.Select(Function(s) s.SamplingLength & "|" & s.ProductionMethod).ToArray)
        ' The symbol with only requirements, and neither sampling nor method, is kept as a
        ' placeholder.
        Assert.IsTrue(found.Values.Last.IsPlaceholder)
    End Sub

End Class
