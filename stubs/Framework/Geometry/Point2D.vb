' Stand-in for the maker's VALRETIA.Framework.Geometry.Point2D: a 2D point (x, y in metres) that
' can be copied and is stored as XML (e.g. as a sheet attribute).
Namespace VALRETIA.Framework.Geometry

    Public Class Point2D
        Public x As Double
        Public y As Double

        Public Sub New()
        End Sub

        ''' <summary>A copy of the other point.</summary>
        Public Sub New(ByVal Other As Point2D)
            x = Other.x
            y = Other.y
        End Sub
    End Class

End Namespace
