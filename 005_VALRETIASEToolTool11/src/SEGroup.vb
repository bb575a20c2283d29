' Finds, deletes and creates the group named by _GroupName on a sheet, matching existing groups by
' UserDefinedName. Lookups scan from the highest index down and stop at the first match, so with
' duplicate names only the last-indexed group is located or deleted.
Imports VALRETIA.Framework.Geometry
Imports VALRETIA.Framework.Text
Imports VALRETIA.SolidEdge.Basic

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports VALRETIATool.ToolOptions

Imports SolidEdgeConstants_VALRETIA
Imports Point2D = VALRETIA.Framework.Geometry.Point2D

Class SEGroup

    ''' <summary>
    ''' Used when the constructor is given an empty name.
    ''' </summary>
    Private _GroupName As String = "Oberflaechensymbole"

    Public Sub New(ByVal GroupName As String)
        If GroupName <> "" Then _GroupName = GroupName
    End Sub

    Public Function GetSymbolGroupPosition(ByVal thisSheet As Sheet) As Point2D

        Dim SheetGroups As Groups = Nothing
        Dim GroupIndex As Integer
        Dim x2 As Double
        Dim y2 As Double


        GetSymbolGroupPosition = Nothing

        SheetGroups = thisSheet.Groups
        With SheetGroups
            For GroupIndex = .Count To 1 Step -1
                ' A group that fails while its name is read is skipped.
                Try
                    If .Item(GroupIndex).UserDefinedName = _GroupName Then
                        GetSymbolGroupPosition = New Point2D
                        ' Only the lower-left corner is returned, and the upper-right corner in
                        ' x2, y2 is discarded. Nothing is returned when no group has the name.
                        .Item(GroupIndex).Range(GetSymbolGroupPosition.x, GetSymbolGroupPosition.y, x2, y2)
                        Exit For
                    End If
                Catch ex As Exception
                End Try

            Next

        End With

        ReleaseCOM(SheetGroups)

    End Function

    Public Sub DeleteGroup(ByVal thisSheet As Sheet)

        Dim SheetGroups As Groups = Nothing
        Dim GroupIndex As Integer

        SheetGroups = thisSheet.Groups
        With SheetGroups
            For GroupIndex = .Count To 1 Step -1
                Try
                    If .Item(GroupIndex).UserDefinedName = _GroupName Then
                        .Item(GroupIndex).Delete()
                        Exit For
                    End If
                Catch ex As Exception
                End Try

            Next

        End With

        ReleaseCOM(SheetGroups)

    End Sub


    Public Function AddGroup(ByVal thisSheet As Sheet) As Group

        Dim SheetGroups As Groups = Nothing

        Try
            SheetGroups = thisSheet.Groups
            ' Any failure returns Nothing, which CreateSymbolGroup checks before drawing.
            AddGroup = SheetGroups.Add(_GroupName)
        Catch ex As Exception
            AddGroup = Nothing
        Finally
            ReleaseCOM(SheetGroups)
        End Try

    End Function

End Class
