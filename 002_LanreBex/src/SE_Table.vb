' Models a table of column headers and text rows and draws it on a Solid Edge draft sheet as text
' boxes placed on a layer of its own. Callers set ColumnCount first, which builds the HeaderInfo
' list, and then fill cells through AddRow, since any change of ColumnCount discards the rows.
' DrawTable switches to the table layer and deletes the boxes already there through ClearTable.
' InitTableDraw then turns the reference corner into a start point and step directions, and the
' header and row routines place one or more text boxes per cell. IsTableOnSheet, DeleteTable and
' ClearTable find a drawn table only by the layer name.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports LanreBex.ToolBase

Friend Class SE_Table

    ''' <summary>
    ''' Names which corner of the table StartX/StartY marks; InitTableDraw draws Undefined the same
    ''' way as BottomRight.
    ''' </summary>
    Public Enum TablePositionType
        Undefined
        BottomLeft
        TopLeft
        TopRight
        BottomRight
    End Enum


    ''' <summary>
    ''' HideHeader leaves the header out of both DrawTable and Height; HeaderTop and HeaderBottom,
    ''' together with the reference corner, decide whether the header is drawn before or after the
    ''' rows.
    ''' </summary>
    Public Enum HeaderDisplayType
        HideHeader
        HeaderTop
        HeaderBottom
    End Enum


#Region "variables"
    ''' <summary>
    ''' Every box of the table is added on this layer, and ClearTable deletes boxes by matching this
    ''' name, so two tables sharing a layer name clear each other's boxes.
    ''' </summary>
    Private _LayerName As String = "TableLayer"
    ''' <summary>
    ''' Kept equal to _Headers.Count by the ColumnCount setter.
    ''' </summary>
    Private _columnCount As Integer


    Private _Headers As New List(Of HeaderInfo)
    ''' <summary>
    ''' Each row holds one RowCell per column as counted when the row was added; the list is emptied
    ''' whenever ColumnCount changes.
    ''' </summary>
    Private _Rows As New List(Of RowInfo)


    ''' <summary>
    ''' Reference point in sheet coordinates; which corner of the table it is depends on
    ''' _ReferencePointPosition.
    ''' </summary>
    Private _StartX As Double
    Private _StartY As Double

    'top left, bottom left, top right, bottom right
    Private _ReferencePointPosition As TablePositionType

    Private _UseSecondaryHeader As Boolean


    Private _HeaderDisplay As HeaderDisplayType

    ''' <summary>
    ''' Height of the primary header band. DrawTable moves past the header by RowHeight rather than
    ''' by this value, so rows start right after the header only when the two are equal.
    ''' </summary>
    Private _HeaderHeight As Double = 0.0035
    ''' <summary>
    ''' Extra band next to the primary header when UseSecondaryHeader is set; it is added both to
    ''' Height and to DrawTable's position step.
    ''' </summary>
    Private _SecondHeaderHeight As Double = 0.0025

    'is a percentage for the Text Height: Only available if _SecondHeaderHeight is used
    Private _SecondTextScale As Double

    ''' <summary>
    ''' Table-wide row height: AddRow copies it into each new row, and InitTableDraw uses it as the
    ''' vertical step.
    ''' </summary>
    Private _RowHeight As Double = 0.0035

    ''' <summary>
    ''' Copied into new headers by the ColumnCount setter; changing it later does not touch headers
    ''' that already exist.
    ''' </summary>
    Private _DefaultHorizontalAlignment As TextHorizontalAlignmentConstants = TextHorizontalAlignmentConstants.seTextHorizontalAlignmentLeft

    'For all Texts
    Private _Padding As Double
    Private _Font As String
    ''' <summary>
    ''' Text size for every box; TextBox2Languages multiplies it by SecondTextScale for the
    ''' secondary line and TextHalbe halves it.
    ''' </summary>
    Private _FontSize As Double
    Private _FontColor As String


    ''' <summary>
    ''' Border width used for every framed box: TextNormal, TextHalbe and the frame box in
    ''' TextBox2Languages.
    ''' </summary>
    Private _LineWidth As Double
    Private _LineColor As String

#End Region

    ''' <summary>
    ''' Starts with the header on top, no secondary header and one column; moving ColumnCount from 0
    ''' to 1 creates a single header named Header1 that is 0.010 wide.
    ''' </summary>
    Public Sub New()
        HeaderDisplay = HeaderDisplayType.HeaderTop
        UseSecondaryHeader = False
        ColumnCount = 1
    End Sub

#Region "Properties"
    ''' <summary>
    ''' The X-Coordinate of the ReferencePoint of the table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartX() As Double
        Get
            Return _StartX
        End Get
        Set(ByVal value As Double)
            _StartX = value
        End Set
    End Property

    ''' <summary>
    ''' The Y-Coordinate of the ReferencePoint of the table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartY() As Double
        Get
            Return _StartY
        End Get
        Set(ByVal value As Double)
            _StartY = value
        End Set
    End Property

    ''' <summary>
    ''' The ReferencePoint is like: TopLeft, TopRight, ...
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReferencePointPosition() As TablePositionType
        Get
            Return _ReferencePointPosition
        End Get
        Set(ByVal value As TablePositionType)
            _ReferencePointPosition = value
        End Set
    End Property

    ''' <summary>
    ''' the width of the table based on the headers (ColumNames)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Width() As Double
        Get
            ' Sums only the shown columns, matching the drawing loops, which skip hidden headers
            ' without leaving a gap. Example: three default headers of 0.010 with the middle one
            ' hidden give 0.020.
            Dim CalcWidth As Double = 0
            For Each header In _Headers
                If header.Show = True Then
                    CalcWidth = CalcWidth + header.Width
                End If
            Next

            Return CalcWidth
        End Get
    End Property

    ''' <summary>
    ''' This uses the values: Row.Height
    ''' 
    ''' </summary>
    ''' <value>Provide the count of the added Rows</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Height(ByVal RowCount As Integer) As Double
        Get
            ' Uses the table's RowHeight, not each row's own Height, and takes the row count from
            ' the caller, so a table can be sized before rows exist. Example with defaults and
            ' three rows: 0.0035 for the header plus 3 × 0.0035 = 0.014; a secondary header adds
            ' 0.0025, giving 0.0165.
            Dim CalcHeight As Double = 0

            If HeaderDisplay <> HeaderDisplayType.HideHeader Then
                'Die HeaderHöhe wird nur bei existierendem Header benötigt
                CalcHeight = CalcHeight + HeaderHeight
                If UseSecondaryHeader Then
                    CalcHeight = CalcHeight + SecondHeaderHeight
                End If
            End If

            'erst anschließend kann die Reihe der Zeilen inkludiert werden

            CalcHeight = CalcHeight + RowCount * RowHeight

            Return CalcHeight

        End Get
    End Property

    Public Property ColumnCount() As Integer
        Get
            Return _columnCount
        End Get
        Set(ByVal value As Integer)
            'this should clean the RowCellSize or delete the attached RowCells
            If value <> _columnCount Then
                ' Rows are discarded on any change because their cell lists were sized to the old
                ' column count, and ZeichneDatenZeile pairs cells with headers by position.
                ' Assigning the current value keeps everything.
                _Rows.Clear()
                If value < _columnCount Then
                    ' Shrinking removes headers from the end, so the remaining headers keep their
                    ' Index values.
                    Do While _columnCount > value
                        _columnCount = _columnCount - 1
                        _Headers.RemoveAt(_columnCount)
                    Loop
                Else
                    Do While _columnCount < value
                        _columnCount = _columnCount + 1

                        ' Growing appends headers whose Index equals their list position. Example:
                        ' going from 1 to 3 adds Header2 (Index 1) and Header3 (Index 2), each
                        ' 0.010 wide and shown.
                        Dim header As New HeaderInfo(_columnCount - 1) 'HeaderIndex
                        header.Text = "Header" & _columnCount
                        header.TextHAlign = DefaultHorizontalAlignment
                        header.SecondText = ""
                        header.SecondTextHAlign = DefaultHorizontalAlignment
                        header.Width = 0.010
                        header.Show = True
                        _Headers.Add(header)

                    Loop
                End If
            End If
        End Set
    End Property

    'do not set it, you should add a proper header infoinstead
    Public ReadOnly Property Headers() As List(Of HeaderInfo)
        Get
            ' Returns the live list, so callers edit header text, width and visibility in place;
            ' _columnCount does not follow items added or removed here, and the drawing loops for
            ' the header run up to ColumnCount.
            Return _Headers
        End Get
    End Property

    Public ReadOnly Property HeaderTexts() As List(Of String)
        Get
            ' Builds a new list of the primary texts in column order, hidden columns included.
            Dim CalcHeaders As New List(Of String)
            For Each header In Headers
                CalcHeaders.Add(header.Text)
            Next

            Return CalcHeaders
        End Get
    End Property


    ''' <summary>
    ''' Decides if the table is having a Secondary Header
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UseSecondaryHeader() As Boolean
        Get
            Return _UseSecondaryHeader
        End Get
        Set(ByVal value As Boolean)
            _UseSecondaryHeader = value
        End Set
    End Property

    ''' <summary>
    ''' So it can be on the bottom or the top of the table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HeaderDisplay() As HeaderDisplayType
        Get
            Return _HeaderDisplay
        End Get
        Set(ByVal value As HeaderDisplayType)
            _HeaderDisplay = value
        End Set
    End Property


    Public Property HeaderHeight() As Double
        Get
            Return _HeaderHeight
        End Get
        Set(ByVal value As Double)
            _HeaderHeight = value
        End Set
    End Property


    Public Property SecondHeaderHeight() As Double
        Get
            Return _SecondHeaderHeight
        End Get
        Set(ByVal value As Double)
            _SecondHeaderHeight = value
        End Set
    End Property


    ''' <summary>
    ''' This property is used for the second Header textStyle 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SecondTextScale() As Double
        Get
            Return _SecondTextScale
        End Get
        Set(ByVal value As Double)
            _SecondTextScale = value
        End Set
    End Property

    Public Property RowHeight() As Double
        Get
            Return _RowHeight
        End Get
        Set(ByVal value As Double)
            _RowHeight = value
        End Set
    End Property


    ''' <summary>
    ''' Default value is seTextHorizontalAlignmentLeft
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DefaultHorizontalAlignment() As TextHorizontalAlignmentConstants
        Get
            Return _DefaultHorizontalAlignment
        End Get
        Set(ByVal value As TextHorizontalAlignmentConstants)
            _DefaultHorizontalAlignment = value
        End Set
    End Property
#Region "table text properties"

    Public Property Padding() As Double
        Get
            Return _Padding
        End Get
        Set(ByVal value As Double)
            _Padding = value
        End Set
    End Property


    Public Property Font() As String
        Get
            Return _Font
        End Get
        Set(ByVal value As String)
            _Font = value
        End Set
    End Property

    Public Property FontSize() As Double
        Get
            Return _FontSize
        End Get
        Set(ByVal value As Double)
            _FontSize = value
        End Set
    End Property


    Public Property FontColor() As String
        Get
            Return _FontColor
        End Get
        Set(ByVal value As String)
            _FontColor = value
        End Set
    End Property

#End Region

#Region "table line properties"

    Public Property LineWidth() As Double
        Get
            Return _LineWidth
        End Get
        Set(ByVal value As Double)
            _LineWidth = value
        End Set
    End Property

    Public Property LineColor() As String
        Get
            Return _LineColor
        End Get
        Set(ByVal value As String)
            _LineColor = value
        End Set
    End Property

#End Region

    Public ReadOnly Property Rows() As List(Of RowInfo)
        Get
            Return _Rows
        End Get
    End Property



    Public Property LayerName() As String
        Get
            Return _LayerName
        End Get
        Set(ByVal value As String)
            _LayerName = value
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Returns True only when the sheet has a layer named LayerName that is not empty. A missing
    ''' sheet, a missing layer or any exception during the lookup gives False.
    ''' </summary>
    Public Function IsTableOnSheet(ByVal ThisSheet As SolidEdgeDraft_VALRETIA.Sheet) As Boolean
        Dim LayerFound As Boolean
        Dim mLayerTable As Layer = Nothing
        Dim mSELayer As New SELayer

        If ThisSheet Is Nothing Then
            Return False
        End If

        Try
            mLayerTable = mSELayer.GetLayerByName(ThisSheet, _LayerName)
            If mLayerTable IsNot Nothing Then
                LayerFound = Not mLayerTable.IsEmpty
            Else
                LayerFound = False
            End If

        Catch mException As Exception
            'do nothing

        Finally
            ' The layer reference is released here whether or not the lookup succeeded.
            mSELayer = Nothing
            ReleaseCOM(mLayerTable)
        End Try

        Return LayerFound

    End Function


    ''' <summary>
    ''' Empties the rows but keeps the headers; the next AddRow numbers its row from 0 again.
    ''' </summary>
    Public Sub ClearRows()
        _Rows.Clear()
    End Sub

    ''' <summary>
    ''' Index is the row count before the add, so rows are numbered 0, 1, 2 in order of creation.
    ''' </summary>
    Public Function AddRow() As RowInfo
        Dim mRowInfo As New RowInfo(_Rows.Count)

        For i = 0 To ColumnCount - 1

            ' One cell per current column, taking that column's header alignment as it is now;
            ' later header changes do not reach existing cells.
            mRowInfo.RowCells.Add(New RowCell)
            mRowInfo.RowCells(i).TextHAlign = Headers.Item(i).TextHAlign

        Next

        ' Stored per row and used as the box height when drawing, while the vertical step between
        ' rows comes from the table's RowHeight.
        mRowInfo.Height = RowHeight

        _Rows.Add(mRowInfo)

        Return mRowInfo
    End Function

    ''' <summary>
    ''' Hides the table layer, deletes its text boxes and then the layer itself. A failure in these
    ''' steps is swallowed, leaving whatever was already removed, and nothing happens when the sheet
    ''' has no layer of that name.
    ''' </summary>
    Public Sub DeleteTable(ByRef ThisSheet As SolidEdgeDraft_VALRETIA.Sheet)
        If ThisSheet Is Nothing Then
            Exit Sub
        End If

        Dim mSELayer As New SELayer
        Dim mSETextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes = ThisSheet.TextBoxes
        Dim mLayerTable As Layer = mSELayer.GetLayerByName(ThisSheet, _LayerName)
        If mLayerTable IsNot Nothing Then
            Try
                mLayerTable.Show = False
                ClearTable(mSETextBoxes, mLayerTable)
                mLayerTable.Delete()

            Catch
                'Layer konnte nicht gelöscht werden
            End Try
        Else
            'Tabelle hat nicht existiert
        End If

        ReleaseCOM(mLayerTable)
        mLayerTable = Nothing
        ' Both references are released even when the layer was not found.
        ReleaseCOM(mSETextBoxes)

    End Sub


    ''' <summary>
    ''' Always redraws from scratch: the boxes already on the table layer are deleted before the
    ''' header and rows are placed again.
    ''' </summary>
    Public Sub DrawTable(ByRef ThisSheet As SolidEdgeDraft_VALRETIA.Sheet)
        If ThisSheet Is Nothing Then
            Exit Sub
        End If

        Dim mBottomUp As Boolean = False


        'Ebene für die Tabelle angeben, falls sie noch nicht existiert
        Dim mSELayer As New SELayer
        ' Makes the table layer active so that the boxes added below land on it; RestoreOldLayer
        ' at the end switches back.
        mSELayer.SwitchToLayer(ThisSheet, _LayerName, False)

        Dim mLayerNameOld As String = mSELayer.OriginalLayerName

        Dim oTextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes = ThisSheet.TextBoxes

        'löschen aller Einträge der Tabelle
        Dim mLayerTable As SolidEdgeFramework_VALRETIA.Layer = mSELayer.GetActiveLayer(ThisSheet)
        ' GetActiveLayer returns the layer just switched to, so ClearTable removes only earlier
        ' boxes of this table.
        ClearTable(oTextBoxes, mLayerTable)
        ReleaseCOM(mLayerTable)


        Dim mTableXpos As Double = StartX
        Dim mTableYpos As Double = StartY
        Dim TablePositiveXDirection As Boolean
        Dim YDelta As Double

        ' Turns StartX/StartY into the lower edge of the first band and sets the X direction and
        ' the signed vertical step.
        InitTableDraw(mTableXpos, mTableYpos, TablePositiveXDirection, YDelta)


        ' VB evaluates And before Or, so this reads as (HeaderTop with a top corner) Or
        ' (HeaderBottom with a bottom corner): the header is drawn first when it lies on the
        ' reference side. HideHeader and Undefined never match here.
        If HeaderDisplay = HeaderDisplayType.HeaderTop And (ReferencePointPosition = TablePositionType.TopLeft Or ReferencePointPosition = TablePositionType.TopRight) Or HeaderDisplay = HeaderDisplayType.HeaderBottom And (ReferencePointPosition = TablePositionType.BottomLeft Or ReferencePointPosition = TablePositionType.BottomRight) Then
            ZeichneKopfzeile(mTableXpos, mTableYpos, TablePositiveXDirection, oTextBoxes)

            ' The step past the header is YDelta, which is ±RowHeight, and the secondary band adds
            ' SecondHeaderHeight in the same direction. Example: TopLeft, StartY 0.1, defaults
            ' with a secondary header put the header at 0.0965, and rows start at 0.0965 − 0.0035
            ' − 0.0025 = 0.0905.
            mTableYpos = mTableYpos + YDelta


            If UseSecondaryHeader Then
                mTableYpos = mTableYpos + System.Math.Sign(YDelta) * SecondHeaderHeight
            End If

        Else
            ' The header lies on the far side from the reference corner, so the rows are drawn
            ' first and the header follows where they end.
            mBottomUp = True
        End If

        ' Rows are drawn in list order, each one YDelta further from the reference corner than the
        ' one before.
        For Each Row In _Rows
            ZeichneDatenZeile(Row, mTableXpos, mTableYpos, TablePositiveXDirection, oTextBoxes)
            mTableYpos = mTableYpos + YDelta
        Next

        ' Reached after the last row, so mTableYpos already lies beyond it; with HideHeader no
        ' header is drawn at all.
        If mBottomUp And HeaderDisplay <> HeaderDisplayType.HideHeader Then
            ZeichneKopfzeile(mTableXpos, mTableYpos, TablePositiveXDirection, oTextBoxes)
        End If

        ' Switches back to the layer that was active before DrawTable, then releases the sheet's
        ' TextBoxes reference.
        mSELayer.RestoreOldLayer(ThisSheet)

        ReleaseCOM(oTextBoxes)
    End Sub

#Region "TableDesign"

    ''' <summary>
    ''' Adjusts yStart only for top corners: boxes are added from their lower edge upward, so a top
    ''' reference must move down one RowHeight to become the first band's lower edge. Example:
    ''' TopLeft with StartY 0.1 and RowHeight 0.0035 gives yStart 0.0965 and YDelta −0.0035.
    ''' XDirection False means xStart is the table's right edge.
    ''' </summary>
    Private Sub InitTableDraw(ByRef xStart As Double, ByRef yStart As Double, ByRef XDirection As Boolean, ByRef YDelta As Double)
        'This function computes the start point and the directions for drawing
        Select Case ReferencePointPosition
            Case TablePositionType.BottomLeft
                'YOrigin ist der Startwert
                'die Figur wird in positiver Richtung aufgezeichnet
                XDirection = True

                YDelta = RowHeight

            Case TablePositionType.TopLeft
                'YOrigin ist der EndWert
                'Die figur wird in negativer Richtung gezeichnet

                XDirection = True

                YDelta = RowHeight * -1

                yStart -= RowHeight

            Case TablePositionType.TopRight
                XDirection = False

                YDelta = RowHeight * -1

                yStart -= RowHeight

            ' Undefined shares the BottomRight case: the right edge is at StartX and rows grow
            ' upward.
            Case TablePositionType.Undefined, TablePositionType.BottomRight
                XDirection = False

                YDelta = RowHeight
        End Select

    End Sub

    ''' <summary>
    ''' Places one header box per shown column in a band whose lower edge is YPos. Header text is
    ''' always left-aligned here, whatever TextHAlign the header holds.
    ''' </summary>
    Private Sub ZeichneKopfzeile(ByVal XPos As Double, ByVal YPos As Double, ByVal XPositiveDirection As Boolean, ByRef oTextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes)

        Dim mRunX As Double = XPos
        Dim mRunY As Double = YPos

        'wenn in Positiver Richtung gezeichnet wird, ist XPos der Startwert, andernfalls ist er der EndWert
        'deshalb muß die Zeichenrichtung gelesen werden und in positiver oder negativer richtung gezeichnet werden
        'das Rechteck hat eine Headerhöhe und eine SecondHeaderHeight und eine Breite

        If XPositiveDirection Then
            'in positiver richtung
            For index = 0 To ColumnCount - 1
                If Headers.Item(index).Show Then

                    If UseSecondaryHeader Then
                        TextBox2Languages(oTextBoxes, mRunX, mRunY, Headers.Item(index).Text, Headers.Item(index).SecondText, Headers.Item(index).Width, HeaderHeight, SecondHeaderHeight, TextHorizontalAlignmentConstants.seTextHorizontalAlignmentLeft)
                    Else
                        TextNormal(oTextBoxes, mRunX, mRunY, Headers.Item(index).Text, Headers.Item(index).Width, HeaderHeight, TextHorizontalAlignmentConstants.seTextHorizontalAlignmentLeft)
                    End If

                    ' Only shown columns advance the run, so hidden columns take no space.
                    mRunX = mRunX + Headers.Item(index).Width

                End If
            Next
        Else
            'in negativer richtung
            For index = ColumnCount - 1 To 0 Step -1
                If Headers.Item(index).Show Then
                    ' Going right to left, the width is subtracted before drawing so that mRunX is
                    ' the column's left edge, and the columns still read left to right. Example: a
                    ' right edge of 0.2 with three 0.010 columns places columns 2, 1 and 0 at
                    ' 0.19, 0.18 and 0.17.
                    mRunX = mRunX - Headers.Item(index).Width

                    If UseSecondaryHeader Then
                        TextBox2Languages(oTextBoxes, mRunX, mRunY, Headers.Item(index).Text, Headers.Item(index).SecondText, Headers.Item(index).Width, HeaderHeight, SecondHeaderHeight, TextHorizontalAlignmentConstants.seTextHorizontalAlignmentLeft)
                    Else
                        TextNormal(oTextBoxes, mRunX, mRunY, Headers.Item(index).Text, Headers.Item(index).Width, HeaderHeight, TextHorizontalAlignmentConstants.seTextHorizontalAlignmentLeft)
                    End If

                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Loops over the row's own cells but takes each width and visibility from the header at the
    ''' same index, so a row must not hold more cells than there are headers. Each box is Row.Height
    ''' tall and uses the cell's own alignment.
    ''' </summary>
    Private Sub ZeichneDatenZeile(ByVal Row As RowInfo, ByVal XPos As Double, ByVal YPos As Double, ByVal XPositiveDirection As Boolean, ByRef oTextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes)

        Dim mRunX As Double = XPos
        Dim mRunY As Double = YPos

        'das Rechteck hat eine RowHeight und eine Breite

        If XPositiveDirection Then
            'in positiver richtung
            For index = 0 To Row.RowCells.Count - 1
                If Headers.Item(index).Show Then

                    ' IsHalf cells go through TextHalbe, which uses half the font size in a box of
                    ' the normal size.
                    If Row.RowCells.Item(index).IsHalf = True Then
                        'mache ein halbiertes Rechteck
                        TextHalbe(oTextBoxes, mRunX, mRunY, Row.RowCells.Item(index).Text, Headers.Item(index).Width, Row.Height, Row.RowCells.Item(index).TextHAlign)
                    Else
                        'mache normales Rechteck
                        TextNormal(oTextBoxes, mRunX, mRunY, Row.RowCells.Item(index).Text, Headers.Item(index).Width, Row.Height, Row.RowCells.Item(index).TextHAlign)
                    End If

                    mRunX = mRunX + Headers.Item(index).Width
                End If
            Next

        Else
            'in negativer richtung
            For index = Row.RowCells.Count - 1 To 0 Step -1
                If Headers.Item(index).Show Then

                    ' As in the header, the width is subtracted first so that the box starts at
                    ' the column's left edge.
                    mRunX = mRunX - Headers.Item(index).Width

                    If Row.RowCells.Item(index).IsHalf = True Then
                        'mache halbes Rechteck
                        TextHalbe(oTextBoxes, mRunX, mRunY, Row.RowCells.Item(index).Text, Headers.Item(index).Width, Row.Height, Row.RowCells.Item(index).TextHAlign)
                    Else
                        'mache normales Rechteck
                        TextNormal(oTextBoxes, mRunX, mRunY, Row.RowCells.Item(index).Text, Headers.Item(index).Width, Row.Height, Row.RowCells.Item(index).TextHAlign)
                    End If
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Deletes every text box on the sheet whose Layer equals the table layer's name, and hides the
    ''' layer first. Does nothing when the layer is missing or empty.
    ''' </summary>
    Private Sub ClearTable(ByRef oTextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes, ByRef TableLayer As SolidEdgeFramework_VALRETIA.Layer)
        If TableLayer Is Nothing Then
            Exit Sub
        End If
        If TableLayer.IsEmpty = False Then
            TableLayer.Show = False
            Dim index As Integer
            Dim LayerName As String = TableLayer.Name

            ' TextBoxes is 1-based, and deleting an item shifts the later ones down, so the loop
            ' runs from the end to keep the remaining indices valid.
            For index = oTextBoxes.Count To 1 Step -1
                If oTextBoxes.Item(index).Layer = LayerName Then
                    oTextBoxes.Item(index).Delete()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds one framed box whose corners are inset by Padding, with BorderOffset set to the same
    ''' Padding. Example: X 0.05, width 0.010 and Padding 0.0005 give corners at x 0.0505 and
    ''' 0.0595. Height is applied after the text settings. Any exception is swallowed, so a failed
    ''' cell is left out while drawing goes on.
    ''' </summary>
    Private Sub TextNormal(ByRef oTextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes, ByVal X As Double, ByVal Y As Double, ByVal Text As String, ByVal Width As Double, ByVal Height As Double, ByVal HAlign As TextHorizontalAlignmentConstants)
        Dim mOneTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim mOneTextEdit As SolidEdgeFrameworkSupport_VALRETIA.TextEdit = Nothing
        Try
            mOneTextBox = oTextBoxes.AddByTwoPoints(X + Padding, Y + Padding, 0, X + Width - Padding, Y + Height - Padding, 0)

            mOneTextEdit = mOneTextBox.Edit

            mOneTextBox.Text = Text
            mOneTextBox.BorderLineStyle = "Continuous"
            mOneTextBox.BorderLineWidth = LineWidth
            mOneTextBox.BorderType = TextBorderTypeConstants.seTextBorderRectangle
            mOneTextBox.BorderOffset = Padding

            mOneTextEdit.TextSize = FontSize
            mOneTextEdit.Font = Font
            mOneTextEdit.HorizontalAlignment = HAlign
            mOneTextBox.Height = Height
        Catch ex As Exception
        Finally
            ReleaseCOM(mOneTextEdit)
            ReleaseCOM(mOneTextBox)
        End Try


    End Sub

    ''' <summary>
    ''' Draws a two-line header cell as three boxes: two borderless text boxes stacked within the
    ''' column width, and a third spanning both that carries only the rectangular border. The
    ''' primary text always gets a band of Height1 at full font size, and the secondary text gets
    ''' Height2 at FontSize × SecondTextScale. The branches below only change which band lies on
    ''' top.
    ''' </summary>
    Private Sub TextBox2Languages(ByRef oTextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes, ByVal X As Double, ByVal Y As Double, ByVal Text1 As String, ByVal Text2 As String, ByVal Width As Double, ByVal Height1 As Double, ByVal Height2 As Double, ByVal HAlign As TextHorizontalAlignmentConstants)

        'upper Text
        Dim mOneTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim mSecTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim mOneTextEdit As SolidEdgeFrameworkSupport_VALRETIA.TextEdit = Nothing
        Dim mSecTextEdit As SolidEdgeFrameworkSupport_VALRETIA.TextEdit = Nothing
        Dim mFrameTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing

        Dim mOneText As String = Text1
        Dim mSecText As String = Text2

        ' Texts and scales are swapped together below, so the primary text keeps scale 1 and the
        ' secondary keeps SecondTextScale in every layout.
        Dim mOneTextScale As Double = 1
        Dim mSecTextScale As Double = _SecondTextScale


        'Use New Layout
        Dim mXMin As Double = X + _Padding
        Dim mXMax As Double = X + Width - Padding

        ' Default layout for a top corner with the header on top: the primary band runs from Y up
        ' to Y + Height1 and the secondary from Y down to Y − Height2, with the outer edges inset
        ' by Padding. Example: Y 0.0965, heights 0.0035 and 0.0025 and Padding 0 give 0.0965–0.1
        ' and 0.094–0.0965.
        Dim mYminO As Double = Y + Height1 - Padding 'a little up

        Dim mYMin As Double = Y
        Dim mYMinS As Double = mYMin - Height2 + Padding


        'IsHighToLow 
        If Me.ReferencePointPosition = TablePositionType.TopLeft Or Me.ReferencePointPosition = TablePositionType.TopRight Then
            'like x-Achse
            'first Text is on top
            If Me.HeaderDisplay <> HeaderDisplayType.HeaderTop Then
                ' Top corner with the header at the bottom: the band from Y − Height2 to Y +
                ' Height1 is split with the secondary text on top, next to the rows above it, and
                ' the primary text below.
                mYMin = Y + (Height1 - Height2)
                mYMinS = mYMin - Height1 + Padding
                mOneText = Text2
                mSecText = Text1
                mSecTextScale = 1
                mOneTextScale = Me.SecondTextScale
            End If
        Else
            'revers x-Achse
            If Me.HeaderDisplay = HeaderDisplayType.HeaderTop Then
                'first Text is on bottom
                mYminO = Y + Padding
                ' Bottom corner with the header on top, drawn after the rows: the secondary band
                ' from Y to Y + Height2 sits next to the rows below, with the primary band above
                ' it.
                mYMin = Y + Height2
                mYMinS = mYMin + Height1 - Padding
                mOneText = Text2
                mSecText = Text1
                mSecTextScale = 1
                mOneTextScale = Me.SecondTextScale
            Else
                'nothing changes
                mYminO = Y + Padding
                ' Bottom corner with the header at the bottom: the primary band runs from Y to Y +
                ' Height1 and the secondary lies above it, toward the rows. In every layout the
                ' secondary line sits between the primary line and the rows.
                mYMin = Y + Height1
                mYMinS = mYMin + Height2 - Padding
            End If
        End If

        ' Any exception ends this cell without a message; all five references are released in
        ' Finally.
        Try
            mOneTextBox = oTextBoxes.AddByTwoPoints(mXMin, mYminO, 0, mXMax, mYMin, 0)

            mOneTextEdit = mOneTextBox.Edit
            mOneTextBox.Text = mOneText

            mOneTextEdit.TextSize = Me.FontSize * mOneTextScale
            mOneTextEdit.Font = Me.Font
            mOneTextEdit.HorizontalAlignment = HAlign


            mSecTextBox = oTextBoxes.AddByTwoPoints(mXMin, mYMin, 0, mXMax, mYMinS, 0)

            mSecTextBox.Text = mSecText

            mSecTextEdit = mSecTextBox.Edit
            mSecTextEdit.TextSize = Me.FontSize * mSecTextScale
            mSecTextEdit.Font = Me.Font

            mSecTextEdit.HorizontalAlignment = HAlign

            ' The frame box spans both bands and has no text; it alone draws the cell border.
            mFrameTextBox = oTextBoxes.AddByTwoPoints(mXMin, mYminO, 0, mXMax, mYMinS, 0)
            mFrameTextBox.BorderLineStyle = "Continuous"
            mFrameTextBox.BorderLineWidth = Me.LineWidth
            mFrameTextBox.BorderType = TextBorderTypeConstants.seTextBorderRectangle
            mFrameTextBox.BorderOffset = Me.Padding

        Catch ex As Exception

        Finally
            ReleaseCOM(mOneTextEdit)
            ReleaseCOM(mOneTextBox)
            ReleaseCOM(mSecTextEdit)
            ReleaseCOM(mSecTextBox)
            ReleaseCOM(mFrameTextBox)
        End Try


    End Sub

    ''' <summary>
    ''' Builds the same box as TextNormal but with text at half of FontSize, so 0.0025 becomes
    ''' 0.00125. Exceptions are swallowed the same way.
    ''' </summary>
    Private Sub TextHalbe(ByVal SETextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes, ByVal X As Double, ByVal Y As Double, ByVal Text As String, ByVal Width As Double, ByVal Height As Double, ByVal HAlign As TextHorizontalAlignmentConstants)

        Dim mOneTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim mOneTextEdit As SolidEdgeFrameworkSupport_VALRETIA.TextEdit = Nothing

        Try
            mOneTextBox = SETextBoxes.AddByTwoPoints(X + Padding, Y + Padding, 0, X + Width - Padding, Y + Height - Padding, 0)
            mOneTextEdit = mOneTextBox.Edit

            mOneTextBox.Text = Text

            mOneTextBox.BorderLineStyle = "Continuous"
            mOneTextBox.BorderLineWidth = LineWidth
            mOneTextBox.BorderType = TextBorderTypeConstants.seTextBorderRectangle

            mOneTextBox.Edit.TextSize = FontSize / 2
            mOneTextBox.BorderOffset = Padding

            mOneTextBox.Edit.Font = Font
            mOneTextBox.Edit.HorizontalAlignment = HAlign
            mOneTextBox.Height = Height

        Catch ex As Exception
        Finally
            ReleaseCOM(mOneTextEdit)
            ReleaseCOM(mOneTextBox)
        End Try


    End Sub

#End Region

#Region "GeneralComponents"
    ''' <summary>
    ''' Describes one column: its texts, alignments, width and visibility. Index is set once from
    ''' the list position at creation, while the drawing code pairs headers and cells by list
    ''' position only.
    ''' </summary>
    Friend Class HeaderInfo
        Public Sub New(ByVal i As Integer)
            _index = i
        End Sub


        Private _index As Integer

        Public ReadOnly Property Index() As Integer
            Get
                Return _index
            End Get
        End Property

        Private _Text As String

        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property


        Private _TextHAlign As TextHorizontalAlignmentConstants

        Public Property TextHAlign() As TextHorizontalAlignmentConstants
            Get
                Return _TextHAlign
            End Get
            Set(ByVal value As TextHorizontalAlignmentConstants)
                _TextHAlign = value
            End Set
        End Property


        Private _SecondText As String

        Public Property SecondText() As String
            Get
                Return _SecondText
            End Get
            Set(ByVal value As String)
                _SecondText = value
            End Set
        End Property


        Private _SecondTextHAlign As TextHorizontalAlignmentConstants

        Public Property SecondTextHAlign() As TextHorizontalAlignmentConstants
            Get
                Return _SecondTextHAlign
            End Get
            Set(ByVal value As TextHorizontalAlignmentConstants)
                _SecondTextHAlign = value
            End Set
        End Property

        Private _Width As Double

        Public Property Width() As Double
            Get
                Return _Width
            End Get
            Set(ByVal value As Double)
                _Width = value
            End Set
        End Property


        Private _Show As Boolean

        ''' <summary>
        ''' False removes the column from Width and from both drawing loops, including its data
        ''' cells.
        ''' </summary>
        Public Property Show() As Boolean
            Get
                Return _Show
            End Get
            Set(ByVal value As Boolean)
                _Show = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the primary text as the display string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _Text
        End Function
    End Class

    ''' <summary>
    ''' One table row; Index is the row count at the moment AddRow created it.
    ''' </summary>
    Friend Class RowInfo
        Public Sub New(ByVal i As Integer)
            _index = i
            RowCells = New List(Of RowCell)
        End Sub


        Private _index As Integer

        Public ReadOnly Property Index() As Integer
            Get
                Return _index
            End Get
        End Property


        Private _RowCells As List(Of RowCell)

        ''' <summary>
        ''' When drawing, this list must not hold more cells than Headers has items, since each cell
        ''' is paired with the header at its index.
        ''' </summary>
        Public Property RowCells() As List(Of RowCell)
            Get
                Return _RowCells
            End Get
            Set(ByVal value As List(Of RowCell))
                _RowCells = value
            End Set
        End Property

        Private _Height As Double

        ''' <summary>
        ''' Box height used for every cell of this row; the vertical step while drawing still comes
        ''' from the table's RowHeight.
        ''' </summary>
        Public Property Height() As Double
            Get
                Return _Height
            End Get
            Set(ByVal value As Double)
                _Height = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Shows the cell count, as in Cells (3).
            Return "Cells (" & RowCells.Count.ToString & ")"
        End Function
    End Class

    ''' <summary>
    ''' Starts as a full-size, left-aligned cell with no text; AddRow then replaces the alignment
    ''' with its column header's alignment.
    ''' </summary>
    Friend Class RowCell
        Public Sub New()
            _IsHalf = False
            _TextHAlign = TextHorizontalAlignmentConstants.seTextHorizontalAlignmentLeft
        End Sub

        Private _Text As String

        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property

        Private _IsHalf As Boolean

        Public Property IsHalf() As Boolean
            Get
                Return _IsHalf
            End Get
            Set(ByVal value As Boolean)
                _IsHalf = value
            End Set
        End Property

        Private _TextHAlign As TextHorizontalAlignmentConstants

        Public Property TextHAlign() As TextHorizontalAlignmentConstants
            Get
                Return _TextHAlign
            End Get
            Set(ByVal value As TextHorizontalAlignmentConstants)
                _TextHAlign = value
            End Set
        End Property

    End Class


#End Region

End Class
