' Stand-in for the CAD host (no code of the host): what the property publisher reads and writes
' beside the core documents: variable queries, exposed variables shown as custom properties,
' variable formulas, typed file properties and properties by id, units of measure, the geometry
' version, the application's status bar and material tables. Only the members this project calls.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.Serialization

Namespace SolidEdgeFramework_VALRETIA

    Partial Public Class Application
        Private _MatTable As MatTable
        Public Property ActiveStatusBarPart As Integer

        Public Sub SetOLERequestPendingTimeout(ByVal Timeout As Object)
        End Sub

        Public Sub SetOLEServerBusyTimeout(ByVal Timeout As Object)
        End Sub

        Public Sub Activate()
        End Sub

        ''' <summary>The material tables in the folder of the setting CADHOST_MATERIALS.</summary>
        Public Function GetMaterialTable() As MatTable
            If _MatTable Is Nothing Then _MatTable = New MatTable
            Return _MatTable
        End Function
    End Class

    Partial Public Class SolidEdgeDocument
        ''' <summary>Counter of geometry changes; the document file holds it.</summary>
        <XmlAttribute, DefaultValue(0)> Public GeometricVersion As Integer
        Public UnitsOfMeasure As New UnitsOfMeasure

        Public Function ShouldSerializeUnitsOfMeasure() As Boolean
            Return UnitsOfMeasure.Count > 0
        End Function

        ''' <summary>Before the file is written: exposed variables are copied to their custom properties.</summary>
        Protected Friend Overridable Sub OnSaving()
            For Each v As variable In Variables
                v.ShowExposed()
            Next
        End Sub
    End Class

    ''' <summary>The host's standard property sets always exist; a set asked for by name gets its standard spelling.</summary>
    Partial Public Class PropertySets
        Private Shared ReadOnly StandardSets() As String = {"SummaryInformation", "DocumentSummaryInformation", "ExtendedSummaryInformation",
                                                             "ProjectInformation", "MechanicalModeling", "Custom"}

        Private Shared Function StandardName(ByVal SetName As String) As String
            Return If(StandardSets.FirstOrDefault(Function(n) String.Equals(n, SetName, StringComparison.OrdinalIgnoreCase)), SetName)
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                For Each n As String In StandardSets
                    If Not List.Exists(Function(p) String.Equals(p.Name, n, StringComparison.OrdinalIgnoreCase)) Then AddItem(New Properties With {.Name = n})
                Next
                Return List.Count
            End Get
        End Property
    End Class

    ''' <summary>Host type codes of file property values.</summary>
    Partial Public Class [Property]
        Public ReadOnly Property Type As Integer
            Get
                Select Case TypeName
                    Case "Int32", "Int16" : Return 3
                    Case "Double", "Single" : Return 5
                    Case "Boolean" : Return 11
                    Case "DateTime" : Return 64
                End Select
                Return 30
            End Get
        End Property
    End Class

    Partial Public Class Properties
        ''' <summary>Names of the standard properties by their id in their set.</summary>
        Private Shared ReadOnly StandardIds As New Dictionary(Of String, String) From {
            {"SummaryInformation|2", "Title"}, {"SummaryInformation|3", "Subject"}, {"SummaryInformation|4", "Author"},
            {"SummaryInformation|5", "Keywords"}, {"SummaryInformation|6", "Comments"}, {"SummaryInformation|8", "Last Author"},
            {"DocumentSummaryInformation|2", "Category"}, {"ProjectInformation|2", "Document Number"},
            {"ProjectInformation|3", "Revision"}, {"ProjectInformation|4", "Project Name"}, {"MechanicalModeling|3", "Material"}}

        ''' <summary>A standard property by id; the host always has it, so a missing one is added empty.</summary>
        Public Function PropertyByID(ByVal ID As Integer) As [Property]
            Dim PropName As String = StandardIds(Name & "|" & ID)
            Dim p As [Property] = List.Find(Function(x) String.Equals(x.Name, PropName, StringComparison.OrdinalIgnoreCase))
            Return If(p, Add(PropName, ""))
        End Function
    End Class

    Partial Public Class Variables
        ''' <summary>The variables of that name (any case).</summary>
        Public Function Query(ByVal pFindCriterium As String) As VariableList
            Return New VariableList(List.FindAll(Function(v) String.Equals(v.Name, pFindCriterium, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>The variable of that name, or Nothing.</summary>
        Public Function Translate(ByVal VariableName As String) As variable
            Dim found As VariableList = Query(VariableName)
            Return If(found.Count > 0, CType(found.Item(1), variable), Nothing)
        End Function

        ''' <summary>Sets a variable's value, adding the variable when it is missing.</summary>
        Friend Sub SetValue(ByVal VariableName As String, ByVal Value As Double, ByVal UnitsType As Integer)
            Dim v As variable = Translate(VariableName)
            If v Is Nothing Then v = Add(VariableName, "0", UnitsType)
            v.Value = Value
        End Sub
    End Class

    ''' <summary>Result of Variables.Query.</summary>
    Public Class VariableList
        Private ReadOnly _Items As List(Of variable)

        Friend Sub New(ByVal Items As List(Of variable))
            _Items = Items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return _Items(Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>A variable exposed under ExposeName shows its value as that custom property.</summary>
    Partial Public Class variable
        <XmlAttribute, DefaultValue("")> Public ExposeName As String = ""
        Private _Expose As Integer

        <XmlAttribute, DefaultValue(0)> Public Property Expose As Integer
            Get
                Return _Expose
            End Get
            Set(value As Integer)
                _Expose = value
                ShowExposed()
            End Set
        End Property

        Public ReadOnly Property Type As SolidEdgeConstants_VALRETIA.ObjectType
            Get
                Return SolidEdgeConstants_VALRETIA.ObjectType.igVariable
            End Get
        End Property

        Public Function GetComment() As String
            Return Comment
        End Function

        Public Sub SetComment(ByVal NewComment As String)
            Comment = NewComment
        End Sub

        Public Sub GetValue(ByRef Value As Object)
            Value = Me.Value
        End Sub

        Friend Sub ShowExposed()
            If _Expose = 0 OrElse ExposeName = "" OrElse Document Is Nothing Then Return
            Dim custom As Properties = Document.Properties.Item("Custom")
            Dim p As [Property] = custom.List.Find(Function(x) String.Equals(x.Name, ExposeName, StringComparison.OrdinalIgnoreCase))
            If p Is Nothing Then custom.Add(ExposeName, Value) Else p.Value = Value
        End Sub
    End Class

    ''' <summary>
    ''' Evaluates a variable formula: numbers, + - * /, brackets and the names (or exposed names) of
    ''' the document's variables; one pair of enclosing quotes is dropped. An unknown name or a
    ''' malformed formula throws.
    ''' </summary>
    Friend Class VariableFormula
        Private ReadOnly Text As String
        Private ReadOnly Vars As Variables
        Private Pos As Integer

        Private Sub New(ByVal Text As String, ByVal Vars As Variables)
            Me.Text = Text
            Me.Vars = Vars
        End Sub

        Public Shared Function Evaluate(ByVal Formula As String, ByVal Vars As Variables) As Double
            Dim f As String = Formula.Trim
            If f.Length > 1 AndAlso f.StartsWith("""") AndAlso f.EndsWith("""") Then f = f.Substring(1, f.Length - 2)
            Dim p As New VariableFormula(f, Vars)
            Dim result As Double = p.Sum()
            If p.Pos < f.Length Then Throw New FormatException("Formula error at """ & f.Substring(p.Pos) & """: " & Formula)
            Return result
        End Function

        Private Function Sum() As Double
            Dim result As Double = Product()
            Do
                If Take("+"c) Then
                    result += Product()
                ElseIf Take("-"c) Then
                    result -= Product()
                Else
                    Return result
                End If
            Loop
        End Function

        Private Function Product() As Double
            Dim result As Double = Factor()
            Do
                If Take("*"c) Then
                    result *= Factor()
                ElseIf Take("/"c) Then
                    result /= Factor()
                Else
                    Return result
                End If
            Loop
        End Function

        ''' <summary>A negated factor, a bracket, a number or a variable's name.</summary>
        Private Function Factor() As Double
            If Take("-"c) Then Return -Factor()
            If Take("("c) Then
                Dim result As Double = Sum()
                If Not Take(")"c) Then Throw New FormatException("Missing "")"" in formula: " & Text)
                Return result
            End If
            Dim start As Integer = Pos
            While Pos < Text.Length AndAlso (Char.IsLetterOrDigit(Text(Pos)) OrElse Text(Pos) = "_"c OrElse Text(Pos) = "."c)
                Pos += 1
            End While
            Dim word As String = Text.Substring(start, Pos - start)
            Dim number As Double
            If Double.TryParse(word, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number
            Dim v As variable = Vars.List.Find(Function(x) word <> "" AndAlso (String.Equals(x.Name, word, StringComparison.OrdinalIgnoreCase) OrElse
                                                                               String.Equals(x.ExposeName, word, StringComparison.OrdinalIgnoreCase)))
            If v Is Nothing Then Throw New ArgumentException("Unknown name """ & word & """ in formula: " & Text)
            Return v.Value
        End Function

        ''' <summary>Skips blanks; takes the character c when it comes next.</summary>
        Private Function Take(ByVal c As Char) As Boolean
            While Pos < Text.Length AndAlso Char.IsWhiteSpace(Text(Pos))
                Pos += 1
            End While
            If Pos >= Text.Length OrElse Text(Pos) <> c Then Return False
            Pos += 1
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The document's units per unit type (a missing type is shown in the database unit).
    ''' FormatUnit writes a value given in database units in the document's unit.
    ''' </summary>
    Partial Public Class UnitsOfMeasure
        Inherits HostCollection(Of UnitOfMeasure)

        ''' <summary>The unit of a unit type; a type the file lacks gets the database unit.</summary>
        Public Overrides ReadOnly Property Item(ByVal UnitType As Object) As UnitOfMeasure
            Get
                Dim u As UnitOfMeasure = List.Find(Function(x) x.Type = CInt(UnitType))
                Return If(u, AddItem(New UnitOfMeasure With {.Type = CInt(UnitType)}))
            End Get
        End Property

        Public Function FormatUnit(ByVal UnitType As Integer, ByVal Value As Double, Optional ByVal PrecisionConstant As Object = Nothing) As Object
            Dim u As UnitOfMeasure = Item(UnitType)
            Return (Math.Round(Value * u.Factor, u.Digits).ToString(CultureInfo.InvariantCulture) & " " & u.Name).Trim
        End Function
    End Class

    ''' <summary>One unit: type, host unit code, shown name, factor from the database unit, decimal places.</summary>
    Partial Public Class UnitOfMeasure
        Inherits HostObject

        <XmlAttribute> Public Type As Integer
        <XmlAttribute> Public Units As Integer
        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public Factor As Double = 1
        <XmlAttribute> Public Digits As Integer = 2
    End Class

    ''' <summary>
    ''' Material tables: every "*.mtl" file in the folder of CADHOST_MATERIALS is a library of
    ''' lines "Name=density in kg/m^3". Applied materials make the most recently used list;
    ''' Favorites.txt there names the favorites.
    ''' </summary>
    Public Class MatTable
        Private ReadOnly _Mru As New List(Of String)

        Private ReadOnly Property Folder As String
            Get
                Return If(System.Environment.GetEnvironmentVariable("CADHOST_MATERIALS"), "")
            End Get
        End Property

        Private Function Library(ByVal TableName As String) As Dictionary(Of String, Double)
            Dim lib1 As New Dictionary(Of String, Double)
            For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(Folder, TableName & ".mtl"))
                Dim parts() As String = line.Split("="c)
                If parts(0).Trim <> "" Then lib1(parts(0).Trim) = If(parts.Length > 1, Double.Parse(parts(1), CultureInfo.InvariantCulture), 0)
            Next
            Return lib1
        End Function

        Public Sub GetMaterialLibraryFileList(ByRef MaterialLibList As Object, ByRef NumMaterialLibraries As Integer)
            Dim files() As String = If(IO.Directory.Exists(Folder), IO.Directory.GetFiles(Folder, "*.mtl"), New String() {})
            Array.Sort(files)
            MaterialLibList = files
            NumMaterialLibraries = files.Length
        End Sub

        Public Sub GetMaterialListFromLibrary(ByVal LibraryName As String, ByRef NumMaterials As Integer, ByRef MaterialList As Object)
            Dim names() As String = Library(LibraryName).Keys.ToArray
            MaterialList = names
            NumMaterials = names.Length
        End Sub

        Public Sub GetMRUMaterialList(ByRef LibraryList As Object, ByRef MaterialList As Object, ByRef NumMaterials As Integer)
            MaterialList = _Mru.ToArray
            NumMaterials = _Mru.Count
        End Sub

        ''' <summary>Lines "library|material" of Favorites.txt; a favorite missing from its library is an error.</summary>
        Public Sub GetFavoriteMaterialList(ByRef LibraryList As Object, ByRef MaterialList As Object, ByRef NumMaterials As Integer)
            Dim FavFile As String = IO.Path.Combine(Folder, "Favorites.txt")
            Dim Favs() As String = If(IO.File.Exists(FavFile), IO.File.ReadAllLines(FavFile).Where(Function(l) l.Contains("|")).ToArray, New String() {})
            Dim Libs(Favs.Length - 1), Mats(Favs.Length - 1) As String
            For i As Integer = 0 To Favs.Length - 1
                Libs(i) = Favs(i).Split("|"c)(0).Trim
                Mats(i) = Favs(i).Split("|"c)(1).Trim
                If Not Library(Libs(i)).ContainsKey(Mats(i)) Then Throw New ArgumentException("Material not found: " & Mats(i))
            Next
            LibraryList = Libs
            MaterialList = Mats
            NumMaterials = Mats.Length
        End Sub

        ''' <summary>Gives a part the material and density of the first library that has it.</summary>
        Public Sub ApplyMaterial(ByVal Document As Object, ByVal MaterialName As String)
            Dim names() As String = Nothing
            GetMaterialLibraryFileList(names, 0)
            For Each f As String In names
                Dim lib1 = Library(IO.Path.GetFileNameWithoutExtension(f))
                If lib1.ContainsKey(MaterialName) Then
                    Document.SetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igMaterial, MaterialName)
                    Document.SetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igDensity, lib1(MaterialName))
                    _Mru.Remove(MaterialName)
                    _Mru.Insert(0, MaterialName)
                    Return
                End If
            Next
            Throw New ArgumentException("Material not found: " & MaterialName)
        End Sub
    End Class

End Namespace

Namespace SolidEdgeConstants_VALRETIA
    Public Enum ObjectType
        igDimension = 1
        igVariable = 2
        igOcc2dObject = 3
        igReference2dObject = 4
        igCoordinateSystem = 5
    End Enum
End Namespace
