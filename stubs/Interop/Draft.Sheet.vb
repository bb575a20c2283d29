' Stand-in for the CAD host's draft API (no code of the host), continued: what a sheet holds for
' the tolerance table (text boxes, 2D lines, block occurrences, dimensions, layers, attribute sets)
' and the reading of a text in a document's unit (ParseUnit).
Imports System.Xml
Imports System.Xml.Serialization
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA

Namespace SolidEdgeDraft_VALRETIA

    Partial Public Class Sheet
        Public Layers As New Layers
        Public TextBoxes As New TextBoxes
        Public Lines2d As New Lines2d
        Public Dimensions As New Dimensions
        Public BlockOccurrences As New BlockOccurrences
        Public AttributeSets As New AttributeSets

        Public ReadOnly Property Application As Application
            Get
                Return If(Document Is Nothing, Nothing, Document.Application)
            End Get
        End Property

        Public Function IsAttributeSetPresent(ByVal SetName As String) As Boolean
            Return AttributeSets.List.Exists(Function(a) a.SetName = SetName)
        End Function
    End Class

    Public Class BlockOccurrences
        Inherits HostCollection(Of BlockOccurrence)
    End Class

    ''' <summary>A placed block; its view holds its lines (sheet coordinates), which give its range.</summary>
    Public Class BlockOccurrence
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        Public BlockView As New BlockView

        Public Sub Range(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
            If BlockView.Lines2d.Count = 0 Then Throw New InvalidOperationException("Block has no geometry")
            x1 = Double.MaxValue : y1 = Double.MaxValue : x2 = Double.MinValue : y2 = Double.MinValue
            For Each l As Line2d In BlockView.Lines2d
                Dim a As Double, b As Double, c As Double, d As Double
                l.Range(a, b, c, d)
                x1 = Math.Min(x1, a) : y1 = Math.Min(y1, b) : x2 = Math.Max(x2, c) : y2 = Math.Max(y2, d)
            Next
        End Sub
    End Class

    Public Class BlockView
        Inherits HostObject

        Public Lines2d As New Lines2d
    End Class

End Namespace

Namespace SolidEdgeConstants_VALRETIA
    Public Enum UnitTypeConstants
        igUnitDistance = 1
    End Enum
End Namespace

Namespace SolidEdgeFramework_VALRETIA

    Partial Public Class UnitsOfMeasure
        ''' <summary>Text in the document's unit of a type (its name may follow) back to database units.</summary>
        Public Function ParseUnit(ByVal UnitType As Integer, ByVal Text As String) As Object
            Dim u As UnitOfMeasure = Item(UnitType)
            Dim t As String = Text.Trim
            If u.Name <> "" AndAlso t.EndsWith(u.Name) Then t = t.Substring(0, t.Length - u.Name.Length)
            Return Double.Parse(t, Globalization.CultureInfo.InvariantCulture) / u.Factor
        End Function
    End Class

    ''' <summary>The layers of a sheet; the active one is named in the Active attribute.</summary>
    Public Class Layers
        Inherits HostCollection(Of Layer)

        Friend ActiveName As String = ""

        Public ReadOnly Property Application As Application
            Get
                Return If(Document Is Nothing, Nothing, Document.Application)
            End Get
        End Property

        ''' <summary>The active layer; a sheet without layers gets the layer "Default".</summary>
        Public ReadOnly Property ActiveLayer As Layer
            Get
                If Count = 0 Then Add("Default").Activate()
                Dim l As Layer = List.Find(Function(x) x.Name = ActiveName)
                Return If(l, List(0))
            End Get
        End Property

        Public Function Add(ByVal Name As String) As Layer
            Return AddItem(New Layer With {.Name = Name})
        End Function

        Protected Overrides Sub WriteAttributes(ByVal w As XmlWriter)
            w.WriteAttributeString("Active", ActiveName)
        End Sub

        Protected Overrides Sub ReadAttributes(ByVal r As XmlReader)
            ActiveName = If(r.GetAttribute("Active"), "")
        End Sub
    End Class

    Public Class Layer
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public Show As Boolean = True
        <XmlAttribute> Public Locatable As Boolean = True

        Public Sub Activate()
            CType(Parent, Layers).ActiveName = Name
        End Sub

        ''' <summary>True when no text box, line or dimension of the sheet lies on this layer.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Dim sheet As SolidEdgeDraft_VALRETIA.Sheet = TryCast(CType(Parent, Layers).Parent, SolidEdgeDraft_VALRETIA.Sheet)
                If sheet Is Nothing Then Return True
                ' Only text boxes, 2D lines and dimensions are checked in this stub, so a layer
                ' that holds just block occurrences or other objects reads as empty, while the
                ' host counts any element placed on the layer.
                For Each coll As IEnumerable In New IEnumerable() {sheet.TextBoxes, sheet.Lines2d, sheet.Dimensions}
                    For Each o As Object In coll
                        If String.Equals(CStr(HostStorage.GetMember(o, "Layer")), Name, StringComparison.OrdinalIgnoreCase) Then Return False
                    Next
                Next
                Return True
            End Get
        End Property

        Public Sub Delete()
            CType(Parent, Layers).RemoveItem(Me)
        End Sub
    End Class

    Public Enum AttributeTypeConstants
        igAttributeInteger = 1
        igAttributeDouble = 2
        igAttributeText = 3
    End Enum

    Public Class AttributeSets
        Inherits HostCollection(Of AttributeSet)

        Public Function Add(ByVal SetName As String) As AttributeSet
            Return AddItem(New AttributeSet With {.SetName = SetName})
        End Function

        Public Sub Remove(ByVal SetName As String)
            List.RemoveAll(Function(a) a.SetName = SetName)
        End Sub
    End Class

    ''' <summary>A named set of attributes (stored with its name in the SetName attribute).</summary>
    Public Class AttributeSet
        Inherits HostCollection(Of Attribute)

        Public SetName As String = ""

        Public Function Add(ByVal Name As String, ByVal Type As AttributeTypeConstants) As Attribute
            Return AddItem(New Attribute With {.Name = Name, .Type = Type})
        End Function

        Public Sub Remove(ByVal Name As String)
            List.RemoveAll(Function(a) a.Name = Name)
        End Sub

        Protected Overrides Sub WriteAttributes(ByVal w As XmlWriter)
            w.WriteAttributeString("SetName", SetName)
        End Sub

        Protected Overrides Sub ReadAttributes(ByVal r As XmlReader)
            SetName = If(r.GetAttribute("SetName"), "")
        End Sub
    End Class

    Public Class Attribute
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public Type As AttributeTypeConstants = AttributeTypeConstants.igAttributeText
        Public Value As String = ""
    End Class

End Namespace
