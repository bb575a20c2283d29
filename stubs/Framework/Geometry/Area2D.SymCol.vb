' Stand-in for the maker's VALRETIA.Framework.Geometry.Area2D (continued): the box of two corner
' points, as SymCol measures the items it draws.
Namespace VALRETIA.Framework.Geometry

    Partial Public Class Area2D
        Public Sub New()
        End Sub

        ''' <summary>The box holding both corner points.</summary>
        Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            AddPoint(x1, y1)
            AddPoint(x2, y2)
        End Sub
    End Class

End Namespace
