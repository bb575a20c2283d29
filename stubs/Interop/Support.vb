' Stand-in for the CAD host's 2D objects (namespace SolidEdgeFrameworkSupport_VALRETIA, no code of
' the host): text boxes, 2D lines (also in groups) and dimensions of a sheet, stored in the document file.
' Lengths are metres. A text box's origin is its lower left corner; a box made by two points keeps
' that size, otherwise its size follows its text: each character TextSize * 0.7 * TextScale wide,
' each line TextSize * 1.6 high. New objects go on the sheet's active layer.
Imports System.Xml.Serialization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeFrameworkSupport_VALRETIA

    Public Enum TextHorizontalAlignmentConstants
        seTextHorizontalAlignmentLeft = 0
        seTextHorizontalAlignmentCenter = 1
        seTextHorizontalAlignmentRight = 2
        seTextHorizontalAlignmentIndent = 3
        seTextHorizontalAlignmentJustify = 16
    End Enum

    Public Enum TextBorderTypeConstants
        seTextBorderNone = 0
        seTextBorderRectangle = 1
    End Enum

    Public Enum TextPlacementTypeConstants
        igAtPoint = 0
        igBelowPoint = 1
        igAbovePoint = 2
    End Enum

    Friend Module SheetLayer
        ''' <summary>Name of the active layer of the sheet a collection belongs to ("" when none).</summary>
        Friend Function ActiveLayerName(ByVal Owner As Object) As String
            Try
                Return Owner.Layers.ActiveLayer.Name
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Module

    Public Class TextBoxes
        Inherits HostCollection(Of TextBox)

        ''' <summary>A text box at a point; its size follows its text.</summary>
        Public Function Add(ByVal x As Double, ByVal y As Double, ByVal z As Double) As TextBox
            Return AddItem(New TextBox With {.x = x, .y = y, .Layer = ActiveLayerName(Parent)})
        End Function

        ''' <summary>A text box of a fixed size between two corners.</summary>
        Public Function AddByTwoPoints(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double,
                                       ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As TextBox
            Return AddItem(New TextBox With {.x = Math.Min(x1, x2), .y = Math.Min(y1, y2), .FixedWidth = Math.Abs(x2 - x1),
                                             .FixedHeight = Math.Abs(y2 - y1), .Layer = ActiveLayerName(Parent)})
        End Function
    End Class

    Partial Public Class TextBox
        Inherits HostObject

        <XmlAttribute> Public x As Double
        <XmlAttribute> Public y As Double
        <XmlAttribute("Width")> Public FixedWidth As Double
        <XmlAttribute("Height")> Public FixedHeight As Double
        <XmlAttribute> Public Layer As String = ""
        <XmlAttribute> Public TextScale As Double = 1
        <XmlAttribute> Public BorderOffset As Double
        <XmlAttribute> Public BorderType As TextBorderTypeConstants
        <XmlAttribute> Public BorderLineStyle As String = ""
        <XmlAttribute> Public BorderLineWidth As Double
        <XmlAttribute> Public PlacementType As TextPlacementTypeConstants
        Public Edit As New TextEdit
        Public Text As String = ""

        Private ReadOnly Property Lines As String()
            Get
                Return If(Text, "").Replace(vbCr, "").Split(CChar(vbLf))
            End Get
        End Property

        <XmlIgnore> Public Property Width As Double
            Get
                If FixedWidth > 0 Then Return FixedWidth
                Dim chars As Integer = 0
                For Each l As String In Lines
                    chars = Math.Max(chars, l.Length)
                Next
                Return chars * Edit.TextSize * 0.7 * TextScale
            End Get
            Set(value As Double)
                FixedWidth = value
            End Set
        End Property

        <XmlIgnore> Public Property Height As Double
            Get
                Return If(FixedHeight > 0, FixedHeight, Lines.Length * Edit.TextSize * 1.6)
            End Get
            Set(value As Double)
                FixedHeight = value
            End Set
        End Property

        Public Sub Range(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
            x1 = x : y1 = y : x2 = x + Width : y2 = y + Height
        End Sub

        Public Sub SetOrigin(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.x = x : Me.y = y
        End Sub

        Public Sub Delete()
            CType(Parent, TextBoxes).RemoveItem(Me)
        End Sub
    End Class

    ''' <summary>The text format of a text box.</summary>
    Partial Public Class TextEdit
        Inherits HostObject

        <XmlAttribute> Public Font As String = ""
        <XmlAttribute> Public TextSize As Double = 0.0035
        <XmlAttribute> Public HorizontalAlignment As TextHorizontalAlignmentConstants
        <XmlAttribute> Public UnderLine As Boolean
    End Class

    Public Class Lines2d
        Inherits HostCollection(Of Line2d)

        Public Function AddBy2Points(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Line2d
            Return AddItem(New Line2d With {.x1 = x1, .y1 = y1, .x2 = x2, .y2 = y2, .Layer = ActiveLayerName(Parent)})
        End Function
    End Class

    Partial Public Class Line2d
        Inherits HostObject

        <XmlAttribute> Public x1 As Double
        <XmlAttribute> Public y1 As Double
        <XmlAttribute> Public x2 As Double
        <XmlAttribute> Public y2 As Double
        <XmlAttribute> Public Layer As String = ""

        ''' <summary>Direction from start to end in radians (-pi..pi).</summary>
        Public ReadOnly Property Angle As Double
            Get
                Return Math.Atan2(y2 - y1, x2 - x1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
            End Get
        End Property

        Public Sub GetStartPoint(ByRef x As Double, ByRef y As Double)
            x = x1 : y = y1
        End Sub

        Public Sub GetEndPoint(ByRef x As Double, ByRef y As Double)
            x = x2 : y = y2
        End Sub

        Public Sub Range(ByRef xMin As Double, ByRef yMin As Double, ByRef xMax As Double, ByRef yMax As Double)
            xMin = Math.Min(x1, x2) : yMin = Math.Min(y1, y2) : xMax = Math.Max(x1, x2) : yMax = Math.Max(y1, y2)
        End Sub
    End Class

    ''' <summary>The lines a group holds (see Groups beside the surface finish symbols).</summary>
    Partial Public Class Group
        Public Lines2d As New Lines2d
    End Class

    Public Class Dimensions
        Inherits HostCollection(Of Dimension)
    End Class

    ''' <summary>
    ''' A dimension: its nominal value, its tolerances (UpperTolerance/LowerTolerance, metres, both 0
    ''' when it has none) and its tolerance class (e.g. "H7", "" when none).
    ''' </summary>
    Partial Public Class Dimension
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public Value As Double
        <XmlAttribute> Public UpperTolerance As Double
        <XmlAttribute> Public LowerTolerance As Double
        <XmlAttribute> Public ToleranceClass As String = ""
        <XmlAttribute> Public Layer As String = ""
    End Class

End Namespace
