' Redraws the sheet's surface finish symbols as one named group. It collects the symbols on the
' sheet, reads the old group's position and then deletes that group. It then lays out a new group
' from left to right: the default symbol, "(", the sorted symbols with their placeholder
' expansions and optional commas, and ")". Each element goes through createSymbolAddtoGroup or
' createTextBoxAddtoGroup, which report the element's width so that CreateSymbolGroup can advance
' a shared x position. The distance from the insertion point to the group's lower-left corner is
' stored on the sheet, so a group the user has moved is redrawn where it now sits.
Imports VALRETIA.Framework.Geometry
Imports VALRETIA.Framework.Text
Imports VALRETIA.SolidEdge.Basic

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports VALRETIATool
Imports VALRETIA.SETool.Tool11.VALRETIATool

Imports SolidEdgeConstants_VALRETIA
Imports Point2D = VALRETIA.Framework.Geometry.Point2D

Module ModuleDrawSymbols

    ''' <summary>
    ''' Zeichnet die Oberflächensymbole des aktiven Blatts als Gruppe auf die Seite
    ''' </summary>
    ''' <param name="DefaultSymbol">Symbol, das vor der Klammer gezeichnet wird</param>
    Friend Sub DrawSymbolsOnActiveSheet(ByVal oDraft As DraftDocument, ByVal DefaultSymbol As SurfFinishSymb, ByVal PlaceholderTexts As List(Of String))

        Dim colSymbols As Dictionary(Of String, SurfFinishSymb)
        Dim thisSheet As Sheet
        Dim GroupUtil As SEGroup
        ' OldEntity first holds the offset stored on the sheet and later the new group's
        ' lower-left corner.
        Dim OldEntity As Point2D = Nothing
        Dim StartPos As Point2D
        ' The offset written back to the sheet for the next run.
        Dim NewEntity As Point2D
        Dim PlaceholderSymbols As List(Of SurfFinishSymb)

        ' The group name comes from the global configuration, and SEGroup uses its own default
        ' when that name is empty.
        GroupUtil = New SEGroup(ToolOptions.GlobalConfig.GroupName)

        ' CreateSymbolGroup searches this list by PlaceholderKey to expand each placeholder symbol
        ' it draws.
        PlaceholderSymbols = SurfFinishSymb.GetSymbolsForPlaceholders(PlaceholderTexts)

        With ToolOptions.GlobalConfig

            ' The old group's corner must be read before DeleteGroup removes it. StartPos is
            ' Nothing when no group with the name exists.
            thisSheet = oDraft.ActiveSheet

            ' Symbole holen
            colSymbols = getSymbols(thisSheet, ToolOptions.GlobalConfig)

            ' Position der Gruppe herausfinden
            StartPos = GroupUtil.GetSymbolGroupPosition(thisSheet)

            ' Gruppe löschen
            GroupUtil.DeleteGroup(thisSheet)

            ' With no symbols collected, the old group stays deleted, nothing is drawn and the
            ' stored offset is left unchanged.
            If colSymbols.Count > 0 Then

                oDraft.SelectSet.RemoveAll()

                ' Versatz der Gruppe holen
                OldEntity = ToolOptions.ReadAttributesFromSheet(Of Point2D)(thisSheet, "SymColDefault", "SymbolPosDiff")

                ' A found group gives its lower-left corner, and adding the stored offset turns
                ' that corner back into an insertion point. Example: a corner at x 0.200 and a
                ' stored offset of 0.005 give a start x of 0.205.
                If StartPos IsNot Nothing Then
                    If OldEntity IsNot Nothing Then
                        StartPos.x += OldEntity.x
                        StartPos.y += OldEntity.y
                    End If
                Else
                    ' Without an existing group, the start comes from the paper size alone and no
                    ' stored offset is applied.
                    StartPos = getStartPointFromPaperSize(thisSheet)
                End If

                CreateSymbolGroup(thisSheet, GroupUtil, DefaultSymbol, colSymbols, StartPos, PlaceholderSymbols, .DoCommas, .Gap1, .Gap2)

                OldEntity = GroupUtil.GetSymbolGroupPosition(thisSheet)

                ' Offset is the insertion point minus the new group's corner. Example: a start x
                ' of 0.205 and a corner x of 0.200 store 0.005, which the next run adds to
                ' wherever the corner is then.
                NewEntity = New Point2D
                NewEntity.x = StartPos.x - OldEntity.x
                NewEntity.y = StartPos.y - OldEntity.y

                ' Saved under the same attribute set and name that the read above uses, so both
                ' calls must change together.
                ToolOptions.SaveAttributesToSheet(thisSheet, "SymColDefault", "SymbolPosDiff", NewEntity)

            End If

            ReleaseCOM(thisSheet)
        End With

    End Sub

    ''' <summary>
    ''' Lays the group out to the right of StartPoint. Every helper returns the element's width and,
    ''' for symbols, the reach left of the insertion point (LeftReach). Each step adds width, reach
    ''' and gap so that elements sit a gap apart by their bounding boxes rather than by their
    ''' insertion points. Nothing is drawn if the group can't be created. PlaceholderSymbols is the
    ''' caller's list, so a default entry added here stays in it.
    ''' </summary>
    Private Sub CreateSymbolGroup(ByVal thisSheet As Sheet, ByVal GroupUtil As SEGroup, ByVal DefaultSymbol As SurfFinishSymb, ByVal colSymbols As Dictionary(Of String, SurfFinishSymb), ByVal StartPoint As Point2D, ByVal PlaceholderSymbols As List(Of SurfFinishSymb), ByVal ShowCommas As Boolean, ByVal Gap1 As Double, ByVal Gap2 As Double)

        Dim oNewGroup As Group = Nothing
        Dim Position As Point2D
        Dim SymbolWidth As Double
        Dim LeftReach As Double
        Dim Width As Double
        Dim Symbols As List(Of SurfFinishSymb)
        Dim i As Integer
        Dim k As Integer
        ' Text boxes sit OffsetY above the symbols' insertion line. "=" and "??" are placed 0.003
        ' lower than that.
        Dim OffsetY As Double = 0.01

        Position = New Point2D(StartPoint)

        oNewGroup = GroupUtil.AddGroup(thisSheet)

        If oNewGroup IsNot Nothing Then

            ' The default symbol comes first, and its width and reach decide where "(" starts.
            createSymbolAddtoGroup(thisSheet, oNewGroup, DefaultSymbol, Position, SymbolWidth, LeftReach)

            ' SymbolWidth is the symbol width and LeftReach its reach left of the insertion point,
            ' so this moves to the symbol's right edge plus Gap1. Example: width 0.010, reach
            ' 0.002, start 0.100 puts the right edge at 0.108.
            Position.x += SymbolWidth - LeftReach + Gap1

            ' Only the dictionary's values are drawn, in the order given by the default comparison
            ' of SurfFinishSymb.
            Symbols = colSymbols.Values.ToList()
            Symbols.Sort()

            createTextBoxAddtoGroup(thisSheet, oNewGroup, "(", 0.0065, Position, OffsetY, Width)
            ' Adding LeftReach (the last symbol's left reach) keeps the next symbol's left edge,
            ' not its insertion point, one Gap2 after the bracket.
            Position.x += Width + LeftReach + Gap2

            If Symbols.Count > 0 Then
                For i = 0 To Symbols.Count - 1
                    ' Updates SymbolWidth and LeftReach to this symbol's values, which every
                    ' following step uses.
                    createSymbolAddtoGroup(thisSheet, oNewGroup, Symbols(i), Position, SymbolWidth, LeftReach)

                    ' Moves to this symbol's right edge plus LeftReach plus Gap2. The reach is
                    ' subtracted again before any text box is placed.
                    Position.x += SymbolWidth + Gap2

                    thisSheet.Application.DoIdle()

                    ' A placeholder symbol is followed by "=" and then the model's symbol with the
                    ' same PlaceholderKey, or by "??" when no key matches.
                    If Symbols(i).IsPlaceholder Then
                        ' Stepping back by the reach puts "=" one Gap2 after the symbol's right
                        ' edge.
                        Position.x += -LeftReach
                        createTextBoxAddtoGroup(thisSheet, oNewGroup, "=", 0.005, Position, OffsetY - 0.003, Width)
                        Position.x += Width + LeftReach + Gap2

                        ' Without placeholder symbols, a Vee symbol with sampling length "Rz10"
                        ' becomes the only entry. It is drawn only if its PlaceholderKey matches.
                        If PlaceholderSymbols.Count = 0 Then
                            PlaceholderSymbols.Add(New SurfFinishSymb)
                            PlaceholderSymbols.Item(0).SurfaceFinishSymbol = SolidEdgeConstants_VALRETIA.DimSurfTextureSymTypeConstants.igDimSurfTextureSymTypeVee
                            PlaceholderSymbols.Item(0).SamplingLength = "Rz10"
                        End If

                        ' Exit For leaves k at the matching index, while a full run leaves k equal
                        ' to Count, which the check below reads as no match. Example: two entries
                        ' and no match end with k = 2 and draw "??".
                        For k = 0 To PlaceholderSymbols.Count - 1

                            If Symbols.Item(i).PlaceholderKey = PlaceholderSymbols.Item(k).PlaceholderKey Then

                                createSymbolAddtoGroup(thisSheet, oNewGroup, PlaceholderSymbols.Item(k), Position, SymbolWidth, LeftReach)
                                Position.x += SymbolWidth + Gap2
                                Exit For

                            End If

                        Next

                        ' Was machen, wenn Key nicht gefunden?
                        ' Zeichene Fragezeichen
                        If k = PlaceholderSymbols.Count Then
                            createTextBoxAddtoGroup(thisSheet, oNewGroup, "??", 0.005, Position, OffsetY - 0.003, Width)
                            Position.x += Width + LeftReach + Gap2
                        End If

                    End If

                    ' Commas go only between items, never after the last one, and only when
                    ' ShowCommas is set.
                    If i < Symbols.Count - 1 Then
                        If ShowCommas Then
                            Position.x += -LeftReach
                            createTextBoxAddtoGroup(thisSheet, oNewGroup, ",", 0.0065, Position, OffsetY, Width)
                            Position.x += LeftReach + Width + Gap2
                        End If
                    End If

                Next
            End If

            ' After the last item, Position is that item's right edge plus reach plus Gap2.
            ' Removing the reach and adding Gap2 starts ")" two Gap2 after that edge.
            Position.x += -LeftReach + Gap2
            createTextBoxAddtoGroup(thisSheet, oNewGroup, ")", 0.0065, Position, OffsetY, Width)

            ReleaseCOM(oNewGroup)

        End If

    End Sub

    ''' <summary>
    ''' Adds a text box at Start raised by OffsetY, formats it in Arial at dTextSize, adds it to the
    ''' group and returns in Width the x extent of its range, which callers add to their running
    ''' position.
    ''' </summary>
    Private Sub createTextBoxAddtoGroup(ByVal ThisSheet As Sheet, ByVal oThisGroup As Group, ByVal strTextContent As String, ByVal dTextSize As Double, ByVal Start As Point2D, ByVal OffsetY As Double, ByRef Width As Double)

        ' AddToGroup is given an array in which only the first element is filled, with a count of
        ' 1.
        Dim MyTextBox(1) As TextBox

        Dim SheetTextBoxes As TextBoxes

        SheetTextBoxes = ThisSheet.TextBoxes
        MyTextBox(0) = SheetTextBoxes.Add(Start.x, Start.y + OffsetY, 0.0)
        MyTextBox(0).Edit.UnderLine = False
        MyTextBox(0).TextScale = 1
        MyTextBox(0).Text = strTextContent
        MyTextBox(0).PlacementType = SolidEdgeFrameworkSupport_VALRETIA.TextPlacementTypeConstants.igAbovePoint
        MyTextBox(0).Edit.Font = "Arial"
        MyTextBox(0).Edit.TextSize = dTextSize

        MyTextBox(0).SetOrigin(Start.x, Start.y + OffsetY, 0.0)

        oThisGroup.AddToGroup(1, MyTextBox)

        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        ' Range gives the box's opposite corners, and Width is the difference of their x values.
        MyTextBox(0).Range(x1, y1, x2, y2)

        Width = x2 - x1


    End Sub

    ''' <summary>
    ''' Places one surface finish symbol at Start. A sheet point is added as the terminator the
    ''' symbol attaches to, both join the group, and the symbol's range yields Width and DeltaX, its
    ''' reach left of Start. Example: Start.x 0.100 with a range from 0.098 to 0.108 gives Width
    ''' 0.010 and DeltaX 0.002.
    ''' </summary>
    Private Sub createSymbolAddtoGroup(ByVal ThisSheet As Sheet, ByVal oThisGroup As Group, ByVal ThisSymbol As SurfFinishSymb, ByVal Start As Point2D, ByRef Width As Double, ByRef DeltaX As Double)

        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        Dim MyPoint(1) As SolidEdgeFrameworkSupport_VALRETIA.Point2d
        Dim MySurfaceSymbol(1) As SurfaceFinishSymbol
        Dim SheetPoints As Points2d
        Dim SheetSymbols As SurfaceFinishSymbols

        SheetPoints = ThisSheet.Points2d

        SheetSymbols = ThisSheet.SurfaceFinishSymbols

        ' The anchor point is grouped with the symbol attached to it.
        MyPoint(0) = SheetPoints.Add(Start.x, Start.y)

        oThisGroup.AddToGroup(1, MyPoint)

        With ThisSymbol

            ' Attached to the point at the same coordinates, with the leader switched off below.
            MySurfaceSymbol(0) = SheetSymbols.AddByTerminator(MyPoint(0), Start.x, Start.y, 0.0#, True)
            MySurfaceSymbol(0).Leader = False
            MySurfaceSymbol(0).SurfaceFinishSymbol = .SurfaceFinishSymbol


            ' The fields filled depend on which values are set. A cutoff alone fills
            ' RoughnessWidthCutOff, a sampling length alone is written into Requirements, and both
            ' set fill their own fields.
            If .SamplingLength = "" Then
                If .RoughnessWidthCutOff <> "" Then MySurfaceSymbol(0).RoughnessWidthCutOff = .RoughnessWidthCutOff
            Else
                If .RoughnessWidthCutOff = "" Then
                    MySurfaceSymbol(0).Requirements = .SamplingLength
                Else
                    MySurfaceSymbol(0).SamplingLength = .SamplingLength
                    MySurfaceSymbol(0).RoughnessWidthCutOff = .RoughnessWidthCutOff
                End If
            End If
            ' A placeholder with a key shows its letter, as on the sheet.
            If .IsPlaceholder And .PlaceholderKey <> "" Then MySurfaceSymbol(0).Requirements = .PlaceholderKey


            ' Empty strings leave the new symbol's fields as created, while SurfaceLaySymbol is
            ' always copied.
            If .ProductionMethod <> "" Then MySurfaceSymbol(0).ProductionMethod = .ProductionMethod
            If .MaximumRoughnessValue <> "" Then MySurfaceSymbol(0).MaximumRoughnessValue = .MaximumRoughnessValue
            If .MinimumRoughnessValue <> "" Then MySurfaceSymbol(0).MinimumRoughnessValue = .MinimumRoughnessValue
            If .MachiningAllowance <> "" Then MySurfaceSymbol(0).MachiningAllowance = .MachiningAllowance
            MySurfaceSymbol(0).SurfaceLaySymbol = .SurfaceLaySymbol

            ' Font and height come from the global configuration for every symbol, not from the
            ' symbol that was read.
            MySurfaceSymbol(0).Style.Font = ToolOptions.GlobalConfig.Font
            MySurfaceSymbol(0).Style.Height = ToolOptions.GlobalConfig.TextSize

        End With

        oThisGroup.AddToGroup(1, MySurfaceSymbol)

        MySurfaceSymbol(0).Range(x1, y1, x2, y2)

        Width = x2 - x1
        DeltaX = Start.x - x1

        ReleaseCOM(SheetPoints)
        ReleaseCOM(SheetSymbols)

    End Sub

    ''' <summary>
    ''' Liest die Startposition aus den Papiergröße.
    ''' </summary>
    Public Function getStartPointFromPaperSize(ByVal thisSheet As Sheet) As Point2D

        Dim ThisSetup As SheetSetup

        ' Filled from the configured positions for ISO A4 tall or wide and for A3 to A0 wide. Any
        ' other size, or a failure while reading, leaves the point as constructed.
        getStartPointFromPaperSize = New Point2D

        ThisSetup = thisSheet.SheetSetup

        Try
            With ThisSetup
                If .SheetSizeOption = SolidEdgeDraft_VALRETIA.PaperSizeConstants.igIsoA4Tall Then
                    getStartPointFromPaperSize.x = ToolOptions.GlobalConfig.PosX_A4_P
                    getStartPointFromPaperSize.y = ToolOptions.GlobalConfig.PosY_A4_P
                ElseIf .SheetSizeOption = SolidEdgeDraft_VALRETIA.PaperSizeConstants.igIsoA4Wide Then
                    getStartPointFromPaperSize.x = ToolOptions.GlobalConfig.PosX_A4_L
                    getStartPointFromPaperSize.y = ToolOptions.GlobalConfig.PosY_A4_L
                ElseIf .SheetSizeOption = SolidEdgeDraft_VALRETIA.PaperSizeConstants.igIsoA3Wide Then
                    getStartPointFromPaperSize.x = ToolOptions.GlobalConfig.PosX_A3
                    getStartPointFromPaperSize.y = ToolOptions.GlobalConfig.PosY_A3
                ElseIf .SheetSizeOption = SolidEdgeDraft_VALRETIA.PaperSizeConstants.igIsoA2Wide Then
                    getStartPointFromPaperSize.x = ToolOptions.GlobalConfig.PosX_A2
                    getStartPointFromPaperSize.y = ToolOptions.GlobalConfig.PosY_A2
                ElseIf .SheetSizeOption = SolidEdgeDraft_VALRETIA.PaperSizeConstants.igIsoA1Wide Then
                    getStartPointFromPaperSize.x = ToolOptions.GlobalConfig.PosX_A1
                    getStartPointFromPaperSize.y = ToolOptions.GlobalConfig.PosY_A1
                ElseIf .SheetSizeOption = SolidEdgeDraft_VALRETIA.PaperSizeConstants.igIsoA0Wide Then
                    getStartPointFromPaperSize.x = ToolOptions.GlobalConfig.PosX_A0
                    getStartPointFromPaperSize.y = ToolOptions.GlobalConfig.PosY_A0
                End If
            End With
        Catch ex As Exception
        Finally
            ' The setup is released on every path, including after a swallowed exception.
            ReleaseCOM(ThisSetup)
        End Try

    End Function

End Module
