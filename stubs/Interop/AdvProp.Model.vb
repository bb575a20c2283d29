' Stand-in for the CAD host (no code of the host): the 3D side the property publisher reads: a
' part's global parameters (material, density, accuracy, sheet thickness and bend radius), its
' models with stored volume and area, the flat pattern of a sheet-metal part (cut size and a body
' of planar faces and edges), the bend table, assembly occurrences referring to other document
' files, assembly physical properties, and drawing views with their scales.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.Serialization
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgePart_VALRETIA

Namespace SolidEdgeFramework_VALRETIA

    Public Enum SeDocumentObjectType
        igPartDocument = 1
        igAssemblyDocument = 3
    End Enum

    Partial Public Class Application
        ''' <summary>The documents read through occurrences, by full path.</summary>
        Friend ReadOnly OccurrenceDocuments As New Dictionary(Of String, SolidEdgeDocument)
    End Class

    ''' <summary>Global parameters and models of a 3D document (a draft or assembly has none).</summary>
    Partial Public Class SolidEdgeDocument
        <XmlAttribute, DefaultValue("")> Public Material As String = ""
        ''' <summary>kg/m^3</summary>
        <XmlAttribute, DefaultValue(0.0)> Public Density As Double
        <XmlAttribute, DefaultValue(0.0)> Public Accuracy As Double
        ''' <summary>Sheet metal: thickness and bend radius in metres.</summary>
        <XmlAttribute, DefaultValue(0.0)> Public Thickness As Double
        <XmlAttribute, DefaultValue(0.0)> Public BendRadius As Double
        Public Models As New Models

        Public Function ShouldSerializeModels() As Boolean
            Return Models.Count > 0
        End Function

        ''' <summary>0: the stored values are those of the single design body.</summary>
        Public ReadOnly Property PhysicalPropertiesStatus As Integer
            Get
                Return 0
            End Get
        End Property

        Private Function ParameterField(ByVal Parameter As Object) As Reflection.FieldInfo
            Select Case Parameter.ToString
                Case "igMaterial" : Return [GetType].GetField("Material")
                Case "igDensity" : Return [GetType].GetField("Density")
                Case "igPartAccuracy" : Return [GetType].GetField("Accuracy")
                Case "seSheetMetalGlobalMaterialThickness" : Return [GetType].GetField("Thickness")
                Case "seSheetMetalGlobalBendRadius" : Return [GetType].GetField("BendRadius")
            End Select
            Throw New ArgumentException("Unknown global parameter: " & Parameter.ToString)
        End Function

        Public Sub GetGlobalParameter(ByVal Parameter As Object, ByRef Value As Object)
            Value = ParameterField(Parameter).GetValue(Me)
        End Sub

        ''' <summary>Setting the material also sets the file property MechanicalModeling|Material.</summary>
        Public Sub SetGlobalParameter(ByVal Parameter As Object, ByVal Value As Object)
            Dim f As Reflection.FieldInfo = ParameterField(Parameter)
            f.SetValue(Me, Convert.ChangeType(Value, f.FieldType, CultureInfo.InvariantCulture))
            If f.Name = "Material" Then Properties.Item("MechanicalModeling").Add("Material", CStr(Value))
        End Sub

        ''' <summary>After a physical calculation the host's variables Mass, Volume and Surface_Area hold it.</summary>
        Friend Sub SetPhysicalVariables(ByVal Mass As Double, ByVal Volume As Double, ByVal Area As Double)
            Variables.SetValue("Mass", Mass, 3)
            Variables.SetValue("Volume", Volume, 56)
            Variables.SetValue("Surface_Area", Area, 13)
        End Sub
    End Class

End Namespace

Namespace SolidEdgePart_VALRETIA

    Public Enum PartGlobalConstants
        igPartAccuracy = 1
        igDensity = 2
        igMaterial = 3
    End Enum

    Public Enum AddBodyTypeConstants
        igConstructionBody = 1
        igDesignBody = 2
    End Enum

    Partial Public Class SheetMetalDocument
        Public FlatPatternModels As New FlatPatternModels
        ''' <summary>Nothing when the file has none; asking for its count then fails.</summary>
        Public BendTable As BendTable
    End Class

    Public Class Models
        Inherits HostCollection(Of Model)
    End Class

    ''' <summary>
    ''' A body model with its volume (m^3) and area (m^2); Status 1 means the physical values are
    ''' computed. Mass is the document's density times the volume.
    ''' </summary>
    Public Class Model
        Inherits HostObject

        <XmlAttribute> Public BodyName As String = "Design"
        <XmlAttribute> Public BodyType As AddBodyTypeConstants = AddBodyTypeConstants.igDesignBody
        <XmlAttribute> Public Volume As Double
        <XmlAttribute> Public Area As Double
        <XmlAttribute> Public Status As Integer
        Public Body As New Body

        Public Sub GetPhysicalProperties(ByRef Density As Double, ByRef Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double,
                                         ByRef CenterOfGravity As Object, ByRef CenterOfVolume As Object, ByRef GlobalMomentsOfInteria As Object,
                                         ByRef PrincipalMomentsOfInteria As Object, ByRef PrincipalAxes As Object, ByRef RadiiOfGyration As Object,
                                         ByRef RelativeAccuracyAchieved As Double, ByRef Status As Integer)
            ComputePhysicalProperties(Document.Density, Accuracy, Volume, Area, Mass, CenterOfGravity, CenterOfVolume, GlobalMomentsOfInteria,
                                      PrincipalMomentsOfInteria, PrincipalAxes, RadiiOfGyration, RelativeAccuracyAchieved, Status, False)
            Density = Document.Density
        End Sub

        ''' <summary>Computes mass, volume and area with the given density; marks the values computed.</summary>
        Public Sub ComputePhysicalProperties(ByVal Density As Double, ByVal Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double,
                                             ByRef CenterOfGravity As Object, ByRef CenterOfVolume As Object, ByRef GlobalMomentsOfInteria As Object,
                                             ByRef PrincipalMomentsOfInteria As Object, ByRef PrincipalAxes As Object, ByRef RadiiOfGyration As Object,
                                             ByRef RelativeAccuracyAchieved As Double, ByRef Status As Integer, Optional ByVal Compute As Boolean = True)
            If Compute Then Me.Status = 1
            Volume = Me.Volume
            Area = Me.Area
            Mass = Density * Me.Volume
            RelativeAccuracyAchieved = Accuracy
            Status = Me.Status
            If Me.Status = 1 Then Document.SetPhysicalVariables(Mass, Volume, Area)
        End Sub
    End Class

    Public Class FlatPatternModels
        Inherits HostCollection(Of FlatPatternModel)
    End Class

    ''' <summary>The flat pattern: its cut size (m) and its body.</summary>
    Public Class FlatPatternModel
        Inherits HostObject

        <XmlAttribute> Public CutSizeX As Double
        <XmlAttribute> Public CutSizeY As Double
        Public Body As New Body

        Public Sub Update()
        End Sub

        Public Sub GetCutSize(ByRef CutSizeX As Double, ByRef CutSizeY As Double)
            CutSizeX = Me.CutSizeX
            CutSizeY = Me.CutSizeY
        End Sub
    End Class

    Public Class BendTable
        Inherits HostObject
        <XmlAttribute> Public BendCount As Integer
    End Class

End Namespace

Namespace SolidEdgeGeometry_VALRETIA

    Public Enum FeatureTopologyQueryTypeConstants
        igQueryAll = 1
        igQueryPlane = 6
    End Enum

    ''' <summary>
    ''' A body of planar faces (normal and area) and edges (lines, or full circles with a radius);
    ''' a face lists the ids of its edges, so an edge's faces are the faces listing it.
    ''' </summary>
    Public Class Body
        Inherits HostObject

        <XmlAttribute> Public IsSolid As Boolean = True
        Public FaceList As New Faces
        Public EdgeList As New Edges

        ''' <summary>Every stand-in face is planar, so each query gives all faces.</summary>
        Public ReadOnly Property Faces(ByVal FaceType As FeatureTopologyQueryTypeConstants) As Faces
            Get
                Return FaceList
            End Get
        End Property

        Public ReadOnly Property Edges(ByVal EdgeType As FeatureTopologyQueryTypeConstants) As Edges
            Get
                Return EdgeList
            End Get
        End Property

        ''' <summary>One shell of all faces, closed when the body is solid.</summary>
        Public ReadOnly Property Shells As Object
            Get
                Return New Object() {New Shell With {.IsClosed = IsSolid, .Faces = FaceList}}
            End Get
        End Property
    End Class

    Public Class Shell
        Public Property IsClosed As Boolean
        Public Property Faces As Faces
    End Class

    Public Class Faces
        Inherits HostCollection(Of Face)
    End Class

    Public Class Edges
        Inherits HostCollection(Of Edge)
    End Class

    Friend Module GeometryText
        ''' <summary>"x y z" to three numbers.</summary>
        Public Function Point(ByVal Text As String) As Double()
            Return Array.ConvertAll(Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries), Function(s) Double.Parse(s, CultureInfo.InvariantCulture))
        End Function
    End Module

    Public Class Face
        Inherits HostObject

        <XmlAttribute> Public Normal As String = "0 0 1"
        <XmlAttribute> Public Area As Double
        <XmlAttribute("Edges")> Public EdgeIds As String = ""

        Friend ReadOnly Property Body As Body
            Get
                Return CType(CType(Parent, Faces).Parent, Body)
            End Get
        End Property

        Friend Function HasEdge(ByVal Id As Integer) As Boolean
            Return Array.IndexOf(EdgeIds.Split(" "c), Id.ToString) >= 0
        End Function

        Public ReadOnly Property Edges As Edges
            Get
                Dim list As New Edges
                For Each e As Edge In Body.EdgeList
                    If HasEdge(e.Id) Then list.List.Add(e)
                Next
                Return list
            End Get
        End Property

        Public Sub GetParamRange(ByRef MinParam() As Double, ByRef MaxParam() As Double)
        End Sub

        Public Sub GetNormal(ByVal NumParams As Integer, ByRef Params() As Double, ByRef Normals() As Double)
            Dim n() As Double = GeometryText.Point(Normal)
            Array.Copy(n, Normals, 3)
        End Sub
    End Class

    Public Class Edge
        Inherits HostObject

        <XmlAttribute> Public Id As Integer
        <XmlAttribute("Start")> Public StartPoint As String = "0 0 0"
        <XmlAttribute("End")> Public EndPoint As String = "0 0 0"
        ''' <summary>A radius above 0 makes the edge a full circle around Start.</summary>
        <XmlAttribute, DefaultValue(0.0)> Public Radius As Double

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Radius > 0
            End Get
        End Property

        Public ReadOnly Property Geometry As Object
            Get
                Return New Curve With {.Edge = Me}
            End Get
        End Property

        Public Sub GetEndPoints(ByRef StartPoint() As Double, ByRef EndPoint() As Double)
            Array.Copy(GeometryText.Point(Me.StartPoint), StartPoint, 3)
            Array.Copy(GeometryText.Point(Me.EndPoint), EndPoint, 3)
        End Sub

        ''' <summary>Points along the edge: its two end points.</summary>
        Public Sub GetStrokeData(ByVal Tolerance As Double, ByRef NumPoints As Integer, ByRef Points As Object, ByRef ParamLengths As Object)
            Points = GeometryText.Point(StartPoint).Concat(GeometryText.Point(EndPoint)).ToArray
            NumPoints = 2
        End Sub

        Public Sub GetFaces(ByRef NumFaces As Integer, ByRef Faces() As Object)
            NumFaces = 0
            For Each f As Face In CType(CType(Parent, Edges).Parent, Body).FaceList
                If f.HasEdge(Id) Then Faces(NumFaces) = f : NumFaces += 1
            Next
        End Sub
    End Class

    ''' <summary>The curve of an edge: a line or a circle.</summary>
    Public Class Curve
        Friend Edge As Edge

        Public ReadOnly Property Type As Integer
            Get
                Return If(Edge.IsClosed, 167551105, 167551109)
            End Get
        End Property

        Public Sub GetCircleData(ByRef CenterPoint() As Double, ByRef AxisVector() As Double, ByRef Radius As Double)
            Array.Copy(GeometryText.Point(Edge.StartPoint), CenterPoint, 3)
            AxisVector(2) = 1
            Radius = Edge.Radius
        End Sub
    End Class

End Namespace

Namespace SolidEdgeAssembly_VALRETIA

    ''' <summary>
    ''' An assembly; saving it also writes the occurrence documents read below it, each file once
    ''' however often it occurs.
    ''' </summary>
    Partial Public Class AssemblyDocument
        Public Occurrences As New Occurrences
        Public PhysicalProperties As New PhysicalProperties

        Protected Friend Overrides Sub OnSaving()
            SaveOccurrences(New HashSet(Of SolidEdgeDocument) From {Me})
        End Sub

        Private Sub SaveOccurrences(ByVal Saved As HashSet(Of SolidEdgeDocument))
            MyBase.OnSaving()
            For Each o As Occurrence In Occurrences
                If o.Loaded Is Nothing OrElse Not Saved.Add(o.Loaded) Then Continue For
                If TypeOf o.Loaded Is AssemblyDocument Then CType(o.Loaded, AssemblyDocument).SaveOccurrences(Saved) Else o.Loaded.OnSaving()
                HostStorage.Save(o.Loaded, o.Loaded.FullName)
            Next
        End Sub
    End Class

    Public Class Occurrences
        Inherits HostCollection(Of Occurrence)
    End Class

    ''' <summary>
    ''' An occurrence of a document file, named relative to the assembly's folder (or in full); the
    ''' document is read when first asked for, and the occurrences of one file share it. A read-only
    ''' file cannot be made writable.
    ''' </summary>
    Public Class Occurrence
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public OccurrenceFileName As String = ""
        <XmlAttribute> Public IncludeInPhysicalProperties As Boolean = True
        <XmlAttribute, DefaultValue(False)> Public HasBodyOverride As Boolean
        ''' <summary>The override body, when HasBodyOverride.</summary>
        Public Body As Body
        Friend Loaded As SolidEdgeDocument

        Public ReadOnly Property Index As Integer
            Get
                Return CType(Parent, Occurrences).List.IndexOf(Me) + 1
            End Get
        End Property

        Private ReadOnly Property FilePath As String
            Get
                Return IO.Path.GetFullPath(If(Document Is Nothing OrElse Document.Path = "", OccurrenceFileName, IO.Path.Combine(Document.Path, OccurrenceFileName)))
            End Get
        End Property

        Public ReadOnly Property OccurrenceDocument As Object
            Get
                If Loaded Is Nothing AndAlso Not Document.Application.OccurrenceDocuments.TryGetValue(FilePath, Loaded) Then
                    Loaded = HostStorage.Load(FilePath)
                    Loaded.FullName = FilePath
                    Loaded.Application = Document.Application
                    Loaded.Parent = Document.Parent
                    Document.Application.OccurrenceDocuments.Add(FilePath, Loaded)
                End If
                Return Loaded
            End Get
        End Property

        Public ReadOnly Property Type As SeDocumentObjectType
            Get
                Return If(CType(OccurrenceDocument, SolidEdgeDocument).Type = DocumentTypeConstants.igAssemblyDocument,
                          SeDocumentObjectType.igAssemblyDocument, SeDocumentObjectType.igPartDocument)
            End Get
        End Property

        Public Sub MakeWritable()
            If New IO.FileInfo(FilePath).IsReadOnly Then Throw New UnauthorizedAccessException("File is read-only: " & FilePath)
        End Sub
    End Class

    ''' <summary>
    ''' Sums of mass (kg), volume and area over the included occurrences, stored in the file;
    ''' Update computes them from the parts' models and the sub-assemblies' sums (and, as for a
    ''' part, into the variables Mass, Volume and Surface_Area).
    ''' </summary>
    Public Class PhysicalProperties
        Inherits HostObject

        <XmlAttribute> Public IsUpToDate As Boolean
        <XmlAttribute> Public Mass As Double
        <XmlAttribute> Public Volume As Double
        <XmlAttribute> Public Area As Double

        Public Sub Update()
            Mass = 0 : Volume = 0 : Area = 0
            For Each o As Occurrence In CType(Document, AssemblyDocument).Occurrences
                If Not o.IncludeInPhysicalProperties Then Continue For
                Dim d As SolidEdgeDocument = CType(o.OccurrenceDocument, SolidEdgeDocument)
                If TypeOf d Is AssemblyDocument Then
                    Dim sub1 As PhysicalProperties = CType(d, AssemblyDocument).PhysicalProperties
                    sub1.Update()
                    Mass += sub1.Mass : Volume += sub1.Volume : Area += sub1.Area
                ElseIf d.Models.Count > 0 Then
                    Dim m As Model = d.Models.Item(1)
                    Mass += d.Density * m.Volume : Volume += m.Volume : Area += m.Area
                End If
            Next
            IsUpToDate = True
            Document.SetPhysicalVariables(Mass, Volume, Area)
        End Sub

        Public Sub GetAssemblyPhysicalProperties(ByRef Mass As Double, ByRef Volume As Double, ByRef Area As Double, ByRef CenterOfGravity As Object,
                                                 ByRef CenterOfVolume As Object, ByRef GlobalMoments As Object, ByRef CentroidalMoments As Object,
                                                 ByRef CentroidalSurface As Object, ByRef EquivalentDensity As Object, ByRef CentroidalBody As Object,
                                                 ByRef CentroidalSystem As Object, ByRef PropertiesExist As Boolean, ByRef IsUpToDate As Boolean)
            Mass = Me.Mass : Volume = Me.Volume : Area = Me.Area
            PropertiesExist = Me.IsUpToDate
            IsUpToDate = Me.IsUpToDate
        End Sub
    End Class

End Namespace

Namespace SolidEdgeDraft_VALRETIA

    Partial Public Class Sheet
        Public DrawingViews As New DrawingViews
    End Class

    Public Class DrawingViews
        Inherits HostCollection(Of DrawingView)
    End Class

    ''' <summary>A drawing view; DisplayScale tells that its scale is shown beside it.</summary>
    Public Class DrawingView
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public ScaleFactor As Double = 1
        <XmlAttribute> Public DisplayScale As Boolean
    End Class

    Partial Public Class SheetSetup
        ''' <summary>Scale given to new drawing views of the sheet.</summary>
        <XmlAttribute, DefaultValue(1.0)> Public DefaultDrawingViewScale As Double = 1

        Public Sub SetDefaultDrawingViewScale(ByVal Numerator As Double, ByVal Denominator As Double)
            DefaultDrawingViewScale = Numerator / Denominator
        End Sub
    End Class

End Namespace

Namespace SolidEdgeFrameworkSupport_VALRETIA

    ''' <summary>A dimension can be exposed like a variable.</summary>
    Partial Public Class Dimension
        <XmlAttribute, DefaultValue("")> Public ExposeName As String = ""
        <XmlAttribute, DefaultValue(0)> Public Expose As Integer
    End Class

End Namespace

Namespace SolidEdgeConstants_VALRETIA

    Public Enum DocumentTypeConstants
        igUnknownDocument = 0
        igPartDocument = 1
        igDraftDocument = 2
        igAssemblyDocument = 3
        igSheetMetalDocument = 4
        igSyncPartDocument = 9
        igSyncSheetMetalDocument = 10
        igSyncAssemblyDocument = 11
    End Enum

    Public Enum PartGlobalConstants
        igPartAccuracy = 1
        igDensity = 2
        igMaterial = 3
    End Enum

    Public Enum SheetMetalGlobalConstants
        seSheetMetalGlobalMaterialThickness = 4
        seSheetMetalGlobalBendRadius = 5
    End Enum

    Public Enum GNTTypePropertyConstants
        igEllipse = 167551103
        igCircle = 167551105
        igBSplineCurve = 167551107
        igLine = 167551109
        seGNTEllipseTypeProperty = 167551103
    End Enum

End Namespace
