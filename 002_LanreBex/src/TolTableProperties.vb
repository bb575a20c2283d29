' Holds the layout settings for a table of dimension tolerances placed on a draft sheet: which
' corner it is anchored to and its offsets, which columns it shows, column widths and alignments,
' rounding, an optional second-language header row, and line and font style. Most settings have a
' plain property shown in a property grid under category "ClsTab", and a hidden ...WPF twin that
' forwards to it and raises OnPropertyChanged for data binding. The constructor sets defaults and
' then calls Init, which fills the pick lists the UI binds to. Settings are stored per sheet as
' one XML string in a named attribute: SavePasTabAttributes writes it through ToXmlString, and
' ReadPasTabAttributes reads it back through FromXmlString, which empties and refills the pick
' lists after deserializing.
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports SolidEdgeDraft_VALRETIA
Public Class TolTableProperties : Inherits BaseModel
    ''' <summary>
    ''' Horizontal alignment of a column's text. Init offers only Left, Right and Center in
    ''' AlignmentList, so Indent and Justify can be set only through the plain properties.
    ''' </summary>
    Enum SETextHzAlignment
        TextHzAlignLeft = 0
        TextHzAlignCenter = 1
        TextHzAlignRight = 2
        TextHzAlignIndent = 3
        TextHzAlignJustify = 16
    End Enum
    ''' <summary>
    ''' With Flags, combined values overlap. TolerancesLimits (3) is Tolerances Or Limits, and
    ''' UpperLower (5) is ToleranceUpperLower Or Tolerances. For example, 5 And 1 = 1, so a
    ''' HasFlag(Tolerances) test is true for UpperLower too.
    ''' </summary>
    <Flags()> Enum TableForm
        Tolerances = 1
        Limits = 2
        TolerancesLimits = 3
        ToleranceUpperLower = 4
        UpperLower = 5
    End Enum
    ''' <summary>
    ''' Which dimensions the table takes. The constructor defaults to TolerancesAndClasses.
    ''' </summary>
    Enum DimFilterConstants
        TolerancesAndClasses = 1
        OnlyClasses = 2
        OnlyTolerances = 3
    End Enum
    ''' <summary>
    ''' Five column identifiers, numbered 0 to 4 in the order they are declared.
    ''' </summary>
    Enum TableColumns
        fitSize
        tolerance
        limit
        max
        min
    End Enum
    ''' <summary>
    ''' Corner the table is anchored to. Undefined is 0 and would be the field default, so the
    ''' constructor sets TopLeft explicitly.
    ''' </summary>
    Enum TablePosition
        Undefined
        BottomLeft
        TopLeft
        TopRight
        BottomRight
    End Enum

#Region "Bindings"
    ''' <summary>
    ''' Icon resource paths for the UI's position and filter buttons. Browsable(False) keeps these
    ''' and the other binding helpers out of the property grid.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property ImagePositionTopLeft As String
        Get
            Return "/ClsTab_107;Component/Images/Links oben.ico"
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ImagePositionTopRight As String
        Get
            Return "/ClsTab_107;Component/Images/Rechts oben.ico"
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ImagePositionBottomLeft As String
        Get
            Return "/ClsTab_107;Component/Images/Links unten.ico"
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ImagePositionBottomRight As String
        Get
            Return "/ClsTab_107;Component/Images/Rechts unten.ico"
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ImageFilterAll As String
        Get
            Return "/ClsTab_107;Component/Images/Optionen_Alles_32.ico"
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ImageFilterFit As String
        Get
            Return "/ClsTab_107;Component/Images/Optionen_h7_32.ico"
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ImageFilterTol As String
        Get
            Return "/ClsTab_107;Component/Images/Optionen_+-_32.ico"
        End Get
    End Property

    ''' <summary>
    ''' Text source for the second-language headers. It is set by UpdateSecondLanguage and is
    ''' Nothing when no second language is chosen or its file failed to load.
    ''' </summary>
    Private _SecondLangNls As VALRETIA.Framework.Text.NLS
    ''' <summary>
    ''' The settings XML is stored in the attribute named ATTR_NAME_TOL_TAB, inside the list named
    ''' ATTR_LIST_NAME. Sheets saved earlier hold their settings under these names, so read, save,
    ''' clear and check must all use the same pair.
    ''' </summary>
    Const ATTR_LIST_NAME As String = "PBUSETools"
    Const ATTR_NAME_TOL_TAB As String = "TolTableAttr"

    <Browsable(False)> _
    Public Property TextHeadersSecLang As New List(Of String) From {"  Passmaß   ", " Abmaß ", " Höchstmaß ", " Mindestmaß ", " Grenzmaß "}
    <BrowsableAttribute(False)> _
    <DisplayName("LangList")> _
    Public Property LangList As New List(Of String)

    ''' <summary>
    ''' The key is a number of decimals and the value is a preview string. Key 3, for example, is
    ''' shown as "1.123". Keys run from 0 to 7.
    ''' </summary>
    <Browsable(False)> _
    Public Property Decimals As New List(Of KeyValuePair(Of Integer, String))
    ''' <summary>
    ''' Labels are in millimetres and values in metres, the unit of LineWidth. "0.25 mm" maps to
    ''' 0.00025, which is the constructor's default LineWidth, so the picker can find it.
    ''' </summary>
    <DisplayName("LineWidthList")> <BrowsableAttribute(False)> _
    Public Property LineWidthList As New List(Of KeyValuePair(Of String, Double))
    <BrowsableAttribute(False)> _
    <DisplayName("FontList")> _
    Public Property FontList As New List(Of String)
    <BrowsableAttribute(False)> _
    Public Property AlignmentList As New List(Of KeyValuePair(Of SETextHzAlignment, String))
    ''' <summary>
    ''' Pairs each TableForm value with its localized label. It stays empty while no NLS object is
    ''' available.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property TableColumnsList As New List(Of KeyValuePair(Of TableForm, String))
    ''' <summary>
    ''' Seven rows of four sample strings. The numeric strings use a comma as the decimal separator.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property SampleDataArray As New List(Of List(Of String))
    ''' <summary>
    ''' Backing field for SheetInfoWPF.
    ''' </summary>
    Private sheetInfo As String

    ''' <summary>
    ''' This runs on every construction, including the one XmlSerializer performs while
    ''' deserializing. Lengths are in metres, the unit LineWidth's description states, so the
    ''' offsets of 0.005 are 5 mm.
    ''' </summary>
    Public Sub New()
        ' Backing fields are written directly, so no change notifications are raised while the
        ' object is being built.
        _SelectPos = TablePosition.TopLeft
        BottomL = 0.005
        LeftB = 0.005
        LeftT = 0.005
        TopL = 0.005
        TopR = 0.005
        RightT = 0.005
        RightB = 0.005
        BottomR = 0.005

        _AutoAlign = True
        ' UpdateSecondLanguage reads ColumnCount to decide how many header strings to load.
        _ColumnCount = 5
        _ColumnHeaderAtTop = True
        _TabellenForm = TableForm.Tolerances

        ' Each column starts 0.01 wide, which is 10 mm.
        _BreiteMass = 0.01
        _BreiteAbmass = 0.01
        _BreiteHoechstmass = 0.01
        _BreiteMindestmass = 0.01
        _BreiteGrenzmass = 0.01
        _HAlignMass = SETextHzAlignment.TextHzAlignCenter
        _HAlignAbmass = SETextHzAlignment.TextHzAlignCenter
        _HAlignHoechstmass = SETextHzAlignment.TextHzAlignCenter
        _HAlignMindestmass = SETextHzAlignment.TextHzAlignCenter
        _HAlignGrenzmass = SETextHzAlignment.TextHzAlignCenter
        _Filter = DimFilterConstants.TolerancesAndClasses
        _UseSEValueDisplay = True

        ' Decimal counts for rounding. RundenMass 2 matches the Decimals entry shown as "1.12".
        _RundenMass = 2
        _RundenToleranz = 3
        _RundenGrenze = 3
        ' An empty SecondLanguage means no second header row. Setting the field here does not call
        ' UpdateSecondLanguage, so TextHeadersSecLang keeps its five defaults until that method
        ' runs.
        _SecondLanguage = String.Empty
        _SecondLanguageScale = 0.7

        ' The default height has exactly five decimals, so LineHeightWPF's rounding shows it
        ' unchanged.
        _LineHeight = 0.00573
        _RandOffset = 0
        _LineWidth = 0.00025
        _LineColor = "BLACK"
        _SortAscending = True

        ' The font size 0.0035 is 3.5 mm in the same metre unit.
        _Schriftart = "Solid Edge ISO"
        _Schriftgrad = 0.0035
        _Schriftfarbe = "BLACK"
        ' Init runs last and on every construction, so each new instance scans the language folder
        ' and enumerates the installed fonts.
        Init()


    End Sub

    ''' <summary>
    ''' Fills each pick list only when that list is empty, except LangList, which it appends to
    ''' every time. Callers that run Init again, such as ShallowCopy and FromXmlString, clear
    ''' LangList first so its entries are not duplicated.
    ''' </summary>
    Public Sub Init()
        ' This may return Nothing. In that case, if at least one matching file exists, the
        ' LangFileName call throws and the Catch leaves LangList with only the empty entry.
        Dim nls = VALRETIAToolInfo.GetNLS()
        'Get available languages
        Try
            ' The empty first entry stands for "no second language" and matches SecondLanguage's
            ' default of String.Empty.
            LangList.Add(String.Empty)
            Dim strDirectoryPath As String
            'Set up initial variable
            strDirectoryPath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
            Dim di As New System.IO.DirectoryInfo(strDirectoryPath)
            Dim baseName = "ClsTab_lan_"
            Dim pattern = baseName + "*.txt"
            ' Only files in the top folder whose names match ClsTab_lan_*.txt are taken.
            Dim aryFi As System.IO.FileInfo() = di.GetFiles(pattern, System.IO.SearchOption.TopDirectoryOnly)
            For Each fi As System.IO.FileInfo In aryFi
                ' The file of the current UI language is skipped, compared without regard to case,
                ' so the primary language is not offered as the second one.
                If Not nls.LangFileName.ToLower.Equals(fi.Name.ToLower) Then
                    ' The language name is the file name with the prefix and ".txt" removed. For
                    ' example, "ClsTab_lan_EN.txt" becomes "EN".
                    Dim lang = fi.Name.Replace(baseName, String.Empty)
                    lang = lang.Replace(".txt", String.Empty)
                    LangList.Add(lang)
                End If

            Next
        Catch ex As Exception

        End Try
        If Decimals.Count <= 0 Then
            Decimals.Add(New KeyValuePair(Of Integer, String)(0, "1"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(1, "1.1"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(2, "1.12"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(3, "1.123"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(4, "1.1234"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(5, "1.12345"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(6, "1.123456"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(7, "1.1234567"))
        End If
        If LineWidthList.Count <= 0 Then
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.13 mm", 0.00013))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.18 mm", 0.00018))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.25 mm", 0.00025))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.35 mm", 0.00035))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.5 mm", 0.0005))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.7 mm", 0.0007))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("1.0 mm", 0.001))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("1.4 mm", 0.0014))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("2.0 mm", 0.002))
        End If
        If FontList.Count <= 0 Then
            ' Lists the fonts installed on the machine, in the order the collection returns them.
            Dim installedFontCollection As System.Drawing.Text.InstalledFontCollection = New System.Drawing.Text.InstalledFontCollection()
            Dim fontFamilies As System.Drawing.FontFamily() = installedFontCollection.Families
            For Each Family In fontFamilies
                FontList.Add(Family.Name)
            Next
        End If
        If AlignmentList.Count <= 0 Then
            ' Left, Right, Center is the display order, not the enum order. Indent and Justify are
            ' not offered. Without an NLS object this list and the next stay empty, so a later
            ' Init fills them again.
            If nls IsNot Nothing Then
                Dim desc = nls.GetNLString("FormMainTab3.ColAlignLeft")
                AlignmentList.Add(New KeyValuePair(Of SETextHzAlignment, String)(SETextHzAlignment.TextHzAlignLeft, desc))
                desc = nls.GetNLString("FormMainTab3.ColAlignRight")
                AlignmentList.Add(New KeyValuePair(Of SETextHzAlignment, String)(SETextHzAlignment.TextHzAlignRight, desc))
                desc = nls.GetNLString("FormMainTab3.ColAlignCenter")
                AlignmentList.Add(New KeyValuePair(Of SETextHzAlignment, String)(SETextHzAlignment.TextHzAlignCenter, desc))
            End If
        End If
        ' Five entries in the order the enum declares them, each with a label read from the NLS
        ' keys FormMain.ToolBarDD1 to FormMain.ToolBarDD5.
        If TableColumnsList.Count <= 0 AndAlso nls IsNot Nothing Then
            TableColumnsList.Add(New KeyValuePair(Of TableForm, String)(TableForm.Tolerances, nls.GetNLString("FormMain.ToolBarDD1")))
            TableColumnsList.Add(New KeyValuePair(Of TableForm, String)(TableForm.Limits, nls.GetNLString("FormMain.ToolBarDD2")))
            TableColumnsList.Add(New KeyValuePair(Of TableForm, String)(TableForm.TolerancesLimits, nls.GetNLString("FormMain.ToolBarDD3")))
            TableColumnsList.Add(New KeyValuePair(Of TableForm, String)(TableForm.ToleranceUpperLower, nls.GetNLString("FormMain.ToolBarDD4")))
            TableColumnsList.Add(New KeyValuePair(Of TableForm, String)(TableForm.UpperLower, nls.GetNLString("FormMain.ToolBarDD5")))
        End If

        If SampleDataArray.Count <= 0 Then
            SampleDataArray.Add(New List(Of String)(New String() {"25k6", "28f8", "32", "34a11"}))
            SampleDataArray.Add(New List(Of String)(New String() {"-0,310", "+0,200", "-0,02", "0,015"}))
            SampleDataArray.Add(New List(Of String)(New String() {"-0,470", "0,000", "-0,053", "0,002"}))
            SampleDataArray.Add(New List(Of String)(New String() {"33,690", "32,200", "27,980", "25,015"}))
            SampleDataArray.Add(New List(Of String)(New String() {"33,530", "32,000", "27,947", "25,002"}))
            SampleDataArray.Add(New List(Of String)(New String() {"33,690", "32,200", "27,980", "25,015"}))
            SampleDataArray.Add(New List(Of String)(New String() {"33,530", "32,000", "27,947", "25,002"}))
        End If


    End Sub
    ''' <summary>
    ''' Exposes the current NLS object to bindings for localized labels. GetNLS is called on each
    ''' read.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public ReadOnly Property TextWPF As Object
        Get
            Return VALRETIAToolInfo.GetNLS()
        End Get
    End Property

    ''' <summary>
    ''' The only change notification this setter raises is for its own name.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property SheetInfoWPF As String
        Get
            Return sheetInfo
        End Get
        Set(value As String)
            sheetInfo = value
            OnPropertyChanged("SheetInfoWPF")
        End Set
    End Property
#End Region

#Region "General"
    ''' <summary>
    ''' The corner the table is anchored to, one of the TablePosition values.
    ''' </summary>
    Dim _SelectPos As TablePosition
    <Description("Key Point"), CategoryAttribute("ClsTab"), _
DisplayName("SelectPos")> _
    Public Property SelectPos As TablePosition
        Get
            Return _SelectPos
        End Get
        Set(value As TablePosition)
            _SelectPos = value
        End Set
    End Property
    ''' <summary>
    ''' There are eight offsets, two per corner. Going by their descriptions, the name ending in the
    ''' corner's side letter holds one axis, so BottomL is the y offset and LeftB the x offset for
    ''' the bottom-left corner. These plain setters raise no change notification.
    ''' </summary>
    Dim _BottomL As Double
    <DisplayName("BottomL"), CategoryAttribute("ClsTab"), _
Description("Distance to bottom/left y")> _
    Public Property BottomL As Double
        Get
            Return _BottomL
        End Get
        Set(value As Double)
            _BottomL = value
        End Set
    End Property

    Dim _LeftB As Double
    <Description("Distance to bottom/left x"), CategoryAttribute("ClsTab"), _
DisplayName("LeftB")> _
    Public Property LeftB As Double
        Get
            Return _LeftB
        End Get
        Set(value As Double)
            _LeftB = value
        End Set
    End Property
    Dim _LeftT As Double
    <Description("Distance to top/left x"), CategoryAttribute("ClsTab"), _
DisplayName("LeftT")> _
    Public Property LeftT As Double
        Get
            Return _LeftT
        End Get
        Set(value As Double)
            _LeftT = value
        End Set
    End Property
    Dim _TopL As Double
    <Description("Distance to top/left y"), CategoryAttribute("ClsTab"), _
DisplayName("TopL")> _
    Public Property TopL As Double
        Get
            Return _TopL
        End Get
        Set(value As Double)
            _TopL = value
        End Set
    End Property
    Dim _TopR As Double
    <Description("Distance to top/right y"), CategoryAttribute("ClsTab"), _
DisplayName("TopR")> _
    Public Property TopR As Double
        Get
            Return _TopR
        End Get
        Set(value As Double)
            _TopR = value
        End Set
    End Property
    Dim _RightT As Double
    <Description("Distance to top/right x"), CategoryAttribute("ClsTab"), _
DisplayName("RightT")> _
    Public Property RightT As Double
        Get
            Return _RightT
        End Get
        Set(value As Double)
            _RightT = value
        End Set
    End Property
    Dim _RightB As Double
    <Description("Distance to bottom/right x"), CategoryAttribute("ClsTab"), _
DisplayName("RightB")> _
    Public Property RightB As Double
        Get
            Return _RightB
        End Get
        Set(value As Double)
            _RightB = value
        End Set
    End Property
    Dim _BottomR As Double
    <Description("Distance to bottom/right y"), CategoryAttribute("ClsTab"), _
DisplayName("BottomR")> _
    Public Property BottomR As Double
        Get
            Return _BottomR
        End Get
        Set(value As Double)
            _BottomR = value
        End Set
    End Property
    ''' <summary>
    ''' When AutoAlign is off, NoAutoAlignWPF reads true. The two act as a pair of radio-style
    ''' bindings.
    ''' </summary>
    Dim _AutoAlign As Boolean
    <Description("Auto alignment"), CategoryAttribute("ClsTab"), _
DisplayName("AutoAlign")> _
    Public Property AutoAlign As Boolean
        Get
            Return _AutoAlign
        End Get
        Set(value As Boolean)
            _AutoAlign = value
        End Set
    End Property

    ''' <summary>
    ''' Each ...WPF twin writes through the plain property and then raises PropertyChanged under its
    ''' own WPF name. Changes made through the plain properties, for instance by the property grid,
    ''' reach no binding.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property SelectPosWPF As TablePosition
        Get
            Return SelectPos
        End Get
        Set(value As TablePosition)
            SelectPos = value
            OnPropertyChanged("SelectPosWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property BottomLWPF As Double
        Get
            Return BottomL
        End Get
        Set(value As Double)
            BottomL = value
            OnPropertyChanged("BottomLWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property LeftBWPF As Double
        Get
            Return LeftB
        End Get
        Set(value As Double)
            LeftB = value
            OnPropertyChanged("LeftBWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property LeftTWPF As Double
        Get
            Return LeftT
        End Get
        Set(value As Double)
            LeftT = value
            OnPropertyChanged("LeftTWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property TopLWPF As Double
        Get
            Return TopL
        End Get
        Set(value As Double)
            TopL = value
            OnPropertyChanged("TopLWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property TopRWPF As Double
        Get
            Return TopR
        End Get
        Set(value As Double)
            TopR = value
            OnPropertyChanged("TopRWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property RightTWPF As Double
        Get
            Return RightT
        End Get
        Set(value As Double)
            RightT = value
            OnPropertyChanged("RightTWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property RightBWPF As Double
        Get
            Return RightB
        End Get
        Set(value As Double)
            RightB = value
            OnPropertyChanged("RightBWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property BottomRWPF As Double
        Get
            Return BottomR
        End Get
        Set(value As Double)
            BottomR = value
            OnPropertyChanged("BottomRWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property AutoAlignWPF As Boolean
        Get
            Return AutoAlign
        End Get
        Set(value As Boolean)
            AutoAlign = value
            OnPropertyChanged("AutoAlignWPF")
        End Set
    End Property
    ''' <summary>
    ''' This is the inverse view of AutoAlign: setting it to true turns AutoAlign off.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property NoAutoAlignWPF As Boolean
        Get
            Return Not AutoAlign
        End Get
        Set(value As Boolean)
            AutoAlign = Not value
            OnPropertyChanged("NoAutoAlignWPF")
        End Set
    End Property

#End Region
#Region "Tab3"
    ''' <summary>
    ''' Hidden from the grid. It sets how many second-language headers UpdateSecondLanguage loads,
    ''' and the default is 5.
    ''' </summary>
    Dim _ColumnCount As Integer
    <BrowsableAttribute(False)> _
    Public Property ColumnCount As Integer
        Get
            Return _ColumnCount
        End Get
        Set(value As Integer)
            _ColumnCount = value
        End Set
    End Property
    Dim _ColumnHeaderAtTop As Boolean
    <Description("Column header at top or bottom"), CategoryAttribute("ClsTab"), _
DisplayName("ColumnHeaderAtTop")> _
    Public Property ColumnHeaderAtTop As Boolean
        Get
            Return _ColumnHeaderAtTop
        End Get
        Set(value As Boolean)
            _ColumnHeaderAtTop = value
        End Set
    End Property

    ''' <summary>
    ''' Shown in the grid as "Form". The TableForm value chooses which columns appear.
    ''' </summary>
    Dim _TabellenForm As TableForm
    <Description("Table form, what columns are shown"), CategoryAttribute("ClsTab"), _
DisplayName("Form")> _
    Public Property TabellenForm As TableForm
        Get
            Return _TabellenForm
        End Get
        Set(value As TableForm)
            _TabellenForm = value
        End Set
    End Property
    ''' <summary>
    ''' Column widths in metres, one for each of the five columns, each defaulting to 0.01.
    ''' </summary>
    Dim _BreiteMass As Double
    <Description("Col width Dimension"), CategoryAttribute("ClsTab"), _
DisplayName("ColWidth1")> _
    Public Property BreiteMass As Double
        Get
            Return _BreiteMass
        End Get
        Set(value As Double)
            _BreiteMass = value
        End Set
    End Property
    Dim _BreiteAbmass As Double
    <Description("Col width Tolerances"), CategoryAttribute("ClsTab"), _
DisplayName("ColWidth2")> _
    Public Property BreiteAbmass As Double
        Get
            Return _BreiteAbmass
        End Get
        Set(value As Double)
            _BreiteAbmass = value
        End Set
    End Property
    Dim _BreiteHoechstmass As Double
    <Description("Col width upper limit"), CategoryAttribute("ClsTab"), _
DisplayName("ColWidth3")> _
    Public Property BreiteHoechstmass As Double
        Get
            Return _BreiteHoechstmass
        End Get
        Set(value As Double)
            _BreiteHoechstmass = value
        End Set
    End Property
    Dim _BreiteMindestmass As Double
    <Description("Col width lower limit"), CategoryAttribute("ClsTab"), _
    DisplayName("ColWidth4")> _
    Public Property BreiteMindestmass As Double
        Get
            Return _BreiteMindestmass
        End Get
        Set(value As Double)
            _BreiteMindestmass = value
        End Set
    End Property
    Dim _BreiteGrenzmass As Double
    <Description("Col width limits"), CategoryAttribute("ClsTab"), _
    DisplayName("ColWidth5")> _
    Public Property BreiteGrenzmass As Double
        Get
            Return _BreiteGrenzmass
        End Get
        Set(value As Double)
            _BreiteGrenzmass = value
        End Set
    End Property
    ''' <summary>
    ''' Horizontal alignment of each of the five columns, each defaulting to Center.
    ''' </summary>
    Dim _HAlignMass As SETextHzAlignment
    <Description("Col alignment Dimension"), CategoryAttribute("ClsTab"), _
DisplayName("ColAlign1")> _
    Public Property HAlignMass As SETextHzAlignment
        Get
            Return _HAlignMass
        End Get
        Set(value As SETextHzAlignment)
            _HAlignMass = value
        End Set
    End Property
    Dim _HAlignAbmass As SETextHzAlignment
    <Description("Col alignment Tolerances"), CategoryAttribute("ClsTab"), _
DisplayName("ColAlign2")> _
    Public Property HAlignAbmass As SETextHzAlignment
        Get
            Return _HAlignAbmass
        End Get
        Set(value As SETextHzAlignment)
            _HAlignAbmass = value
        End Set
    End Property
    Dim _HAlignHoechstmass As SETextHzAlignment
    <Description("Col alignment upper limit"), CategoryAttribute("ClsTab"), _
DisplayName("ColAlign3")> _
    Public Property HAlignHoechstmass As SETextHzAlignment
        Get
            Return _HAlignHoechstmass
        End Get
        Set(value As SETextHzAlignment)
            _HAlignHoechstmass = value
        End Set
    End Property
    Dim _HAlignMindestmass As SETextHzAlignment
    <Description("Col alignment lower limit"), CategoryAttribute("ClsTab"), _
DisplayName("ColAlign4")> _
    Public Property HAlignMindestmass As SETextHzAlignment
        Get
            Return _HAlignMindestmass
        End Get
        Set(value As SETextHzAlignment)
            _HAlignMindestmass = value
        End Set
    End Property
    Dim _HAlignGrenzmass As SETextHzAlignment
    <Description("Col alignment limits"), CategoryAttribute("ClsTab"), _
DisplayName("ColAlign5")> _
    Public Property HAlignGrenzmass As SETextHzAlignment
        Get
            Return _HAlignGrenzmass
        End Get
        Set(value As SETextHzAlignment)
            _HAlignGrenzmass = value
        End Set
    End Property
    ''' <summary>
    ''' Raises both the top and bottom names, so two bound radio buttons stay in step whichever one
    ''' is set.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property ColumnHeaderAtTopWPF As Boolean
        Get
            Return ColumnHeaderAtTop
        End Get
        Set(value As Boolean)
            ColumnHeaderAtTop = value
            OnPropertyChanged("ColumnHeaderAtTopWPF")
            OnPropertyChanged("ColumnHeaderAtBottomWPF")
        End Set
    End Property
    ''' <summary>
    ''' This is the inverse of ColumnHeaderAtTop. It raises both names, as its twin does.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property ColumnHeaderAtBottomWPF As Boolean
        Get
            Return Not ColumnHeaderAtTop
        End Get
        Set(value As Boolean)
            ColumnHeaderAtTop = Not value
            OnPropertyChanged("ColumnHeaderAtTopWPF")
            OnPropertyChanged("ColumnHeaderAtBottomWPF")

        End Set
    End Property
    <BrowsableAttribute(False)> _
Public Property TabellenFormWPF As TableForm
        Get
            Return TabellenForm
        End Get
        Set(value As TableForm)
            TabellenForm = value
            OnPropertyChanged("TabellenFormWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property BreiteMassWPF As Double
        Get
            Return BreiteMass
        End Get
        Set(value As Double)
            BreiteMass = value
            OnPropertyChanged("BreiteMassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
        Public Property BreiteAbmassWPF As Double
        Get
            Return BreiteAbmass
        End Get
        Set(value As Double)
            BreiteAbmass = value
            OnPropertyChanged("BreiteAbmassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
        Public Property BreiteHoechstmassWPF As Double
        Get
            Return BreiteHoechstmass
        End Get
        Set(value As Double)
            BreiteHoechstmass = value
            OnPropertyChanged("BreiteHoechstmassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property BreiteMindestmassWPF As Double
        Get
            Return BreiteMindestmass
        End Get
        Set(value As Double)
            BreiteMindestmass = value
            OnPropertyChanged("BreiteMindestmassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property BreiteGrenzmassWPF As Double
        Get
            Return BreiteGrenzmass
        End Get
        Set(value As Double)
            BreiteGrenzmass = value
            OnPropertyChanged("BreiteGrenzmassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property HAlignMassWPF As SETextHzAlignment
        Get
            Return HAlignMass
        End Get
        Set(value As SETextHzAlignment)
            HAlignMass = value
            OnPropertyChanged("HAlignMassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property HAlignAbmassWPF As SETextHzAlignment
        Get
            Return HAlignAbmass
        End Get
        Set(value As SETextHzAlignment)
            HAlignAbmass = value
            OnPropertyChanged("HAlignAbmassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property HAlignHoechstmassWPF As SETextHzAlignment
        Get
            Return HAlignHoechstmass
        End Get
        Set(value As SETextHzAlignment)
            HAlignHoechstmass = value
            OnPropertyChanged("HAlignHoechstmassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
   Public Property HAlignMindestmassWPF As SETextHzAlignment
        Get
            Return HAlignMindestmass
        End Get
        Set(value As SETextHzAlignment)
            HAlignMindestmass = value
            OnPropertyChanged("HAlignMindestmassWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
    Public Property HAlignGrenzmassWPF As SETextHzAlignment
        Get
            Return HAlignGrenzmass
        End Get
        Set(value As SETextHzAlignment)
            HAlignGrenzmass = value
            OnPropertyChanged("HAlignGrenzmassWPF")
        End Set
    End Property

#End Region

#Region "Tab4"
    ''' <summary>
    ''' Chooses which dimensions are taken, per DimFilterConstants.
    ''' </summary>
    Dim _Filter As DimFilterConstants
    <Description("Filter Dimensions"), CategoryAttribute("ClsTab"), _
DisplayName("Filter")> _
    Public Property Filter As DimFilterConstants
        Get
            Return _Filter
        End Get
        Set(value As DimFilterConstants)
            _Filter = value
        End Set
    End Property
    ''' <summary>
    ''' True takes values as they are displayed on the sheet, according to the description.
    ''' </summary>
    Dim _UseSEValueDisplay As Boolean
    <Description("value like displayed on sheet"), CategoryAttribute("ClsTab"), _
DisplayName("UseDimDiplayValue")> _
    Public Property UseSEValueDisplay As Boolean
        Get
            Return _UseSEValueDisplay
        End Get
        Set(value As Boolean)
            _UseSEValueDisplay = value
        End Set
    End Property
    ''' <summary>
    ''' Decimal counts are not range-checked. The UI list offers 0 to 7, but any integer is stored
    ''' as given.
    ''' </summary>
    Dim _RundenMass As Integer
    <Description("Round value to n decimals"), CategoryAttribute("ClsTab"), _
DisplayName("RoundValue")> _
    Public Property RundenMass As Integer
        Get
            Return _RundenMass
        End Get
        Set(value As Integer)
            _RundenMass = value
        End Set
    End Property
    Dim _RundenToleranz As Integer
    <Description("Round tolerances to n decimals"), CategoryAttribute("ClsTab"), _
DisplayName("RoundTolerance")> _
    Public Property RundenToleranz As Integer
        Get
            Return _RundenToleranz
        End Get
        Set(value As Integer)
            _RundenToleranz = value
        End Set
    End Property
    Dim _RundenGrenze As Integer
    <Description("Round limits to n decimals"), CategoryAttribute("ClsTab"), _
DisplayName("RoundLimit")> _
    Public Property RundenGrenze As Integer
        Get
            Return _RundenGrenze
        End Get
        Set(value As Integer)
            _RundenGrenze = value
        End Set
    End Property
    ''' <summary>
    ''' The plain setter only stores the name. Only SecondLanguageWPF reloads the header texts.
    ''' </summary>
    Private _SecondLanguage As String
    <Description("Second language row"), CategoryAttribute("ClsTab"), _
DisplayName("SecondLanguage")> _
    Public Property SecondLanguage As String
        Get
            Return _SecondLanguage
        End Get
        Set(value As String)
            _SecondLanguage = value
        End Set
    End Property
    ''' <summary>
    ''' Auto-property with a default of 0.7, set in the constructor.
    ''' </summary>
    <Browsable(False)> _
    Public Property SecondLanguageScale As Double
#End Region

#Region "WPF only settings"
    <Browsable(False)> _
    Public Property FilterWPF As DimFilterConstants
        Get
            Return Filter
        End Get
        Set(value As DimFilterConstants)
            Filter = value
            OnPropertyChanged("FilterWPF")
        End Set
    End Property
    <Browsable(False)> _
    Public Property UseSEValueDisplayWPF As Boolean
        Get
            Return UseSEValueDisplay
        End Get
        Set(value As Boolean)
            UseSEValueDisplay = value
            OnPropertyChanged("UseSEValueDisplayWPF")
        End Set
    End Property
    <Browsable(False)> _
Public Property RundenMassWPF As Integer
        Get
            Return RundenMass
        End Get
        Set(value As Integer)
            RundenMass = value
            OnPropertyChanged("RundenMassWPF")
        End Set
    End Property
    <Browsable(False)> _
Public Property RundenToleranzWPF As Integer
        Get
            Return RundenToleranz
        End Get
        Set(value As Integer)
            RundenToleranz = value
            OnPropertyChanged("RundenToleranzWPF")
        End Set
    End Property
    <Browsable(False)> _
Public Property RundenGrenzeWPF As Integer
        Get
            Return RundenGrenze
        End Get
        Set(value As Integer)
            RundenGrenze = value
            OnPropertyChanged("RundenGrenzeWPF")
        End Set
    End Property
    ''' <summary>
    ''' UpdateSecondLanguage runs after the name is stored. If loading fails, that method has
    ''' already shown a message and left TextHeadersSecLang empty, while SecondLanguage keeps the
    ''' new name.
    ''' </summary>
    <Browsable(False)> _
Public Property SecondLanguageWPF As String
        Get
            Return SecondLanguage
        End Get
        Set(value As String)
            SecondLanguage = value
            UpdateSecondLanguage(SecondLanguage)
            OnPropertyChanged("SecondLanguageWPF")
        End Set
    End Property

#End Region


#Region "Tab5"

    ''' <summary>
    ''' LineHeight is an auto-property in metres, with a default of 0.00573.
    ''' </summary>
    <Description("Cell height"), CategoryAttribute("ClsTab"), _
DisplayName("Height")> _
    Public Property LineHeight As Double
    ''' <summary>
    ''' Hidden from the grid, with a default of 0.
    ''' </summary>
    <Description("Text Padding"), _
    BrowsableAttribute(False)> _
    Public Property RandOffset As Double
    <Description("Line width (m)"), CategoryAttribute("ClsTab"), _
DisplayName("LineWidth")> _
    Public Property LineWidth As Double

    ''' <summary>
    ''' The color is stored by name, and the default is "BLACK".
    ''' </summary>
    Private _LineColor As String
    <Description("line color"), CategoryAttribute("ClsTab"), _
DisplayName("LineColor")> _
    Public Property LineColor As String
        Get
            Return _LineColor
        End Get
        Set(value As String)
            _LineColor = value
        End Set
    End Property

    Private _SortAscending As Boolean
    <Description("sort direction"), CategoryAttribute("ClsTab"), _
DisplayName("SortDirection")> _
    Public Property SortAscending As Boolean
        Get
            Return _SortAscending
        End Get
        Set(value As Boolean)
            _SortAscending = value
        End Set
    End Property
    ''' <summary>
    ''' Reads are rounded to 5 decimals, so 0.0057349 shows as 0.00573. The setter stores the value
    ''' it is given without rounding it.
    ''' </summary>
    <Browsable(False)> _
Public Property LineHeightWPF As Double
        Get
            Return Math.Round(LineHeight, 5)
        End Get
        Set(value As Double)
            LineHeight = value
            OnPropertyChanged("LineHeightWPF")
        End Set
    End Property
    ''' <summary>
    ''' The LineWidthList values have at most five decimals, so rounding on read keeps a stored
    ''' entry matching its list item.
    ''' </summary>
    <Browsable(False)> _
        <DisplayName("LineWidthWPF")> _
    Public Property LineWidthWPF As Double
        Get
            Return Math.Round(LineWidth, 5)

        End Get
        Set(value As Double)
            LineWidth = value
            OnPropertyChanged("LineWidthWPF")
        End Set
    End Property
    <Browsable(False)> _
    <DisplayName("SortAscendingWPF")> _
    Public Property SortAscendingWPF As Boolean
        Get
            Return SortAscending
        End Get
        Set(value As Boolean)
            SortAscending = value
            OnPropertyChanged("SortAscendingWPF")
        End Set
    End Property

    Private _Schriftart As String
    <Description("font type"), CategoryAttribute("ClsTab"), _
DisplayName("Schriftart")> _
    Public Property Schriftart As String
        Get
            Return _Schriftart
        End Get
        Set(value As String)
            _Schriftart = value
        End Set
    End Property
    ''' <summary>
    ''' Font size in metres, with a default of 0.0035.
    ''' </summary>
    Dim _Schriftgrad As Double
    <Description("font size"), CategoryAttribute("ClsTab"), _
DisplayName("Schriftgrad")> _
    Public Property Schriftgrad As Double
        Get
            Return _Schriftgrad
        End Get
        Set(value As Double)
            _Schriftgrad = value
        End Set
    End Property

    ''' <summary>
    ''' The text color is stored by name and is kept separately from LineColor. Both default to
    ''' "BLACK".
    ''' </summary>
    Private _Schriftfarbe As String
    <Description("line color"), CategoryAttribute("ClsTab"), _
DisplayName("Schriftfarbe")> _
    Public Property Schriftfarbe As String
        Get
            Return _Schriftfarbe
        End Get
        Set(value As String)
            _Schriftfarbe = value
        End Set
    End Property


    <BrowsableAttribute(False)> _
    Public Property SchriftartWPF As String
        Get
            Return Schriftart
        End Get
        Set(value As String)
            Schriftart = value
            OnPropertyChanged("SchriftartWPF")
        End Set
    End Property
    <BrowsableAttribute(False)> _
        Public Property SchriftgradWPF As Double
        Get
            Return Schriftgrad
        End Get
        Set(value As Double)
            Schriftgrad = value
            OnPropertyChanged("SchriftgradWPF")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Reloads the second-language headers and reports success. Because the list is cleared first,
    ''' every path ends with it either empty or holding ColumnCount entries. An empty or Nothing
    ''' language returns True with no headers.
    ''' </summary>
    Public Function UpdateSecondLanguage(lang As String) As Boolean
        TextHeadersSecLang.Clear()

        If String.IsNullOrEmpty(lang) Then
            _SecondLangNls = Nothing
            Return True
        End If
        ' Uses the same language folder that Init scans, and builds a text source for the chosen
        ' language.
        Dim LangFolder As String = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        _SecondLangNls = New VALRETIA.Framework.Text.NLS(ToolBase.MY_SHORT_NAME, lang, LangFolder)
        ' A non-empty LastError means the language file could not be used. The user sees a modal
        ' message, the text source is dropped, and False is returned with the headers still empty.
        If _SecondLangNls.LastError <> "" Then
            MsgBox("Language file error: " & _SecondLangNls.LastError, MsgBoxStyle.Exclamation, ToolBase.MY_NAME)
            _SecondLangNls = Nothing
            Return False
        End If

        ' Loads the keys Table.Header1 to Table.HeaderN, where N is ColumnCount. With the default
        ' of 5 that is Header1 to Header5. A ColumnCount of 0 or less loads nothing.
        For i = 0 To ColumnCount - 1
            If TextHeadersSecLang.Count > i Then
                TextHeadersSecLang(i) = _SecondLangNls.GetNLString("Table.Header" & (i + 1).ToString)
            Else
                TextHeadersSecLang.Add(_SecondLangNls.GetNLString("Table.Header" & (i + 1).ToString))
            End If
        Next
        ' The change is raised under the list property's name so bindings read the new header
        ' texts again.
        OnPropertyChanged("TextHeadersSecLang")
        Return True
    End Function


    ''' <summary>
    ''' Liest die Werte aus den Sheet-Attributen aus
    ''' </summary>
    ''' <param name="DftSheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReadPasTabAttributes(ByVal DftSheet As Sheet) As TolTableProperties
        ' Returns Nothing when the sheet has no attributes in the list, and also when
        ' deserializing throws, so callers cannot tell those two cases apart. An empty stored
        ' string gives a default object, through FromXmlString.
        Dim SetupByAttrib As TolTableProperties

        '--Bisherige LayoutEinstellung aus DocAttrib laden--
        Dim Attr = New SE_Attributes
        ' The list name is set before the count and read calls, in the same order the save, clear
        ' and check methods use.
        Attr.AttributeListName = ATTR_LIST_NAME
        Dim AttrCount As Integer = Attr.AttributesCount(DftSheet)
        If AttrCount > 0 Then
            Dim LayoutSettings As String = Attr.GetAttributeByName(DftSheet, ATTR_NAME_TOL_TAB)
            Try
                ' Malformed XML makes FromXmlString throw. The exception is caught here and turned
                ' into Nothing.
                SetupByAttrib = FromXmlString(LayoutSettings)
            Catch ex As Exception
                SetupByAttrib = Nothing
            End Try

        Else
            Return Nothing
        End If

        Return SetupByAttrib
    End Function

    ''' <summary>
    ''' Schreibt Einstellung in die Sheet-Attribute
    ''' </summary>
    ''' <param name="DftSheet"></param>
    ''' <remarks></remarks>
    Public Sub SavePasTabAttributes(ByVal DftSheet As Sheet)
        ' Stores this instance's settings on the sheet.
        SavePasTabAttributes(DftSheet, Me)
    End Sub
    ''' <summary>
    ''' Replaces the stored XML with the serialized settings. A Nothing sheet writes nothing.
    ''' </summary>
    Public Shared Sub SavePasTabAttributes(ByVal DftSheet As Sheet, ByVal NewTabAttributes As TolTableProperties)
        Dim Attr = New SE_Attributes
        Dim LayoutSettings As String
        If DftSheet Is Nothing Then
            Exit Sub
        End If
        Attr.AttributeListName = ATTR_LIST_NAME
        LayoutSettings = NewTabAttributes.ToXmlString
        Attr.SetAttributeByName(DftSheet, ATTR_NAME_TOL_TAB, LayoutSettings)
    End Sub
    ''' <summary>
    ''' Deletes only the settings attribute. Other attributes in the list stay.
    ''' </summary>
    Public Shared Sub ClearPasTabAttributes(ByVal DftSheet As Sheet)
        Dim Attr = New SE_Attributes
        If DftSheet Is Nothing Then
            Exit Sub
        End If
        Attr.AttributeListName = ATTR_LIST_NAME
        Attr.DeleteAttributeByName(DftSheet, ATTR_NAME_TOL_TAB)
    End Sub

    ''' <summary>
    ''' AndAlso asks IsAttributePresent only when the list holds attributes. Its out parameter
    ''' AttrType is not used.
    ''' </summary>
    Public Shared Function HasPasTabAttributes(ByVal DftSheet As Sheet) As Boolean
        Dim Attr = New SE_Attributes
        Attr.AttributeListName = ATTR_LIST_NAME
        Dim AttrType As Integer

        Return Attr.AttributesCount(DftSheet) > 0 AndAlso Attr.IsAttributePresent(DftSheet, ATTR_NAME_TOL_TAB, AttrType)
    End Function
    ''' <summary>
    ''' MemberwiseClone copies every field value. The lists reached through the copy are then
    ''' emptied and refilled by Init, and the headers are reloaded from the copy's SecondLanguage,
    ''' which can show a message if that language fails to load.
    ''' </summary>
    Public Function ShallowCopy() As TolTableProperties
        Dim TabCopy As TolTableProperties = MemberwiseClone()
        TabCopy.TextHeadersSecLang.Clear()
        TabCopy.Decimals.Clear()
        TabCopy.LineWidthList.Clear()
        TabCopy.FontList.Clear()
        TabCopy.AlignmentList.Clear()
        TabCopy.TableColumnsList.Clear()
        TabCopy.SampleDataArray.Clear()
        ' LangList is emptied because Init appends to it without checking.
        TabCopy.LangList.Clear()
        TabCopy.Init()
        TabCopy.UpdateSecondLanguage(TabCopy.SecondLanguage)
        Return TabCopy
    End Function

    ''' <summary>
    ''' XmlSerializer writes every public read/write property, including the ...WPF twins and the
    ''' lists, and skips the read-only ones. Any failure shows a message box and returns Nothing.
    ''' </summary>
    Friend Function ToXmlString() As String

        Try
            Dim xmlSer As XmlSerializer = New XmlSerializer(GetType(TolTableProperties))
            Dim sw As StringWriter = New StringWriter()

            xmlSer.Serialize(sw, Me)
            ' Closing a StringWriter keeps its buffer, so ToString still returns the XML.
            sw.Close()
            Return sw.ToString()

        Catch ex As Exception
            Windows.Forms.MessageBox.Show(ex.Message, "Error xml serializer")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns stored XML back into settings. Exceptions from Deserialize are not caught here, and
    ''' ReadPasTabAttributes handles them.
    ''' </summary>
    Friend Shared Function FromXmlString(ByVal serialString As String) As TolTableProperties

        Dim xmlSer As XmlSerializer = New XmlSerializer(GetType(TolTableProperties))
        Dim sr As StringReader

        ' VB treats Nothing as equal to "", so a Nothing input also returns a fresh object with
        ' the constructor's defaults.
        If serialString = "" Then
            Return New TolTableProperties()
        End If
        sr = New StringReader(serialString)
        ' Deserialize builds the object through New(), so Init runs first (language folder scan,
        ' font enumeration) before the stored values are applied. The stored list items are
        ' appended to the lists Init made, so those lists are emptied and filled by Init again.
        Dim StoredAttributes As TolTableProperties = xmlSer.Deserialize(sr)
        sr.Close()
        For Each StoredList As IList In New IList() {StoredAttributes.LangList, StoredAttributes.Decimals, StoredAttributes.LineWidthList, StoredAttributes.FontList, StoredAttributes.AlignmentList, StoredAttributes.TableColumnsList, StoredAttributes.SampleDataArray}
            StoredList.Clear()
        Next
        ' LangList in particular has to be empty before this call, because Init adds to it on
        ' every run.
        StoredAttributes.Init()

        Return StoredAttributes

    End Function


End Class
