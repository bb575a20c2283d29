' Stand-in for the CAD host's draft API (no code of the host), continued: a sheet's surface finish
' symbols, 2D points and groups, and a draft's model links to the 3D documents it shows.
' A group owns what is added to it: AddToGroup moves an item from the sheet's collection into the
' group's collection of its kind, so the file shows each group with its items and deleting the
' group deletes them.
Imports System.Xml.Serialization
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA

Namespace SolidEdgeConstants_VALRETIA

    Public Enum DimSurfTextureSymTypeConstants
        DimSurfTextureSymTypeISOBasic = 0
        DimSurfTextureSymTypeISOMaterialRemoval = 1
        DimSurfTextureSymTypeISOMaterialAllowed = 2
        DimSurfTextureSymTypeISONonavailable = 3
        DimSurfTextureSymTypeISOPreviousProductionState = 4
        igDimSurfTextureSymTypeVee = 5
        igDimSurfTextureSubSchematic = 6
        igDimSurfTextureSubWithoutBarSchematic = 7
        igDimSurfTextureNoMachiningSchematic = 8
        igDimSurfTextureNoMachiningWithoutBarSchematic = 9
        igDimSurfTextureEachSchematic = 10
        igDimSurfTextureEachWithoutBarSchematic = 11
    End Enum

    Public Enum DimSurfTextureLaySymTypeConstants
        DimSurfTextureLaySymTypeNone = 0
        DimSurfTextureLaySymTypeLessThan = 1
    End Enum

End Namespace

Namespace SolidEdgeFrameworkSupport_VALRETIA

    ''' <summary>The surface finish symbols of a sheet or group.</summary>
    Public Class SurfaceFinishSymbols
        Inherits HostCollection(Of SurfaceFinishSymbol)

        ''' <summary>A new symbol whose tip sits on the terminator point at (x, y).</summary>
        Public Function AddByTerminator(ByVal Terminator As Object, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal KeyPoint As Boolean) As SurfaceFinishSymbol
            Return AddItem(New SurfaceFinishSymbol With {.x = x, .y = y})
        End Function
    End Class

    ''' <summary>
    ''' A surface finish symbol: its type, lay, texts and tip position. Its box starts 0.6 text
    ''' heights left of the tip and reaches 1.2 text heights plus its longest text line (0.6 text
    ''' heights per character) to the right, and three text heights up.
    ''' </summary>
    Public Class SurfaceFinishSymbol
        Inherits HostObject

        <XmlAttribute> Public x As Double
        <XmlAttribute> Public y As Double
        <XmlAttribute> Public SurfaceFinishSymbol As SolidEdgeConstants_VALRETIA.DimSurfTextureSymTypeConstants
        <XmlAttribute> Public SurfaceLaySymbol As SolidEdgeConstants_VALRETIA.DimSurfTextureLaySymTypeConstants
        <XmlAttribute> Public Leader As Boolean = True
        <XmlAttribute> Public CompressSymbolSize As Boolean
        <XmlAttribute> Public SamplingLength As String = ""
        <XmlAttribute> Public RoughnessWidthCutOff As String = ""
        <XmlAttribute> Public Requirements As String = ""
        <XmlAttribute> Public ProductionMethod As String = ""
        <XmlAttribute> Public MaximumRoughnessValue As String = ""
        <XmlAttribute> Public MinimumRoughnessValue As String = ""
        <XmlAttribute> Public MachiningAllowance As String = ""
        Public Style As New SymbolStyle

        Public Sub Range(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
            Dim chars As Integer = 0
            For Each t As String In {SamplingLength, RoughnessWidthCutOff, Requirements, ProductionMethod, MaximumRoughnessValue, MinimumRoughnessValue, MachiningAllowance}
                For Each line As String In If(t, "").Split(New Char() {CChar(vbCr), CChar(vbLf)})
                    chars = Math.Max(chars, line.Length)
                Next
            Next
            x1 = x - 0.6 * Style.Height
            y1 = y
            x2 = x + (1.2 + 0.6 * chars) * Style.Height
            y2 = y + 3 * Style.Height
        End Sub

        Public Sub Delete()
            CType(Parent, SurfaceFinishSymbols).RemoveItem(Me)
        End Sub
    End Class

    ''' <summary>Text style of a symbol: font and text height in metres.</summary>
    Public Class SymbolStyle
        <XmlAttribute> Public Font As String = "Arial"
        <XmlAttribute> Public Height As Double = 0.0035
    End Class

    Public Class Points2d
        Inherits HostCollection(Of Point2d)

        Public Function Add(ByVal x As Double, ByVal y As Double) As Point2d
            Return AddItem(New Point2d With {.x = x, .y = y})
        End Function
    End Class

    Public Class Point2d
        Inherits HostObject

        <XmlAttribute> Public x As Double
        <XmlAttribute> Public y As Double

        Public Sub Range(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
            x1 = x : x2 = x : y1 = y : y2 = y
        End Sub
    End Class

    Public Class Groups
        Inherits HostCollection(Of Group)

        Public Function Add(Optional ByVal UserDefinedName As String = "") As Group
            Return AddItem(New Group With {.UserDefinedName = UserDefinedName})
        End Function
    End Class

    ''' <summary>A named group owning the items added to it (one collection per kind of item).</summary>
    Partial Public Class Group
        Inherits HostObject

        <XmlAttribute> Public UserDefinedName As String = ""
        Public SurfaceFinishSymbols As New SurfaceFinishSymbols
        Public Points2d As New Points2d
        Public TextBoxes As New TextBoxes

        ''' <summary>Moves the first Count items of the array into this group.</summary>
        Public Sub AddToGroup(ByVal Count As Integer, ByVal Items As Array)
            For i As Integer = 0 To Count - 1
                Dim it As HostObject = CType(Items.GetValue(i), HostObject)
                For Each f As Reflection.FieldInfo In Me.GetType.GetFields
                    If f.Name = "Parent" OrElse f.Name = "Document" Then Continue For
                    Dim coll As Object = f.GetValue(Me)
                    Dim list As IList = TryCast(HostStorage.GetMember(coll, "List"), IList)
                    If list Is Nothing OrElse Not list.GetType.GetGenericArguments(0).IsInstanceOfType(it) Then Continue For
                    If it.Parent IsNot Nothing Then CType(HostStorage.GetMember(it.Parent, "List"), IList).Remove(it)
                    list.Add(it)
                    HostStorage.Attach(it, coll, Document)
                    Exit For
                Next
            Next
        End Sub

        ''' <summary>The box around all items of the group.</summary>
        Public Sub Range(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
            Dim found As Boolean = False
            For Each f As Reflection.FieldInfo In Me.GetType.GetFields
                If f.Name = "Parent" OrElse f.Name = "Document" Then Continue For
                Dim coll As IEnumerable = TryCast(f.GetValue(Me), IEnumerable)
                If coll Is Nothing OrElse TypeOf coll Is String Then Continue For
                For Each it As Object In coll
                    Dim a As Double, b As Double, c As Double, d As Double
                    it.Range(a, b, c, d)
                    If Not found Then
                        x1 = a : y1 = b : x2 = c : y2 = d
                        found = True
                    Else
                        x1 = Math.Min(x1, a) : y1 = Math.Min(y1, b) : x2 = Math.Max(x2, c) : y2 = Math.Max(y2, d)
                    End If
                Next
            Next
        End Sub

        ''' <summary>Deletes the group with its items.</summary>
        Public Sub Delete()
            CType(Parent, Groups).RemoveItem(Me)
        End Sub
    End Class

End Namespace

Namespace SolidEdgeDraft_VALRETIA

    Public Enum ModelLinkTypeConstants
        igPartModel = 1
        igAssemblyModel = 2
        igSheetMetalModel = 3
    End Enum

    Partial Public Class DraftDocument
        Public ModelLinks As New ModelLinks
    End Class

    Partial Public Class Sheet
        Public SurfaceFinishSymbols As New SurfaceFinishSymbols
        Public Points2d As New Points2d
        Public Groups As New Groups
    End Class

    Public Class ModelLinks
        Inherits HostCollection(Of ModelLink)
    End Class

    ''' <summary>
    ''' A link to a 3D document file, named relative to the draft's folder (or in full); the
    ''' document is read from that file when first asked for.
    ''' </summary>
    Public Class ModelLink
        Inherits HostObject

        <XmlAttribute> Public FileName As String = ""
        Private _ModelDocument As SolidEdgeDocument

        Public ReadOnly Property ModelDocument As Object
            Get
                If _ModelDocument Is Nothing Then
                    Dim path As String = FileName
                    If Document IsNot Nothing AndAlso Document.Path <> "" Then path = IO.Path.Combine(Document.Path, FileName)
                    _ModelDocument = HostStorage.Load(path)
                    _ModelDocument.FullName = IO.Path.GetFullPath(path)
                    If Document IsNot Nothing Then _ModelDocument.Application = Document.Application
                End If
                Return _ModelDocument
            End Get
        End Property

        Public ReadOnly Property ModelType As ModelLinkTypeConstants
            Get
                Select Case CType(ModelDocument, SolidEdgeDocument).Type
                    Case DocumentTypeConstants.igAssemblyDocument, DocumentTypeConstants.igSyncAssemblyDocument
                        Return ModelLinkTypeConstants.igAssemblyModel
                    Case DocumentTypeConstants.igSheetMetalDocument, DocumentTypeConstants.igSyncSheetMetalDocument
                        Return ModelLinkTypeConstants.igSheetMetalModel
                End Select
                Return ModelLinkTypeConstants.igPartModel
            End Get
        End Property
    End Class

End Namespace
