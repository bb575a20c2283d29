' Stand-in for the CAD host (no code of the host): the storage helpers of the host stand-in.
' A document file is XML written by XmlSerializer: persisted members are public fields named as the
' host's members; every host collection inherits HostCollection, which writes its items as child
' elements named by their type (and its own extra attributes through WriteAttributes/ReadAttributes).
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace SolidEdgeFramework_VALRETIA

    ''' <summary>Base of stand-in objects that know their parent and document after loading.</summary>
    Public Class HostObject
        <XmlIgnore> Public Parent As Object
        <XmlIgnore> Public Document As SolidEdgeDocument
    End Class

    ''' <summary>A 1-based host collection, stored as child elements named by the item type.</summary>
    Public Class HostCollection(Of T)
        Inherits HostObject
        Implements IEnumerable, IXmlSerializable

        <XmlIgnore> Public ReadOnly List As New List(Of T)

        Public Overridable ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>1-based index, or a name matched against the items' Name field.</summary>
        Default Public Overridable ReadOnly Property Item(ByVal Index As Object) As T
            Get
                If TypeOf Index Is String Then
                    For Each it As T In List
                        Dim f As Object = HostStorage.GetMember(it, "Name")
                        If f IsNot Nothing AndAlso String.Equals(CStr(f), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return it
                    Next
                    Throw New ArgumentException("Item not found: " & CStr(Index))
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Adds an item, hands on parent and document, and returns it.</summary>
        Public Function AddItem(Of TI As T)(ByVal NewItem As TI) As TI
            List.Add(NewItem)
            HostStorage.Attach(NewItem, Me, Document)
            Return NewItem
        End Function

        Public Sub RemoveItem(ByVal OldItem As T)
            List.Remove(OldItem)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of T)(List).GetEnumerator()
        End Function

        Protected Overridable Sub WriteAttributes(ByVal w As XmlWriter)
        End Sub

        Protected Overridable Sub ReadAttributes(ByVal r As XmlReader)
        End Sub

        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        Public Sub ReadXml(ByVal r As XmlReader) Implements IXmlSerializable.ReadXml
            ReadAttributes(r)
            Dim isEmpty As Boolean = r.IsEmptyElement
            r.ReadStartElement()
            If isEmpty Then Return
            r.MoveToContent()
            While r.NodeType <> XmlNodeType.EndElement
                If r.NodeType = XmlNodeType.Element Then
                    List.Add(CType(HostStorage.Serializer(HostStorage.TypeByName(r.LocalName)).Deserialize(r), T))
                Else
                    r.Read()
                End If
                r.MoveToContent()
            End While
            r.ReadEndElement()
        End Sub

        Public Sub WriteXml(ByVal w As XmlWriter) Implements IXmlSerializable.WriteXml
            WriteAttributes(w)
            Dim ns As New XmlSerializerNamespaces
            ns.Add("", "")
            For Each it As T In List
                HostStorage.Serializer(it.GetType).Serialize(w, it, ns)
            Next
        End Sub
    End Class

    ''' <summary>Reads and writes document files and hands parents on after loading.</summary>
    Public Module HostStorage
        Private ReadOnly _Serializers As New Dictionary(Of Type, XmlSerializer)
        Private _Types As Dictionary(Of String, Type)

        Public Function TypeByName(ByVal Name As String) As Type
            If _Types Is Nothing Then
                _Types = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                For Each tp As Type In GetType(HostStorage).Assembly.GetTypes()
                    If tp.IsPublic AndAlso Not tp.IsAbstract AndAlso Not _Types.ContainsKey(tp.Name) Then _Types.Add(tp.Name, tp)
                Next
            End If
            Return _Types(Name)
        End Function

        Public Function Serializer(ByVal tp As Type) As XmlSerializer
            SyncLock _Serializers
                If Not _Serializers.ContainsKey(tp) Then _Serializers.Add(tp, New XmlSerializer(tp, New XmlRootAttribute(tp.Name)))
                Return _Serializers(tp)
            End SyncLock
        End Function

        Public Function GetMember(ByVal o As Object, ByVal Name As String) As Object
            Dim f As FieldInfo = o.GetType.GetField(Name)
            If f IsNot Nothing Then Return f.GetValue(o)
            Dim p As PropertyInfo = o.GetType.GetProperty(Name, Type.EmptyTypes)
            If p IsNot Nothing Then Return p.GetValue(o, Nothing)
            Return Nothing
        End Function

        ''' <summary>Sets Parent and Document of o and, through its public fields, of everything below it.</summary>
        Public Sub Attach(ByVal o As Object, ByVal Parent As Object, ByVal Doc As SolidEdgeDocument)
            Dim h As HostObject = TryCast(o, HostObject)
            If h Is Nothing Then Return
            h.Parent = Parent
            h.Document = If(TypeOf o Is SolidEdgeDocument, CType(o, SolidEdgeDocument), Doc)
            For Each f As FieldInfo In o.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                If f.Name = "Parent" OrElse f.Name = "Document" Then Continue For
                Dim v As Object = f.GetValue(o)
                If TypeOf v Is HostObject Then Attach(v, o, h.Document)
            Next
            If TypeOf o Is IEnumerable Then
                For Each it As Object In CType(o, IEnumerable)
                    Attach(it, o, h.Document)
                Next
            End If
        End Sub

        Public Function Load(ByVal FileName As String) As SolidEdgeDocument
            Dim doc As SolidEdgeDocument
            Using r As XmlReader = XmlReader.Create(FileName)
                r.MoveToContent()
                doc = CType(Serializer(TypeByName(r.LocalName)).Deserialize(r), SolidEdgeDocument)
            End Using
            Attach(doc, Nothing, doc)
            Return doc
        End Function

        Public Sub Save(ByVal Doc As SolidEdgeDocument, ByVal FileName As String)
            Dim ns As New XmlSerializerNamespaces
            ns.Add("", "")
            Using w As XmlWriter = XmlWriter.Create(FileName, New XmlWriterSettings With {.Indent = True})
                Serializer(Doc.GetType).Serialize(w, Doc, ns)
            End Using
        End Sub
    End Module

End Namespace
