' Stand-in for the CAD host's framework API (no code of the host), continued: a document's select
' set and highlight sets (not stored in the file), references to objects in occurrences, the
' part's coordinate systems and the geometry type of an edge's curve.
Imports System.Xml.Serialization

Namespace SolidEdgeFramework_VALRETIA

    Partial Public Class SolidEdgeDocument
        Private ReadOnly _SelectSet As New SelectSet
        Private ReadOnly _HighlightSets As New HighlightSets

        <XmlIgnore> Public ReadOnly Property SelectSet As SelectSet
            Get
                Return _SelectSet
            End Get
        End Property

        <XmlIgnore> Public ReadOnly Property HighlightSets As HighlightSets
            Get
                Return _HighlightSets
            End Get
        End Property
    End Class

    ''' <summary>The objects the user has selected.</summary>
    Public Class SelectSet
        Inherits HostCollection(Of Object)

        Public Sub Add(ByVal Item As Object)
            AddItem(Item)
        End Sub

        Public Sub RemoveAll()
            List.Clear()
        End Sub
    End Class

    Public Class HighlightSets
        Inherits HostCollection(Of HighlightSet)

        Public Function Add() As HighlightSet
            Return AddItem(New HighlightSet)
        End Function
    End Class

    ''' <summary>Objects shown in one colour; Draw counts the redraws.</summary>
    Public Class HighlightSet
        Inherits HostCollection(Of Object)

        Public Property Color As Integer
        Public Property DrawCount As Integer

        Public Overloads Sub AddItem(ByVal Item As Object)
            List.Add(Item)
        End Sub

        Public Sub RemoveAll()
            List.Clear()
        End Sub

        Public Sub Draw()
            DrawCount += 1
        End Sub

        Public Sub Delete()
            CType(Parent, HighlightSets).RemoveItem(Me)
        End Sub
    End Class

    ''' <summary>An object as seen through a path of occurrences (top occurrence first).</summary>
    Public Class Reference
        Inherits HostObject

        Public Property [Object] As Object
        Public Property Occurrences As New List(Of Object)

        Public Sub GetOccurrencesInPath(ByRef TopOccurrence As Object, ByRef Level As Integer, ByRef Count As Integer, ByRef Path As Array)
            Count = Occurrences.Count
            Level = Count
            TopOccurrence = If(Count > 0, Occurrences(0), Nothing)
            Path = Occurrences.ToArray
        End Sub
    End Class

End Namespace

Namespace SolidEdgePart_VALRETIA
    Public Class CoordinateSystem
        Inherits SolidEdgeFramework_VALRETIA.HostObject

        <XmlAttribute> Public Name As String = ""
    End Class
End Namespace

Namespace SolidEdgeGeometry_VALRETIA
    Public Enum GNTTypePropertyConstants
        seGNTEllipseTypeProperty = 167551103
    End Enum
End Namespace
