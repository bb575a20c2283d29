Friend Module AutoDoc
    ''' <summary>
    ''' Finds the start corner of a table of tblWidth x tblHeight inside the drawing frame, at the
    ''' corner chosen in properties. Only x is searched: the table moves sideways past obstacles,
    ''' and y stays on the frame edge. With no visible background the whole sheet is the frame and
    ''' there are no obstacles.
    ''' </summary>
    Public Sub GetAutoDockPosition(
                workSheet As SolidEdgeDraft_VALRETIA.Sheet, properties As TolTableProperties,
                ByRef xStart As Double, ByRef yStart As Double,
                tblHeight As Double, tblWidth As Double)

        Dim Background As SolidEdgeDraft_VALRETIA.Sheet = Nothing
        Dim seSheetSetup As SolidEdgeDraft_VALRETIA.SheetSetup = Nothing

        Dim Lines2D As SolidEdgeFrameworkSupport_VALRETIA.Lines2d = Nothing
        Dim BlockOccurrences As SolidEdgeDraft_VALRETIA.BlockOccurrences = Nothing
        Dim TextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes = Nothing

        Dim DockPosStart As TolTableProperties.TablePosition = properties.SelectPos
        Dim HasBack As Boolean = False

        ' Hold the 1-based index of the group or block that gave the frame. 0 matches no COM item,
        ' so no block is skipped later.
        Dim iGroup As Integer = 0
        Dim iBlock As Integer = 0

        'used to check positions of non-background items
        Dim listRC As New List(Of MyRectangle)
        'if !HasBack then no background
        'is available and limitation of
        'autoplace rectenlge is the worksheet
        Dim DrawingRC As MyRectangle = Nothing
        Dim DockPosRC As MyRectangle

        '
        '   if there is an background, try to find the drawing rectangle
        '   with that get the first selected position
        '

        If workSheet.BackgroundVisible Then
            '
            '   there is a background
            Background = workSheet.Background
            Lines2D = Background.Lines2d
            seSheetSetup = Background.SheetSetup

            ' Lines placed directly on the background are taken as the frame; if they give none,
            ' the whole sheet is the frame as without a background. Otherwise the frame is
            ' searched in groups, then in large blocks.
            If Lines2D.Count = 0 Then

                ToolBase.ReleaseCOM(Lines2D)
                Lines2D = Nothing

                'try for the Group
                Dim Groups As SolidEdgeFrameworkSupport_VALRETIA.Groups = Background.Groups
                Dim Group As SolidEdgeFrameworkSupport_VALRETIA.Group = Nothing
                ' The first group whose lines give all four frame sides wins. Its Lines2D is kept
                ' and later supplies the line obstacles.
                For iGrp As Integer = 1 To Groups.Count
                    Group = Groups.Item(iGrp)
                    Lines2D = Group.Lines2d
                    If Lines2D.Count > 0 Then
                        DrawingRC = GetDrawingRect(Lines2D, seSheetSetup.SheetWidth, seSheetSetup.SheetHeight)
                        HasBack = Not DrawingRC Is Nothing
                        If HasBack Then
                            iGroup = iGrp
                            Exit For
                        End If
                    End If
                    'fixes error after Solid Edge Ver_103
                    'seems like the user holds the main class tables (views) reference to heavily
                    'GetBouningbox seems not to work with Group with only one view inside
                    'so the table views reference count is to high, releases it after usage.
                    ToolBase.ReleaseCOM(Lines2D)
                    Lines2D = Nothing
                    ToolBase.ReleaseCOM(Group)
                Next iGrp
                ' On early exit the matching group is still unreleased here.
                ToolBase.ReleaseCOM(Group)
                ToolBase.ReleaseCOM(Groups)
                If Not HasBack Then
                    'try fpr the clasetable 
                    BlockOccurrences = Background.BlockOccurrences
                    Dim BOcc As SolidEdgeDraft_VALRETIA.BlockOccurrence = Nothing
                    Dim TestMR As MyRectangle
                    ' A block must span at least 80% of the sheet in both directions to be a frame
                    ' candidate. For a 420 x 297 sheet that is at least 336 x 237.6.
                    Dim minSize As Double = 0.8
                    For iBlk As Integer = 1 To BlockOccurrences.Count
                        BOcc = BlockOccurrences.Item(iBlk)
                        TestMR = New MyRectangle(BOcc)
                        If TestMR.Width >= seSheetSetup.SheetWidth * minSize _
                                And TestMR.Height >= seSheetSetup.SheetHeight * minSize Then
                            Lines2D = BOcc.BlockView.Lines2d
                            DrawingRC = GetDrawingRect(Lines2D, seSheetSetup.SheetWidth, seSheetSetup.SheetHeight)
                            HasBack = Not DrawingRC Is Nothing
                            If HasBack Then
                                iBlock = iBlk
                                Exit For
                            Else
                                ToolBase.ReleaseCOM(Lines2D)
                                Lines2D = Nothing
                            End If
                        End If
                        ToolBase.ReleaseCOM(BOcc)
                    Next iBlk
                    ' Released in every case, so a frame taken from a block adds no line obstacles
                    ' below.
                    ToolBase.ReleaseCOM(Lines2D)
                    Lines2D = Nothing
                    ' On early exit the matching block was not released inside the loop.
                    ToolBase.ReleaseCOM(BOcc)
                End If
            Else
                DrawingRC = GetDrawingRect(Lines2D, seSheetSetup.SheetWidth, seSheetSetup.SheetHeight)
                HasBack = Not DrawingRC Is Nothing
            End If
        Else
            HasBack = False
        End If

        If HasBack Then
            '
            '   is a background, get additional items for autoplace
            'First get all ClassTables of background - than textboxes - than separate lines
            '
            ToolBase.ReleaseCOM(BlockOccurrences)
            BlockOccurrences = Background.BlockOccurrences
            ' The frame block is skipped. Its own rectangle would otherwise cover the whole frame
            ' and every position would hit it.
            For iBlk As Integer = 1 To BlockOccurrences.Count
                If iBlk <> iBlock Then
                    Dim BOcc As SolidEdgeDraft_VALRETIA.BlockOccurrence = BlockOccurrences.Item(iBlk)
                    Dim BOccRect As New MyRectangle(BOcc)
                    listRC.Add(BOccRect)
                    ToolBase.ReleaseCOM(BOcc)
                End If
            Next iBlk

            TextBoxes = Background.TextBoxes
            For Each TextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox In TextBoxes
                Dim TBoxRect As New MyRectangle(TextBox)
                listRC.Add(TBoxRect)
                ToolBase.ReleaseCOM(TextBox)
            Next

            '   add the other grphic elements
            If Not Lines2D Is Nothing Then
                ' Every line of the frame source is added, frame sides included.
                For Each Line2D As SolidEdgeFrameworkSupport_VALRETIA.Line2d In Lines2D
                    Dim LineRect As New MyRectangle(Line2D)
                    listRC.Add(LineRect)
                    ToolBase.ReleaseCOM(Line2D)
                Next
            End If
        Else
            ' The worksheet's own setup is used. The frame is then the full sheet from the origin.
            ToolBase.ReleaseCOM(seSheetSetup)
            seSheetSetup = workSheet.SheetSetup
            DrawingRC = New MyRectangle(0, 0, seSheetSetup.SheetWidth, seSheetSetup.SheetHeight)
        End If
        '
        '   drawingRC represents the Drawing working area _
        '       if !HasBack then the Drawing working area equals the worksheet
        '       if HasBack then the drawing working area equals the summary of the _
        '   geometry surrounded rectangle	
        '

        Select Case DockPosStart

            ' Example: frame from (10,10), table 100 x 30 gives the box (10,10)-(110,40). The
            ' offsets are stored from the left and bottom sheet edges.
            Case TolTableProperties.TablePosition.BottomLeft
                'create 'empty' rectangle(Only x0,y0) for get the start position
                DockPosRC = New MyRectangle(DrawingRC.XMin, DrawingRC.YMin,
                             DrawingRC.XMin + tblWidth, DrawingRC.YMin + tblHeight)
                xStart = GetStartPosition(True, DockPosRC, listRC, seSheetSetup.SheetWidth, properties.LineWidth).XMin
                yStart = DockPosRC.YMin
                properties.LeftBWPF = xStart
                properties.BottomLWPF = yStart

            Case TolTableProperties.TablePosition.BottomRight
                'create 'empty' rectangle(Only x1,y0) for get the start position
                DockPosRC = New MyRectangle(DrawingRC.XMax - tblWidth, DrawingRC.YMin,
                             DrawingRC.XMax, DrawingRC.YMin + tblHeight)
                xStart = GetStartPosition(False, DockPosRC, listRC, seSheetSetup.SheetWidth, properties.LineWidth).XMax
                yStart = DockPosRC.YMin
                ' The right offset is measured from the sheet's right edge. For example, a 420
                ' wide sheet with xStart 410 gives 10.
                properties.RightBWPF = seSheetSetup.SheetWidth - xStart
                properties.BottomRWPF = yStart

            Case TolTableProperties.TablePosition.TopLeft
                'create 'empty' rectangle(Only x0,y1) for get the start position
                DockPosRC = New MyRectangle(DrawingRC.XMin, DrawingRC.YMax - tblHeight,
                             DrawingRC.XMin + tblWidth, DrawingRC.YMax)
                xStart = GetStartPosition(True, DockPosRC, listRC, seSheetSetup.SheetWidth, properties.LineWidth).XMin
                ' For top positions yStart is the table's top edge. The top offset is SheetHeight
                ' - yStart, for example 297 - 287 = 10.
                yStart = DockPosRC.YMax
                properties.LeftTWPF = xStart
                properties.TopLWPF = seSheetSetup.SheetHeight - yStart

            Case TolTableProperties.TablePosition.TopRight
                'create 'empty' rectangle(Only x1,y1) for get the start position
                DockPosRC = New MyRectangle(DrawingRC.XMax - tblWidth, DrawingRC.YMax - tblHeight,
                            DrawingRC.XMax, DrawingRC.YMax)
                xStart = GetStartPosition(False, DockPosRC, listRC, seSheetSetup.SheetWidth, properties.LineWidth).XMax
                yStart = DockPosRC.YMax
                properties.RightTWPF = seSheetSetup.SheetWidth - xStart
                properties.TopRWPF = seSheetSetup.SheetHeight - yStart

        End Select

        ' Lines2D may still hold the group's lines kept for the obstacle scan.
        ToolBase.ReleaseCOM(Background)
        ToolBase.ReleaseCOM(seSheetSetup)
        ToolBase.ReleaseCOM(TextBoxes)
        ToolBase.ReleaseCOM(Lines2D)
        ToolBase.ReleaseCOM(BlockOccurrences)
    End Sub

    'returns point for x start position, searches for max width (x0 or x1)
    Private Function GetStartPosition(XIncrement As Boolean, rcCheck As MyRectangle,
                listRC As List(Of MyRectangle), maxWidth As Double, lineWidth As Double) As MyRectangle

        Dim bHit As Boolean = False
        Dim bSearch As Boolean = True
        Dim bLineAdd As Boolean = False
        ' A copy is moved, so rcCheck can be returned unshifted when the search gives up.
        Dim rcResult As New MyRectangle(rcCheck)

        While bSearch
            bHit = False
            ' The scan restarts from the first obstacle after every move, since the moved box can
            ' hit one it already passed.
            For Each obstacle As MyRectangle In listRC
                If obstacle.AreaIntersects(rcResult) Then

                    If XIncrement Then
                        ' Moves right by the overlap measured from the obstacle's right edge plus
                        ' one line width, so XMin lies just right of the obstacle. This repeats
                        ' until nothing is hit.
                        rcResult.Move(obstacle.XMax - rcResult.XMin + lineWidth, 0)
                        If rcResult.XMax > maxWidth Then
                            Return rcCheck
                        End If
                    Else
                        ' Example: XMax 410, obstacle XMin 380, line width 0.5 moves 30.5 left, so
                        ' XMax becomes 379.5, just left of the obstacle.
                        rcResult.Move(-(rcResult.XMax - obstacle.XMin) - lineWidth, 0)
                        ' Past the sheet's left edge the search gives up and returns the unshifted
                        ' corner.
                        If rcResult.XMin < 0 Then
                            Return rcCheck
                        End If
                    End If
                    bHit = True
                    bLineAdd = True
                    Exit For
                End If
            Next
            If Not bHit Then
                Exit While
            End If
        End While
        ' Takes back the line-width gap of the last move. In the example above 379.5 becomes 380,
        ' touching the obstacle.
        If bLineAdd Then
            If XIncrement Then
                rcResult.Move(-lineWidth, 0)
            Else
                rcResult.Move(lineWidth, 0)
            End If
        End If
        Return rcResult
    End Function

    ''' <summary>
    ''' Finds the frame as the innermost long horizontal and vertical lines. Lines must be at least
    ''' 80% of the sheet width or height. Returns Nothing unless all four sides are found.
    ''' </summary>
    Public Function GetDrawingRect(lines As SolidEdgeFrameworkSupport_VALRETIA.Lines2d, width As Double, height As Double) As MyRectangle
        'get line extends for lines with min length of 80% of width or height
        'get enclosed rectangle with that
        Dim minSize As Double = 0.8

        Dim lineTop As List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d) = New List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d)
        Dim lineBottom As List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d) = New List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d)
        Dim lineRight As List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d) = New List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d)
        Dim lineLeft As List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d) = New List(Of SolidEdgeFrameworkSupport_VALRETIA.Line2d)

        Dim angle As Integer
        Dim i As Integer
        Dim x0 As Double, y0 As Double
        Dim line As SolidEdgeFrameworkSupport_VALRETIA.Line2d

        For i = 1 To lines.Count
            line = lines.Item(i)
            ' The absolute angle is rounded to whole degrees, so lines drawn in either direction
            ' match 0/180/360 or 90/270. For example 89.6 degrees counts as 90.
            angle = System.Math.Truncate(System.Math.Round(System.Math.Abs(line.Angle * 180 / Math.PI)))
            line.GetStartPoint(x0, y0)
            Select Case angle

                Case 90, 270
                    'lineare vertical
                    If Not line.Length < height * minSize Then
                        'Length assumed
                        If x0 < width / 2 Then
                            lineLeft.Add(line)
                        Else
                            lineRight.Add(line)
                        End If
                    Else
                        ToolBase.ReleaseCOM(line)
                    End If

                Case 0, 180, 360
                    'lineare horizontal
                    If Not line.Length < width * minSize Then
                        'Length assumed
                        If y0 < height / 2 Then
                            ' lineTop gets horizontal lines starting below half the sheet height.
                            ' lineBottom gets those above it.
                            lineTop.Add(line)
                        Else
                            lineBottom.Add(line)
                        End If
                    Else
                        ToolBase.ReleaseCOM(line)
                    End If

                Case Else
                    ToolBase.ReleaseCOM(line)

            End Select

        Next

        ' Sorted ascending by start y or x. Last of the lower/left lists and First of the
        ' upper/right lists are nearest the middle, so a double-drawn frame yields its inner line.
        lineTop.Sort(AddressOf CompareHorizontalList)
        lineBottom.Sort(AddressOf CompareHorizontalList)
        lineLeft.Sort(AddressOf CompareVerticalList)
        lineRight.Sort(AddressOf CompareVerticalList)

        Dim extReturn As MyRectangle = New MyRectangle()

        If lineTop.Count > 0 Then
            ' AddLine has already read the chosen line's range, so every line in the list, the
            ' chosen one included, can be released.
            extReturn.AddLine(lineTop.Last())

            For Each line2d As SolidEdgeFrameworkSupport_VALRETIA.Line2d In lineTop
                ToolBase.ReleaseCOM(line2d)
            Next
        End If
        If lineBottom.Count > 0 Then
            extReturn.AddLine(lineBottom.First())
            For Each line2d As SolidEdgeFrameworkSupport_VALRETIA.Line2d In lineBottom
                ToolBase.ReleaseCOM(line2d)
            Next
        End If

        If lineLeft.Count > 0 Then
            extReturn.AddLine(lineLeft.Last())
            For Each line2d As SolidEdgeFrameworkSupport_VALRETIA.Line2d In lineLeft
                ToolBase.ReleaseCOM(line2d)
            Next
        End If
        If lineRight.Count > 0 Then
            extReturn.AddLine(lineRight.First())
            For Each line2d As SolidEdgeFrameworkSupport_VALRETIA.Line2d In lineRight
                ToolBase.ReleaseCOM(line2d)
            Next
        End If

        ' Checked after the releases, so every collected line is released even when no frame is
        ' found.
        If 0 = lineTop.Count Or 0 = lineBottom.Count Or 0 = lineLeft.Count Or 0 = lineRight.Count Then
            Return Nothing
        End If
        Return extReturn


    End Function

    ''' <summary>
    ''' Orders by start y only. Equal starts may come out in any order.
    ''' </summary>
    Private Function CompareHorizontalList(ByVal lineA As SolidEdgeFrameworkSupport_VALRETIA.Line2d, ByVal lineB As SolidEdgeFrameworkSupport_VALRETIA.Line2d) As Integer
        Dim xA As Double, yA As Double
        lineA.GetStartPoint(xA, yA)
        Dim xB As Double, yB As Double
        lineB.GetStartPoint(xB, yB)
        Return yA.CompareTo(yB)
    End Function

    Private Function CompareVerticalList(ByVal lineA As SolidEdgeFrameworkSupport_VALRETIA.Line2d, ByVal lineB As SolidEdgeFrameworkSupport_VALRETIA.Line2d) As Integer
        Dim xA As Double, yA As Double
        lineA.GetStartPoint(xA, yA)
        Dim xB As Double, yB As Double
        lineB.GetStartPoint(xB, yB)
        Return xA.CompareTo(xB)
    End Function


End Module
