' Axis-aligned rectangle on top of Area2D, used for the frame, the obstacles and the docking areas
' of automatic table placement. Each constructor adds corner points to the base area. The Solid
' Edge constructors and AddLine take both corners from the object's Range.
Option Strict Off
Option Explicit On

Friend Class MyRectangle
    Inherits VALRETIA.Framework.Geometry.Area2D


    ''' <summary>
    ''' Starts empty, so AddLine calls can grow it to the box enclosing several lines.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal a As VALRETIA.Framework.Geometry.Area2D)
        MyBase.AddArea(a)
    End Sub

    Public Sub New(ByVal xmin As Double, ByVal ymin As Double, ByVal xmax As Double, ByVal ymax As Double)
        MyBase.AddPoint(xmin, ymin)
        MyBase.AddPoint(xmax, ymax)
    End Sub

    Public Sub New(ByVal BOcc As SolidEdgeDraft_VALRETIA.BlockOccurrence)
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        If Not BOcc Is Nothing Then
            ' If Range fails, the rectangle stays empty and no error reaches the caller; the same
            ' holds for the text box and line constructors.
            Try
                BOcc.Range(x1, y1, x2, y2)
                MyBase.AddPoint(x1, y1)
                MyBase.AddPoint(x2, y2)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub New(ByVal TBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox)
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        If Not TBox Is Nothing Then
            Try
                TBox.Range(x1, y1, x2, y2)
                MyBase.AddPoint(x1, y1)
                MyBase.AddPoint(x2, y2)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Public Sub New(ByVal Line As SolidEdgeFrameworkSupport_VALRETIA.Line2d)
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        If Not Line Is Nothing Then
            Try
                Line.Range(x1, y1, x2, y2)
                MyBase.AddPoint(x1, y1)
                MyBase.AddPoint(x2, y2)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Grows the rectangle to include the line's range; a line that is Nothing or has a failing
    ''' Range leaves it unchanged.
    ''' </summary>
    Public Sub AddLine(ByVal Line As SolidEdgeFrameworkSupport_VALRETIA.Line2d)
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        If Not Line Is Nothing Then
            Try
                Line.Range(x1, y1, x2, y2)
                MyBase.AddPoint(x1, y1)
                MyBase.AddPoint(x2, y2)
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
