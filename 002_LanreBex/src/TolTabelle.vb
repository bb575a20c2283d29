' Builds and maintains a tolerance table on the active sheet of the open draft document: it
' collects the sheet's dimensions, turns their tolerance or class data into table rows, sizes and
' places the table and draws it. InitObjects must run first, because it caches the draft, the
' active sheet and the document's units object in module fields that the other methods read.
' ReleaseObjects later restores the distance unit and releases those objects. PasTab_Zeichnen
' drives drawing through GetDimData, PrepareTable, GetTablePosition and FillTolerancesToTable,
' then calls DrawTable. Table settings are kept as attributes on the working sheet or its
' background sheet, and the working sheet wins when both hold them.
Option Strict On
Option Explicit On

Imports VALRETIA.SolidEdge.Basic

Module TolTabelle

    ''' <summary>
    ''' Set by InitObjects and released by ReleaseObjects; every later method works on this document
    ''' and on CurrentSheet, which is the sheet that was active at InitObjects time.
    ''' </summary>
    Private CurrentDraft As SolidEdgeDraft_VALRETIA.DraftDocument
    Private CurrentSheet As SolidEdgeDraft_VALRETIA.Sheet
    ''' <summary>
    ''' Units object of the document, kept so ReleaseObjects can restore the distance unit and so
    ''' FormatLength and ParseLength can convert lengths; it is Nothing before InitObjects and after
    ''' ReleaseObjects.
    ''' </summary>
    Private _UOMmm As SolidEdgeFramework_VALRETIA.UnitsOfMeasure
    ''' <summary>
    ''' Distance unit found in InitObjects before it is forced, so ReleaseObjects can write the same
    ''' value back.
    ''' </summary>
    Private _UOMOriginalUnit As Integer = 0

    ''' <summary>
    ''' Module-level state shared between calls: table presence, whether settings were found on the
    ''' sheet or its background, and the names of both sheets as read by GetSavedPassTabAttributes.
    ''' </summary>
    Public IsTableOnSheet As Boolean = False
    Public FoundSheetOptions As Boolean = False
    Public SheetName As String = ""
    Public FoundBackgroundSheetOptions As Boolean = False
    Public BackgroudSheetName As String = ""

    ''' <summary>
    ''' Must be paired with a later ReleaseObjects call, because it changes the document's distance
    ''' unit and holds COM references until then.
    ''' </summary>
    Public Sub InitObjects(ByVal TCmd As ClsToolCommand)
        'Connect to Solid Edge
        CurrentDraft = CType(VALRETIATool.SEApplication.ActiveDocument, SolidEdgeDraft_VALRETIA.DraftDocument)
        'Force UOM immer auf  mm ( = 17)
        _UOMmm = CurrentDraft.UnitsOfMeasure
        ' The original unit is read before the change, so restoring it later gives back the user's
        ' setting even when it was already 17.
        _UOMOriginalUnit = _UOMmm.Item(SolidEdgeConstants_VALRETIA.UnitTypeConstants.igUnitDistance).Units
        If _UOMmm.Item(SolidEdgeConstants_VALRETIA.UnitTypeConstants.igUnitDistance).Units <> 17 Then
            _UOMmm.Item(SolidEdgeConstants_VALRETIA.UnitTypeConstants.igUnitDistance).Units = 17
        End If
        CurrentSheet = CurrentDraft.ActiveSheet
        ' The five headers take their texts from the language strings Table.Header1 to
        ' Table.Header5; the rest of the module indexes columns 0 to 4, so the column count must
        ' stay 5.
        If TCmd.SETable IsNot Nothing Then
            With TCmd.SETable
                .LayerName = TABLE_LAYER_NAME
                .ColumnCount = 5
                For i As Integer = 0 To .ColumnCount - 1
                    .Headers(i).Text = VALRETIATool.ToolNls.GetNLString("Table.Header" & (i + 1).ToString)
                Next
                IsTableOnSheet = .IsTableOnSheet(CurrentSheet)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Undoes InitObjects: the unit is written back only when it differs, then the units object,
    ''' the sheet and the draft are released and the fields cleared, so later calls see Nothing and
    ''' exit early.
    ''' </summary>
    Public Sub ReleaseObjects()
        If _UOMmm IsNot Nothing Then
            If _UOMmm.Item(SolidEdgeConstants_VALRETIA.UnitTypeConstants.igUnitDistance).Units <> _UOMOriginalUnit Then
                _UOMmm.Item(SolidEdgeConstants_VALRETIA.UnitTypeConstants.igUnitDistance).Units = _UOMOriginalUnit
            End If
        End If
        ToolBase.ReleaseCOM(_UOMmm)
        _UOMmm = Nothing
        IsTableOnSheet = False
        ToolBase.ReleaseCOM(CurrentSheet)
        CurrentSheet = Nothing
        ToolBase.ReleaseCOM(CurrentDraft)
        CurrentDraft = Nothing
    End Sub

    ''' <summary>
    ''' Removes the table from the background sheet, when it is shown, and then from the working
    ''' sheet, with screen updating off in between. IsTableOnSheet is cleared even when there is no
    ''' cached sheet.
    ''' </summary>
    Public Sub Delete_PasTab(ByVal TCmd As ClsToolCommand)

        If CurrentSheet IsNot Nothing Then
            CurrentSheet.Application.ScreenUpdating = False
            If CurrentSheet.BackgroundVisible Then
                TCmd.SETable.DeleteTable(CurrentSheet.Background)
            End If
            TCmd.SETable.DeleteTable(CurrentSheet)
            CurrentSheet.Application.ScreenUpdating = True
        End If
        IsTableOnSheet = False
    End Sub

    ''' <summary>
    ''' Order matters: the dimension list is built first because its count sets the table height
    ''' used for auto placement, and PrepareTable runs before GetTablePosition so that height and
    ''' width come from the current row height and column widths.
    ''' </summary>
    Public Sub PasTab_Zeichnen(ByVal TCmd As ClsToolCommand, _
                               ByVal TabAttributes As TolTableProperties, _
                               ByRef ProgrBar As System.Windows.Forms.ProgressBar)
        ' Without InitObjects, or after ReleaseObjects, there is no sheet and nothing is drawn.
        If CurrentSheet Is Nothing Then Exit Sub

        'Get Master Redlines
        Dim DimTolData As DimTolList
        Dim DimFilter As TolTableProperties.DimFilterConstants = TabAttributes.Filter
        DimTolData = GetDimData(TCmd, CurrentSheet, TabAttributes, DimFilter)

        'Prepare the Table
        PrepareTable(TabAttributes, TCmd.SETable)
        'Table Position
        GetTablePosition(TCmd, CurrentSheet, TabAttributes, DimTolData.TolList.Count)
        'Fill TolerancesToTable
        FillTolerancesToTable(DimTolData, TCmd.SETable, TabAttributes)

        ' Any table on the visible background sheet is removed before drawing, so the table
        ' appears only on the working sheet.
        CurrentSheet.Application.ScreenUpdating = False
        'Table on Backgroundsheet present
        If CurrentSheet.BackgroundVisible Then
            TCmd.SETable.DeleteTable(CurrentSheet.Background)
        End If
        TCmd.SETable.DrawTable(CurrentSheet)

        CurrentSheet.Application.ScreenUpdating = True
        ' After a successful draw the table counts as present and the sheet is activated again.
        FoundSheetOptions = True
        IsTableOnSheet = True
        CurrentSheet.Activate()
    End Sub

    ''' <summary>
    ''' Returns a text of lines joined by line feeds: the background sheet name when shown, a
    ''' dimensions caption, then sheet height and width formatted through FormatLength in the
    ''' document's distance unit.
    ''' </summary>
    Public Function GetDraftInfo(ByVal TCmd As ClsToolCommand) As String
        Dim CurrentSheetSetup As SolidEdgeDraft_VALRETIA.SheetSetup = Nothing
        ' Errors while reading the sheet are ignored; the result then starts without the
        ' background name. Concatenating onto the function's initial Nothing value yields plain
        ' text, because VB treats Nothing as an empty string in &.
        Try
            CurrentSheetSetup = CurrentSheet.SheetSetup
            If CurrentSheet.BackgroundVisible Then
                GetDraftInfo = CurrentSheet.Background.Name & vbLf
            End If
            ' Also refreshes IsTableOnSheet as a side effect.
            IsTableOnSheet = TCmd.SETable.IsTableOnSheet(CurrentSheet)
        Catch ex As Exception
        End Try
        With VALRETIATool.ToolNls
            GetDraftInfo &= .GetNLString("FormMainTab1.Dimensions")
            GetDraftInfo &= vbLf & _
                            .GetNLString("FormMainTab1.SheetHeight", FormatLength(CurrentSheetSetup.SheetHeight))
            GetDraftInfo &= vbLf & _
                            .GetNLString("FormMainTab1.SheetWidth", FormatLength(CurrentSheetSetup.SheetWidth))
        End With

        ' The setup object belongs to this call and is released before returning.
        ToolBase.ReleaseCOM(CurrentSheetSetup)
    End Function

    ''' <summary>
    ''' True only when the cached sheet is in the working section; with no sheet, on a read error or
    ''' on any other section the result stays at the Boolean default False.
    ''' </summary>
    Public Function IsSheetAllowedForPMTable() As Boolean
        Dim CurrentSection As SolidEdgeDraft_VALRETIA.Section = Nothing
        If CurrentSheet Is Nothing Then Exit Function
        IsSheetAllowedForPMTable = False
        Try
            CurrentSection = CurrentSheet.Section
            IsSheetAllowedForPMTable = (CurrentSection.Type = SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection)
        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(CurrentSection)
        End Try
    End Function

    ''' <summary>
    ''' Looks up stored table settings and reports where they came from through SaveLocation. Only a
    ''' working-section sheet is searched; for a background-section sheet the result is Nothing and
    ''' SaveLocation stays NotFound.
    ''' </summary>
    Public Function GetSavedPassTabAttributes(ByRef SaveLocation As PasTabSaveLocation) As TolTableProperties
        Dim CurrentBackgroundSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
        Dim CurrentSection As SolidEdgeDraft_VALRETIA.Section = Nothing
        GetSavedPassTabAttributes = Nothing

        ' Preset so every early exit and every swallowed error leaves a defined location.
        SaveLocation = PasTabSaveLocation.NotFound
        If CurrentSheet IsNot Nothing Then
            'Ist DrawingSheet oder BackgroundSheet ein Drawingsheet?
            Try
                CurrentSection = CurrentSheet.Section
                Select Case CurrentSection.Type
                    Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection
                        SheetName = CurrentSheet.Name
                        ' The working sheet is checked first; its attributes, when present, are
                        ' the result and mark OnSheet.
                        FoundSheetOptions = False
                        'Werte immer erst am Drawngsheet suchen
                        If TolTableProperties.HasPasTabAttributes(CurrentSheet) Then
                            SaveLocation = PasTabSaveLocation.OnSheet
                            FoundSheetOptions = True
                            GetSavedPassTabAttributes = TolTableProperties.ReadPasTabAttributes(CurrentSheet)
                        End If
                        ' FoundBackgroundSheetOptions is updated only when a background sheet is
                        ' shown and can be read; otherwise it keeps its value from an earlier
                        ' call.
                        BackgroudSheetName = ""
                        If CurrentSheet.BackgroundVisible Then
                            CurrentBackgroundSheet = CurrentSheet.Background
                            If CurrentBackgroundSheet IsNot Nothing Then
                                BackgroudSheetName = CurrentBackgroundSheet.Name
                                FoundBackgroundSheetOptions = TolTableProperties.HasPasTabAttributes(CurrentBackgroundSheet)
                                ' The background sheet is only read when the working sheet has
                                ' no attributes of its own.
                                If Not FoundSheetOptions And FoundBackgroundSheetOptions Then
                                    SaveLocation = PasTabSaveLocation.OnBackgroundSheet
                                    GetSavedPassTabAttributes = TolTableProperties.ReadPasTabAttributes(CurrentBackgroundSheet)
                                    ' A background that claims attributes but reads as Nothing is
                                    ' reported as NotFound, not as OnBackgroundSheet.
                                    If GetSavedPassTabAttributes Is Nothing Then
                                        SaveLocation = PasTabSaveLocation.NotFound
                                    End If
                                End If
                            End If
                        End If
                    Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igBackgroundSection
                        'Auf dem Backgroundsheet werden keine Einstellungen gelesen.
                End Select
            Catch ex As Exception
            Finally
                ' Both the section and the background sheet are owned by this call and released
                ' here, whether or not an error occurred.
                ToolBase.ReleaseCOM(CurrentSection)
                ToolBase.ReleaseCOM(CurrentBackgroundSheet)
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Result of GetSavedPassTabAttributes: NotFound, settings read from the working sheet, or
    ''' settings read from its background sheet.
    ''' </summary>
    Public Enum PasTabSaveLocation
        NotFound
        OnSheet
        OnBackgroundSheet
    End Enum

    ''' <summary>
    ''' The target depends on the cached sheet's section. On a working sheet, SaveToBackground
    ''' chooses between the sheet and its visible background; when the background is hidden nothing
    ''' is saved. On a background-section sheet the settings go to that sheet whatever
    ''' SaveToBackground says, and FoundBackgroundSheetOptions is set.
    ''' </summary>
    Public Sub SavePassTabAttributes(ByVal PasTabAttr As TolTableProperties, ByVal SaveToBackground As Boolean)
        Dim CurrentBackgroundSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
        Dim CurrentSection As SolidEdgeDraft_VALRETIA.Section = Nothing
        If CurrentSheet IsNot Nothing Then
            Try
                CurrentSection = CurrentSheet.Section
                Select Case CurrentSection.Type
                    Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection
                        If Not SaveToBackground Then
                            TolTableProperties.SavePasTabAttributes(CurrentSheet, PasTabAttr)
                            FoundSheetOptions = True
                        Else
                            If CurrentSheet.BackgroundVisible Then
                                CurrentBackgroundSheet = CurrentSheet.Background
                                If CurrentBackgroundSheet IsNot Nothing Then
                                    TolTableProperties.SavePasTabAttributes(CurrentBackgroundSheet, PasTabAttr)
                                    FoundBackgroundSheetOptions = True
                                End If
                            End If
                        End If
                    Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igBackgroundSection
                        TolTableProperties.SavePasTabAttributes(CurrentSheet, PasTabAttr)
                        FoundBackgroundSheetOptions = True
                End Select
            Catch ex As Exception
            Finally
                ToolBase.ReleaseCOM(CurrentSection)
                ToolBase.ReleaseCOM(CurrentBackgroundSheet)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears stored settings only when the cached sheet is a working sheet, then clears
    ''' FoundSheetOptions; background-section sheets are left untouched.
    ''' </summary>
    Public Sub ClearWorkingPassTabAttributes()
        Dim CurrentSection As SolidEdgeDraft_VALRETIA.Section = Nothing
        If CurrentSheet IsNot Nothing Then
            Try
                CurrentSection = CurrentSheet.Section
                If CurrentSection.Type = SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection Then
                    TolTableProperties.ClearPasTabAttributes(CurrentSheet)
                    FoundSheetOptions = False
                End If
            Catch ex As Exception
            Finally
                ToolBase.ReleaseCOM(CurrentSection)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears stored settings on the cached sheet whatever its section is; any error, including a
    ''' missing sheet, is ignored and no flag is changed.
    ''' </summary>
    Public Sub ClearSheetPassTabAttributes()
        Try
            TolTableProperties.ClearPasTabAttributes(CurrentSheet)
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Widens each of the five columns so its header text fits and sets the line height from
    ''' measured text. HeaderTexts must hold at least five entries; entries 0 to 4 match the Mass,
    ''' Abmass, Hoechstmass, Mindestmass and Grenzmass widths.
    ''' </summary>
    Public Sub CorrectColWidthAndHeight(ByVal TabAttributes As TolTableProperties, ByVal HeaderTexts As List(Of String))
        TabAttributes.BreiteMassWPF = CorrectColWidth(TabAttributes, HeaderTexts(0), TabAttributes.BreiteMassWPF)
        TabAttributes.BreiteAbmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(1), TabAttributes.BreiteAbmassWPF)
        TabAttributes.BreiteHoechstmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(2), TabAttributes.BreiteHoechstmassWPF)
        TabAttributes.BreiteMindestmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(3), TabAttributes.BreiteMindestmassWPF)
        TabAttributes.BreiteGrenzmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(4), TabAttributes.BreiteGrenzmassWPF)
        TabAttributes.LineHeightWPF = CorrectRowHeight(TabAttributes)
    End Sub

    ''' <summary>
    ''' Same column correction as CorrectColWidthAndHeight but leaves LineHeightWPF unchanged.
    ''' </summary>
    Public Sub CorrectColWiths(ByVal PasTabAttr As TolTableProperties, ByVal HeaderTexts As List(Of String))
        PasTabAttr.BreiteMassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(0), PasTabAttr.BreiteMassWPF)
        PasTabAttr.BreiteAbmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(1), PasTabAttr.BreiteAbmassWPF)
        PasTabAttr.BreiteHoechstmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(2), PasTabAttr.BreiteHoechstmassWPF)
        PasTabAttr.BreiteMindestmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(3), PasTabAttr.BreiteMindestmassWPF)
        PasTabAttr.BreiteGrenzmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(4), PasTabAttr.BreiteGrenzmassWPF)
    End Sub

#Region " Get DimTol Data from DimensionList "

    ''' <summary>
    ''' Collects the sheet's dimensions that pass DimFilter into a DimTolList. The static decimal
    ''' and display settings on SEDimTolInfo and SEDimInfo are set before any dimension is read, so
    ''' every entry built in the loop uses the same rounding.
    ''' </summary>
    Private Function GetDimData(ByVal TCmd As ClsToolCommand,
                                ByRef ThisSheet As SolidEdgeDraft_VALRETIA.Sheet,
                                ByVal TabAttributes As TolTableProperties,
                                ByVal DimFilter As TolTableProperties.DimFilterConstants) As DimTolList
        Dim GlobalParameterValue As Object
        Dim DList As New DimTolList
        Dim DimCount As Integer = 0
        Dim DimInfo As SEDimTolInfo
        Dim CurrentDimension As SolidEdgeFrameworkSupport_VALRETIA.Dimension

        Dim AllDimensions As SolidEdgeFrameworkSupport_VALRETIA.Dimensions = Nothing
        ' If the sheet's dimensions cannot be read, the count falls back to 0 and an empty list is
        ' returned.
        Try
            AllDimensions = ThisSheet.Dimensions
            DimCount = AllDimensions.Count
        Catch ex As Exception
            DimCount = 0
        End Try
        GlobalParameterValue = Nothing
        ' The application's tolerance classes file path is passed to SEDimTolInfo so class lookups
        ' can be resolved.
        VALRETIATool.SEApplication.GetGlobalParameter(SolidEdgeFramework_VALRETIA.ApplicationGlobalConstants.seApplicationGlobalToleranceClassesFile,
                                            GlobalParameterValue)

        SEDimTolInfo.SEClassesFile = GlobalParameterValue.ToString
        SEDimTolInfo.ProcessUnitTolerances = True

        SEDimInfo.ValueDecimals = TabAttributes.RundenMass
        SEDimTolInfo.ToleranceDecimals = TabAttributes.RundenToleranz
        SEDimTolInfo.LimitDecimals = TabAttributes.RundenGrenze
        SEDimInfo.ShowTrailingZeros = True
        Dim MeldungSkalierung As String = VALRETIATool.ToolNls.GetNLString("MessageText.ConvertErrorDim")
        Dim Msg As New System.Text.StringBuilder

        CurrentDimension = Nothing

        ' Dimension collections are indexed from 1. Each dimension is first read in tolerance
        ' mode. A dimension with a hole or shaft class is read again in class mode before it is
        ' added, but only under the OnlyClasses and TolerancesAndClasses filters. For example, a
        ' dimension with a class but no tolerance is kept by OnlyClasses and TolerancesAndClasses
        ' and dropped by OnlyTolerances. A filter value not listed adds nothing.
        For DimNr As Integer = 1 To DimCount
            CurrentDimension = AllDimensions.Item(DimNr)
            DimInfo = New SEDimTolInfo(CurrentDimension, True, SEDimTolInfo.ToleranceClassReadMode.ReadTolerance)
            Select Case DimFilter
                Case TolTableProperties.DimFilterConstants.OnlyClasses
                    If Not DimInfo.HasClass Then Continue For
                    If DimInfo IsNot Nothing Then
                        If DimInfo.HasHoleShaftClass Then
                            DimInfo = New SEDimTolInfo(CurrentDimension, True, SEDimTolInfo.ToleranceClassReadMode.ReadClass)
                        End If
                    End If
                    DList.Add(DimInfo)
                Case TolTableProperties.DimFilterConstants.TolerancesAndClasses
                    If Not (DimInfo.HasTolerance Or DimInfo.HasClass) Then Continue For
                    If DimInfo IsNot Nothing Then
                        If DimInfo.HasHoleShaftClass Then
                            DimInfo = New SEDimTolInfo(CurrentDimension, True, SEDimTolInfo.ToleranceClassReadMode.ReadClass)
                        End If
                    End If
                    DList.Add(DimInfo)
                Case TolTableProperties.DimFilterConstants.OnlyTolerances
                    If DimInfo.HasTolerance Then
                        DList.Add(DimInfo)
                    End If
            End Select
        Next
        Return DList
    End Function

#End Region

#Region " Get Table Data "

    ''' <summary>
    ''' Copies layout settings into the table: row and header height, optional second-language
    ''' header row, padding, font, line style, column widths and alignment, visible columns,
    ''' reference corner and header side.
    ''' </summary>
    Private Sub PrepareTable(ByVal TabAttributes As TolTableProperties, ByRef SETable As SE_Table)
        With SETable
            .HeaderHeight = TabAttributes.LineHeight
            .RowHeight = TabAttributes.LineHeight
            If Not String.IsNullOrEmpty(TabAttributes.SecondLanguage) Then
                .UseSecondaryHeader = True
                For i As Integer = 0 To .ColumnCount - 1
                    .Headers(i).SecondText = TabAttributes.TextHeadersSecLang(i)
                Next
                ' The second header row is scaled from the first; for example, a line height of 6
                ' and a scale of 0.7 give 4.2. TextHeadersSecLang must supply one text per column.
                .SecondHeaderHeight = .HeaderHeight * TabAttributes.SecondLanguageScale
                .SecondTextScale = TabAttributes.SecondLanguageScale
            Else
                .UseSecondaryHeader = False
            End If

            .Padding = TabAttributes.RandOffset
            .Font = TabAttributes.Schriftart
            .FontSize = TabAttributes.Schriftgrad
            .FontColor = TabAttributes.Schriftfarbe
            .LineColor = TabAttributes.LineColor
            .LineWidth = TabAttributes.LineWidth

            .Headers(0).Width = TabAttributes.BreiteMass
            .Headers(1).Width = TabAttributes.BreiteAbmass
            .Headers(2).Width = TabAttributes.BreiteHoechstmass
            .Headers(3).Width = TabAttributes.BreiteMindestmass
            .Headers(4).Width = TabAttributes.BreiteGrenzmass
            .Headers(0).TextHAlign = CType(TabAttributes.HAlignMass, SolidEdgeFrameworkSupport_VALRETIA.TextHorizontalAlignmentConstants)
            .Headers(1).TextHAlign = CType(TabAttributes.HAlignAbmass, SolidEdgeFrameworkSupport_VALRETIA.TextHorizontalAlignmentConstants)
            .Headers(2).TextHAlign = CType(TabAttributes.HAlignHoechstmass, SolidEdgeFrameworkSupport_VALRETIA.TextHorizontalAlignmentConstants)
            .Headers(3).TextHAlign = CType(TabAttributes.HAlignMindestmass, SolidEdgeFrameworkSupport_VALRETIA.TextHorizontalAlignmentConstants)
            .Headers(4).TextHAlign = CType(TabAttributes.HAlignGrenzmass, SolidEdgeFrameworkSupport_VALRETIA.TextHorizontalAlignmentConstants)

            ' Column 0 keeps whatever visibility it already has. Tolerances shows column 1, Limits
            ' column 4, TolerancesLimits columns 1 and 4, ToleranceUpperLower columns 1 to 3, and
            ' UpperLower columns 2 and 3. Any other form leaves the earlier flags as they were.
            Select Case TabAttributes.TabellenForm
                Case TolTableProperties.TableForm.Tolerances
                    .Headers(1).Show = True
                    .Headers(2).Show = False
                    .Headers(3).Show = False
                    .Headers(4).Show = False
                Case TolTableProperties.TableForm.Limits
                    .Headers(1).Show = False
                    .Headers(2).Show = False
                    .Headers(3).Show = False
                    .Headers(4).Show = True
                Case TolTableProperties.TableForm.TolerancesLimits
                    .Headers(1).Show = True
                    .Headers(2).Show = False
                    .Headers(3).Show = False
                    .Headers(4).Show = True
                Case TolTableProperties.TableForm.ToleranceUpperLower
                    .Headers(1).Show = True
                    .Headers(2).Show = True
                    .Headers(3).Show = True
                    .Headers(4).Show = False
                Case TolTableProperties.TableForm.UpperLower
                    .Headers(1).Show = False
                    .Headers(2).Show = True
                    .Headers(3).Show = True
                    .Headers(4).Show = False
            End Select
            ' The chosen corner also becomes the table's reference point, matching the start point
            ' set in GetTablePosition; a value outside the four corners keeps the previous
            ' reference point.
            If TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.TopLeft Then
                .ReferencePointPosition = SE_Table.TablePositionType.TopLeft
            ElseIf TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.TopRight Then
                .ReferencePointPosition = SE_Table.TablePositionType.TopRight
            ElseIf TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.BottomLeft Then
                .ReferencePointPosition = SE_Table.TablePositionType.BottomLeft
            ElseIf TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.BottomRight Then
                .ReferencePointPosition = SE_Table.TablePositionType.BottomRight
            End If

            If TabAttributes.ColumnHeaderAtTop Then
                .HeaderDisplay = SE_Table.HeaderDisplayType.HeaderTop
            Else
                .HeaderDisplay = SE_Table.HeaderDisplayType.HeaderBottom
            End If
            If Not String.IsNullOrEmpty(TabAttributes.SecondLanguage) Then
                .UseSecondaryHeader = True
            End If
        End With
    End Sub


    ''' <summary>
    ''' Sets the table's start point. With AutoAlign the auto-dock code decides from the table
    ''' height for DimCount rows and the table width. Otherwise the start point comes from the
    ''' stored margin for the chosen corner.
    ''' </summary>
    Private Sub GetTablePosition(ByVal TCmd As ClsToolCommand,
                                 ByRef ThisSheet As SolidEdgeDraft_VALRETIA.Sheet,
                                 ByVal TabAttributes As TolTableProperties,
                                 ByVal DimCount As Integer)
        Dim PosX As Double
        Dim PosY As Double
        If TabAttributes.AutoAlign Then
            Dim DX As Double = 0.0
            Dim DY As Double = 0.0
            AutoDoc.GetAutoDockPosition(ThisSheet, TabAttributes, PosX, PosY, TCmd.SETable.Height(DimCount), TCmd.SETable.Width)
        Else
            Dim CurrentSheetSetup As SolidEdgeDraft_VALRETIA.SheetSetup = ThisSheet.SheetSetup
            Select Case TabAttributes.SelectPosWPF
                Case TolTableProperties.TablePosition.BottomLeft
                    PosX = TabAttributes.LeftB
                    PosY = TabAttributes.BottomL
                Case TolTableProperties.TablePosition.TopLeft
                    PosX = TabAttributes.LeftT
                    ' Top corners step down from the sheet's top edge by the margin and one line
                    ' height; for example, a height of 297, a margin of 10 and a line height of 5
                    ' give PosY = 282.
                    PosY = CurrentSheetSetup.SheetHeight - TabAttributes.TopL - TabAttributes.LineHeight
                Case TolTableProperties.TablePosition.TopRight
                    ' Right corners are measured from the sheet's right edge; for example, a width
                    ' of 420 and a margin of 10 give PosX = 410. A position outside the four cases
                    ' leaves both coordinates at 0.
                    PosX = CurrentSheetSetup.SheetWidth - TabAttributes.RightT
                    PosY = CurrentSheetSetup.SheetHeight - TabAttributes.TopR - TabAttributes.LineHeight
                Case TolTableProperties.TablePosition.BottomRight
                    PosX = CurrentSheetSetup.SheetWidth - TabAttributes.RightB
                    PosY = TabAttributes.BottomR
            End Select
            ToolBase.ReleaseCOM(CurrentSheetSetup)
        End If
        TCmd.SETable.StartX = PosX
        TCmd.SETable.StartY = PosY
    End Sub

    ''' <summary>
    ''' Rebuilds every row from the list. The row order depends on both the sort setting and whether
    ''' the table hangs from a top corner. Ascending with a top corner, or not ascending with a
    ''' bottom corner, adds rows in list order; the other two combinations add them in reverse.
    ''' Three entries A, B, C at a bottom corner with ascending sort are added as C, B, A.
    ''' </summary>
    Private Sub FillTolerancesToTable(ByVal DimList As DimTolList, ByVal SETable As SE_Table, ByVal TabAttributes As TolTableProperties)
        Dim ResortData As Boolean
        SETable.ClearRows()
        If TabAttributes.SortAscending Then
            If TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.TopLeft Or
                TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.TopRight Then
                ResortData = True
            Else
                ResortData = False
            End If
        Else
            If TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.TopLeft Or
                TabAttributes.SelectPosWPF = TolTableProperties.TablePosition.TopRight Then
                ResortData = False
            Else
                ResortData = True
            End If
        End If
        If ResortData Then
            For i As Integer = 0 To DimList.TolList.Count - 1
                Dim RowInfo As SE_Table.RowInfo = SETable.AddRow
                ' Each row takes the table's row height, which PrepareTable set from LineHeight.
                RowInfo.Height = SETable.RowHeight
                FillRow(RowInfo, DimList.TolList.Values(i))
            Next
        Else
            For i As Integer = DimList.TolList.Count - 1 To 0 Step -1
                Dim RowInfo As SE_Table.RowInfo = SETable.AddRow
                RowInfo.Height = SETable.RowHeight
                FillRow(RowInfo, DimList.TolList.Values(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' All five cells are always filled; only the columns shown by PrepareTable appear. Cells 1 and
    ''' 4 stack upper over lower values with a line feed and are marked as half-height cells, while
    ''' cells 2 and 3 hold the single upper and lower limits.
    ''' </summary>
    Private Sub FillRow(ByVal row As SE_Table.RowInfo, ByVal DInfo As SEDimTolInfo)
        With DInfo
            row.RowCells(0).Text = .DimValueDisplayed & " " & .Class
            row.RowCells(1).Text = .UpperTolString & vbLf & .LowerTolString
            row.RowCells(1).IsHalf = True

            row.RowCells(2).Text = .UpperLimitString
            row.RowCells(3).Text = .LowerLimitString
            row.RowCells(4).Text = .UpperLimitString & vbLf & .LowerLimitString
            row.RowCells(4).IsHalf = True
        End With
    End Sub

    ''' <summary>
    ''' Returns the larger of the current width and the width measured for the text with one space
    ''' added on each side. For example, a measured 18 against a current 15 gives 18. With no cached
    ''' sheet the measured width stays 0, so the current width is returned.
    ''' </summary>
    Private Function CorrectColWidth(ByVal TabAttributes As TolTableProperties, ByVal TestText As String, ByVal TestValue As Double) As Double
        Dim BoxHeight As Double
        Dim BoxWidth As Double

        GetMinimumTextBoxSize(TabAttributes, " " & TestText & " ",
                                       TabAttributes.Schriftart, TabAttributes.Schriftgrad, BoxWidth, BoxHeight)
        If BoxWidth > TestValue Then
            Return BoxWidth
        End If
        Return TestValue
    End Function

    ''' <summary>
    ''' Measures a sample two-letter text in the table font and returns its padded height. Because
    ''' nothing else is measured, the result is 0 when there is no cached sheet or the measurement
    ''' fails.
    ''' </summary>
    Public Function CorrectRowHeight(ByVal TabAttributes As TolTableProperties) As Double
        Dim BoxHeight As Double
        Dim BoxWidth As Double
        GetMinimumTextBoxSize(TabAttributes, "MM",
                              TabAttributes.Schriftart, TabAttributes.Schriftgrad,
                              BoxWidth, BoxHeight)
        Return BoxHeight

    End Function

    ''' <summary>
    ''' Measures text by placing a temporary text box at the origin of the cached sheet with the
    ''' table's font, size and border offset. It reads the size including the border on both sides,
    ''' then deletes the box.
    ''' </summary>
    Private Sub GetMinimumTextBoxSize(ByVal TabAttributes As TolTableProperties,
                                      ByVal TestText As String,
                                      ByVal Schriftart As String,
                                      ByVal Schriftgrad As Double,
                                      ByRef BoxWidth As Double,
                                      ByRef BoxHeight As Double)
        If CurrentSheet Is Nothing Then Exit Sub
        Dim TextBoxList As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes = Nothing
        Dim TestBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim TextEdit As SolidEdgeFrameworkSupport_VALRETIA.TextEdit = Nothing
        Try
            TextBoxList = CurrentSheet.TextBoxes
            TestBox = TextBoxList.Add(0.0, 0.0, 0.0)
            TextEdit = TestBox.Edit
            TextEdit.Font = Schriftart
            TextEdit.TextSize = Schriftgrad
            TestBox.BorderOffset = TabAttributes.RandOffset
            TestBox.Text = TestText
            TestBox.PlacementType = SolidEdgeFrameworkSupport_VALRETIA.TextPlacementTypeConstants.igAbovePoint
            ' Width and height include the border offset twice, once per side; for example, a
            ' width of 12 with an offset of 1 gives 14.
            BoxWidth = TestBox.Width + 2 * TestBox.BorderOffset
            BoxHeight = TestBox.Height + 2 * TestBox.BorderOffset

            ' The edit object is released and the box deleted inside the Try; clearing both
            ' variables keeps the Finally block from releasing them a second time.
            ToolBase.ReleaseCOM(TextEdit)
            TextEdit = Nothing
            TestBox.Delete()
            TestBox = Nothing
        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(TextEdit)
            ToolBase.ReleaseCOM(TestBox)
            ToolBase.ReleaseCOM(TextBoxList)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Formats a length in the document's distance unit, which InitObjects forced to 17. If the
    ''' units object is missing or formatting fails, the raw number is returned as text.
    ''' </summary>
    Public Function FormatLength(ByVal Value As Double) As String
        Try
            Return _UOMmm.FormatUnit(SolidEdgeConstants_VALRETIA.UnitTypeConstants.igUnitDistance, _
                                     Value).ToString
        Catch ex As Exception
            Return Value.ToString
        End Try
    End Function

    ''' <summary>
    ''' Parses text in the document's distance unit. Any failure, including a missing units object,
    ''' returns 0.0, which cannot be told apart from a real zero.
    ''' </summary>
    Public Function ParseLength(ByVal Text As String) As Double
        Try
            Return CDbl(_UOMmm.ParseUnit(SolidEdgeConstants_VALRETIA.UnitTypeConstants.igUnitDistance, _
                                             Text))
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

End Module
