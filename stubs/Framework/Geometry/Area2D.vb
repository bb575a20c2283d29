' Stand-in for the maker's VALRETIA.Framework.Geometry.Area2D: an axis-parallel box that grows
' by the points and areas added to it; it can be moved and tested for overlap with another box.
Namespace VALRETIA.Framework.Geometry

    Public Class Area2D
        Private _IsEmpty As Boolean = True

        Public Property XMin As Double
        Public Property YMin As Double
        Public Property XMax As Double
        Public Property YMax As Double

        ''' <summary>True until a point or a non-empty area was added.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _IsEmpty
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return XMax - XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return YMax - YMin
            End Get
        End Property

        ''' <summary>Grows the box so that it holds the point.</summary>
        Public Sub AddPoint(ByVal x As Double, ByVal y As Double)
            If _IsEmpty Then
                XMin = x : XMax = x : YMin = y : YMax = y
                _IsEmpty = False
            Else
                XMin = Math.Min(XMin, x) : XMax = Math.Max(XMax, x)
                YMin = Math.Min(YMin, y) : YMax = Math.Max(YMax, y)
            End If
        End Sub

        ''' <summary>Grows the box so that it holds the other box; an empty one adds nothing.</summary>
        Public Sub AddArea(ByVal a As Area2D)
            If a Is Nothing OrElse a.IsEmpty Then Return
            AddPoint(a.XMin, a.YMin)
            AddPoint(a.XMax, a.YMax)
        End Sub

        Public Sub Move(ByVal dx As Double, ByVal dy As Double)
            XMin += dx : XMax += dx
            YMin += dy : YMax += dy
        End Sub

        ''' <summary>True when both boxes share an inner part; boxes that only touch do not intersect.</summary>
        Public Function AreaIntersects(ByVal a As Area2D) As Boolean
            If a Is Nothing OrElse a.IsEmpty OrElse _IsEmpty Then Return False
            Return XMin < a.XMax AndAlso a.XMin < XMax AndAlso YMin < a.YMax AndAlso a.YMin < YMax
        End Function
    End Class

End Namespace
