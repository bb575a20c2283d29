' Stand-in for the CAD host's framework API (namespace SolidEdgeFramework_VALRETIA): a plain
' application that holds documents, environments with command bars, the add-in object it hands to an
' add-in, and application events raised when documents are opened, saved or printed and commands run.
' Only the members this project calls; documents are files of the stand-in's own XML format
' (see HostPersistence.vb).
Imports System.Xml.Serialization

Namespace SolidEdgeFramework_VALRETIA

#Region "Enums"
    Public Enum SeConnectMode
        seConnectAtStartup = 0
        seConnectByUser = 1
        seConnectExternally = 2
    End Enum

    Public Enum SeDisconnectMode
        seDisconnectAtShutdown = 0
        seDisconnectByUser = 1
        seDisconnectExternally = 2
    End Enum

    Public Enum SeControlType
        seControlTypeButton = 1
    End Enum

    Public Enum SeButtonStyle
        seButtonAutomatic = 0
        seButtonIcon = 1
        seButtonCaption = 2
        seButtonIconAndCaption = 3
        seButtonIconAndCaptionBelow = 5
    End Enum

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
#End Region

#Region "Add-in"
    Public Interface ISolidEdgeAddIn
        Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As SeConnectMode, ByVal AddInInstance As AddIn)
        Sub OnDisconnection(ByVal DisconnectMode As SeDisconnectMode)
        Sub OnCommand(ByVal CommandID As Integer)
        Sub OnCommandUpdateUI(ByVal CommandID As Integer, ByRef nCmdFlags As Integer, ByRef MenuItemText As String, ByRef nIDBitmap As Integer)
        Sub OnCommandHelp(ByVal hFrameWindow As Integer, ByVal nHelpCmdID As Integer, ByVal nCmdID As Integer)
    End Interface

    Public Interface ISEAddInEvents_Event
        Event CommandTerminate()
    End Interface

    ''' <summary>The add-in object the host hands to an add-in, with the commands it was given.</summary>
    Public Class AddIn
        Implements ISEAddInEvents_Event

        Public Event CommandTerminate() Implements ISEAddInEvents_Event.CommandTerminate
        Public Property GUID As String = ""
        Public Property GuiVersion As Integer
        Public Property Description As String = ""
        Public Property Visible As Boolean
        Private ReadOnly HostApplication As Application

        Public Sub New(ByVal App As Application)
            HostApplication = App
        End Sub

        Public ReadOnly Property AddInEvents As Object
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Hands the add-in's commands for one environment to the host. Each name is
        ''' "internal name" LF "caption" LF further texts; a button is made per command id.
        ''' </summary>
        Public Sub SetAddInInfo(ByVal ResourceHandle As Integer, ByVal EnvironmentCatID As String, ByVal CategoryName As String,
                                ByVal NumberOfCommands As Integer, ByRef CommandNames() As String, ByRef CommandIDs() As Integer)
            ' In this stub ResourceHandle is unused and the CommandIDs array comes back as it was
            ' passed in, whereas the host writes the command ids it assigned back into that array.
            Dim bars As CommandBars = HostApplication.Environments.Item(EnvironmentCatID).CommandBars
            bars.Category = CategoryName
            For i As Integer = 0 To NumberOfCommands - 1
                Dim texts() As String = CommandNames(i).Split(CChar(vbLf))
                bars.Buttons.Add(New CommandBarButton With {.Id = CommandIDs(i), .Name = texts(0),
                                 .Caption = If(texts.Length > 1, texts(1), texts(0))})
            Next
        End Sub

        Friend Sub RaiseCommandTerminate()
            RaiseEvent CommandTerminate()
        End Sub
    End Class
#End Region

#Region "Environments and command bars"
    Public Class Environment
        Public Property Name As String
        Public Property CATID As String
        Public ReadOnly Property CommandBars As New CommandBars
    End Class

    Public Class Environments
        Implements IEnumerable
        Private ReadOnly _List As New List(Of Environment)

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property

        ''' <summary>By 1-based index, by name or by category id (any case).</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Environment
            Get
                If TypeOf Index Is String Then
                    Return _List.Find(Function(e) String.Equals(e.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) _
                                                OrElse String.Equals(e.CATID, CStr(Index), StringComparison.OrdinalIgnoreCase))
                End If
                Return _List(CInt(Index) - 1)
            End Get
        End Property

        Friend Sub Add(ByVal Name As String, ByVal CatId As String)
            _List.Add(New Environment With {.Name = Name, .CATID = CatId.ToLower})
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _List.GetEnumerator()
        End Function
    End Class

    Public Class CommandBars
        Public Property Category As String = ""
        Public ReadOnly Property Buttons As New List(Of CommandBarButton)

        ''' <summary>The button of a command id, or Nothing.</summary>
        Public Function FindControl(ByVal Type As SeControlType, ByVal Id As Integer, ByVal Tag As Object, ByVal Visible As Object) As Object
            Return Buttons.Find(Function(b) b.Id = Id)
        End Function
    End Class

    Public Class CommandBarButton
        Public Property Id As Integer
        Public Property Name As String
        Public Property Caption As String
        Public Property Style As SeButtonStyle
        Public Property HelpFile As String = ""
        Public Property HelpContextId As Integer
        Public Property FacePath As String = ""

        ''' <summary>Takes the icon file; a missing file leaves the face empty.</summary>
        Public Sub LoadFace(ByVal FileName As String)
            FacePath = If(IO.File.Exists(FileName), FileName, "")
        End Sub
    End Class
#End Region

#Region "Application"
    Public Interface ISEApplicationEvents_Event
        Event AfterDocumentOpen(ByVal theDocument As Object)
        Event AfterNewDocumentOpen(ByVal theDocument As Object)
        Event BeforeDocumentSave(ByVal theDocument As Object)
        Event AfterDocumentSave(ByVal theDocument As Object)
        Event BeforeDocumentPrint(ByVal theDocument As Object, ByVal hDC As Integer, ByRef ModelToDC As Double, ByRef Rect As Integer)
        Event BeforeCommandRun(ByVal theCommandID As Integer)
        Event AfterCommandRun(ByVal theCommandID As Integer)
        Event AfterDocumentChange(ByVal theDocument As Object)
    End Interface

    ''' <summary>The application's event source; the stand-in raises its events itself.</summary>
    Public Class ApplicationEvents
        Implements ISEApplicationEvents_Event

        Public Event AfterDocumentOpen(ByVal theDocument As Object) Implements ISEApplicationEvents_Event.AfterDocumentOpen
        Public Event AfterNewDocumentOpen(ByVal theDocument As Object) Implements ISEApplicationEvents_Event.AfterNewDocumentOpen
        Public Event BeforeDocumentSave(ByVal theDocument As Object) Implements ISEApplicationEvents_Event.BeforeDocumentSave
        Public Event AfterDocumentSave(ByVal theDocument As Object) Implements ISEApplicationEvents_Event.AfterDocumentSave
        Public Event BeforeDocumentPrint(ByVal theDocument As Object, ByVal hDC As Integer, ByRef ModelToDC As Double, ByRef Rect As Integer) Implements ISEApplicationEvents_Event.BeforeDocumentPrint
        Public Event BeforeCommandRun(ByVal theCommandID As Integer) Implements ISEApplicationEvents_Event.BeforeCommandRun
        Public Event AfterCommandRun(ByVal theCommandID As Integer) Implements ISEApplicationEvents_Event.AfterCommandRun
        Public Event AfterDocumentChange(ByVal theDocument As Object) Implements ISEApplicationEvents_Event.AfterDocumentChange

        Friend Sub OnOpen(ByVal d As Object, ByVal IsNew As Boolean)
            If IsNew Then RaiseEvent AfterNewDocumentOpen(d) Else RaiseEvent AfterDocumentOpen(d)
        End Sub
        Friend Sub OnSave(ByVal d As Object, ByVal Before As Boolean)
            If Before Then RaiseEvent BeforeDocumentSave(d) Else RaiseEvent AfterDocumentSave(d)
        End Sub
        Friend Sub OnPrint(ByVal d As Object)
            RaiseEvent BeforeDocumentPrint(d, 0, 1.0, 0)
        End Sub
        Friend Sub OnCommand(ByVal Id As Integer, ByVal Before As Boolean)
            If Before Then RaiseEvent BeforeCommandRun(Id) Else RaiseEvent AfterCommandRun(Id)
        End Sub
        Friend Sub OnChange(ByVal d As Object)
            RaiseEvent AfterDocumentChange(d)
        End Sub
    End Class

    ''' <summary>
    ''' The host application. Version comes from the install data setting; the environments are the
    ''' host's twelve; the active environment follows the active document's type.
    ''' </summary>
    Partial Public Class Application
        Public ReadOnly Property Documents As Documents
        Public ReadOnly Property Environments As New Environments
        Public ReadOnly Property ApplicationEvents As Object
            Get
                Return Events
            End Get
        End Property
        Public ReadOnly Events As New ApplicationEvents
        Public Property Visible As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property StatusBar As String = ""
        Public Property ScreenUpdating As Boolean = True
        Public Property Interactive As Boolean = True
        Private _ActiveDocument As SolidEdgeDocument
        Private _ActiveEnvironment As String

        Public Sub New()
            Documents = New Documents(Me)
            Environments.Add("Part", "{26618396-09D6-11d1-BA07-080036230602}")
            Environments.Add("Sync Part", "{D9B0BB85-3A6C-4086-A0BB-88A1AAD57A58}")
            Environments.Add("Assembly", "{26618395-09D6-11d1-BA07-080036230602}")
            Environments.Add("Sync Assembly", "{2C3C2A72-3A4A-471d-98B5-E3A8CFA4A2BF}")
            Environments.Add("SheetMetal", "{26618398-09D6-11D1-BA07-080036230602}")
            Environments.Add("Sync SheetMetal", "{9CBF2809-FF80-4dbc-98F2-B82DABF3530F}")
            Environments.Add("Sketch", "{0DDABC90-125E-4cfe-9CB7-DC97FB74CCF4}")
            Environments.Add("3DSketch", "{07F05BA4-18CD-4B87-8E2F-49864E71B41F}")
            Environments.Add("Draft", "{08244193-B78D-11D2-9216-00C04F79BE98}")
            Environments.Add("Drawing View Edit", "{8DBC3B5F-02D6-4241-BE96-B12EAF83FAE6}")
            Environments.Add("2D Model", "{F6031120-7D99-48a7-95FC-EEE8038D7996}")
            Environments.Add("Edit Block View", "{892A1CDA-12AE-4619-BB69-C5156C929832}")
        End Sub

        ''' <summary>"major.minor.build.revision" with the major version of the install data setting.</summary>
        Public ReadOnly Property Version As String
            Get
                ' The minor, build and revision parts are fixed at zeros in this stub, while the
                ' host reports the numbers of its installed release.
                Return SolidEdgeInstallData_VALRETIA.HostSettings.MajorVersion & ".00.00.0000"
            End Get
        End Property

        ''' <summary>A change of the active document raises AfterDocumentChange.</summary>
        Public Property ActiveDocument As Object
            Get
                Return _ActiveDocument
            End Get
            Set(value As Object)
                Dim changed As Boolean = value IsNot _ActiveDocument
                _ActiveDocument = CType(value, SolidEdgeDocument)
                _ActiveEnvironment = Nothing
                If changed Then Events.OnChange(_ActiveDocument)
            End Set
        End Property

        Public ReadOnly Property ActiveDocumentType As DocumentTypeConstants
            Get
                Return If(_ActiveDocument Is Nothing, DocumentTypeConstants.igUnknownDocument, _ActiveDocument.Type)
            End Get
        End Property

        ''' <summary>The environment name; by default the one of the active document's type.</summary>
        Public Property ActiveEnvironment As String
            Get
                If _ActiveEnvironment IsNot Nothing Then Return _ActiveEnvironment
                Select Case ActiveDocumentType
                    Case DocumentTypeConstants.igPartDocument : Return "Part"
                    Case DocumentTypeConstants.igAssemblyDocument : Return "Assembly"
                    Case DocumentTypeConstants.igSheetMetalDocument : Return "SheetMetal"
                    Case DocumentTypeConstants.igDraftDocument : Return "Draft"
                End Select
                Return ""
            End Get
            Set(value As String)
                _ActiveEnvironment = value
            End Set
        End Property

        ''' <summary>Runs a host command: BeforeCommandRun, then AfterCommandRun.</summary>
        Public Sub StartCommand(ByVal CommandID As Integer)
            ' No command is carried out in this stub: StartCommand only raises BeforeCommandRun
            ' and then AfterCommandRun with the same id, whereas the host actually starts the
            ' command.
            Events.OnCommand(CommandID, True)
            Events.OnCommand(CommandID, False)
        End Sub

        Public Sub DoIdle()
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class

    ''' <summary>Open documents; Open reads a stand-in document file, Add makes a new document.</summary>
    Public Class Documents
        Implements IEnumerable
        Private ReadOnly _App As Application
        Private ReadOnly _List As New List(Of SolidEdgeDocument)

        Friend Sub New(ByVal App As Application)
            _App = App
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return _List(Index - 1)
            End Get
        End Property

        Public Function Open(ByVal Filename As String) As Object
            Dim doc As SolidEdgeDocument = _List.Find(Function(d) String.Equals(d.FullName, IO.Path.GetFullPath(Filename)))
            If doc Is Nothing Then
                doc = HostStorage.Load(Filename)
                doc.FullName = IO.Path.GetFullPath(Filename)
                Register(doc)
                _App.ActiveDocument = doc
                _App.Events.OnOpen(doc, False)
            Else
                _App.ActiveDocument = doc
            End If
            Return doc
        End Function

        ''' <summary>A new document of the type named by the ProgID, e.g. "SolidEdge.DraftDocument" (with a working sheet "Sheet1").</summary>
        Public Function Add(ByVal ProgID As String) As Object
            Dim doc As SolidEdgeDocument = CType(Activator.CreateInstance(HostStorage.TypeByName(ProgID.Substring(ProgID.LastIndexOf("."c) + 1))), SolidEdgeDocument)
            If TypeOf doc Is SolidEdgeDraft_VALRETIA.DraftDocument Then CType(doc, SolidEdgeDraft_VALRETIA.DraftDocument).Sheets.AddSheet("Sheet1")
            HostStorage.Attach(doc, Nothing, doc)
            doc.Name = "Document" & (_List.Count + 1)
            Register(doc)
            _App.ActiveDocument = doc
            _App.Events.OnOpen(doc, True)
            Return doc
        End Function

        Private Sub Register(ByVal doc As SolidEdgeDocument)
            doc.Application = _App : doc.Parent = _App
            _List.Add(doc)
        End Sub

        Friend Sub Remove(ByVal doc As SolidEdgeDocument)
            _List.Remove(doc)
            If _App.ActiveDocument Is doc Then _App.ActiveDocument = If(_List.Count > 0, _List(_List.Count - 1), Nothing)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of SolidEdgeDocument)(_List).GetEnumerator()
        End Function
    End Class
#End Region

#Region "Documents"
    ''' <summary>
    ''' Base of every document: type, file properties by set, variables. Saving raises the
    ''' application's BeforeDocumentSave and AfterDocumentSave around writing the file.
    ''' </summary>
    Partial Public Class SolidEdgeDocument
        Inherits HostObject

        <XmlAttribute> Public Type As DocumentTypeConstants
        Public Properties As New PropertySets
        Public Variables As New Variables
        Private _FullName As String = ""
        Private _Name As String = ""
        <XmlIgnore> Public Application As Application
        <XmlIgnore> Public [ReadOnly] As Boolean
        <XmlIgnore> Public Dirty As Boolean

        <XmlIgnore> Public Property FullName As String
            Get
                Return _FullName
            End Get
            Set(value As String)
                _FullName = value
                _Name = IO.Path.GetFileName(value)
            End Set
        End Property

        <XmlIgnore> Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        <XmlIgnore> Public ReadOnly Property Path As String
            Get
                Return If(_FullName = "", "", IO.Path.GetDirectoryName(_FullName))
            End Get
        End Property

        Public Sub Save()
            If Application IsNot Nothing Then Application.Events.OnSave(Me, True)
            OnSaving()
            HostStorage.Save(Me, _FullName)
            Dirty = False
            If Application IsNot Nothing Then Application.Events.OnSave(Me, False)
        End Sub

        Public Sub SaveAs(ByVal NewName As String)
            FullName = IO.Path.GetFullPath(NewName)
            Save()
        End Sub

        ''' <summary>Printing only raises BeforeDocumentPrint.</summary>
        Public Sub PrintOut()
            ' Nothing is printed in this stub; only BeforeDocumentPrint is raised, with a device
            ' context of 0, a model-to-device scale of 1.0 and a rectangle of 0, while the host
            ' prints the document.
            If Application IsNot Nothing Then Application.Events.OnPrint(Me)
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            If Application IsNot Nothing Then Application.Documents.Remove(Me)
        End Sub

        Public Sub Activate()
            If Application IsNot Nothing Then Application.ActiveDocument = Me
        End Sub
    End Class

    ''' <summary>The property sets of a document (SummaryInformation, Custom, ...).</summary>
    Public Class PropertySets
        Inherits HostCollection(Of Properties)

        ''' <summary>A set by name is made when first asked for.</summary>
        Public Overrides ReadOnly Property Item(ByVal Index As Object) As Properties
            Get
                If TypeOf Index Is String AndAlso Not List.Exists(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase)) Then
                    AddItem(New Properties With {.Name = StandardName(CStr(Index))})
                End If
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' An empty body in this stub; in the host, Save on the property sets writes pending
        ''' property changes to the document.
        ''' </summary>
        Public Sub Save()
        End Sub
    End Class

    ''' <summary>One property set.</summary>
    Public Class Properties
        Inherits HostCollection(Of [Property])

        Public Name As String = ""

        Public Function Add(ByVal Name As String, ByVal Value As Object) As [Property]
            List.RemoveAll(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
            Return AddItem(New [Property] With {.Name = Name, .Value = Value})
        End Function

        ''' <summary>
        ''' Empty here as well, unlike the host, where saving a property set commits its changed
        ''' values.
        ''' </summary>
        Public Sub Save()
        End Sub

        Protected Overrides Sub WriteAttributes(ByVal w As Xml.XmlWriter)
            w.WriteAttributeString("Name", Name)
        End Sub

        Protected Overrides Sub ReadAttributes(ByVal r As Xml.XmlReader)
            Name = r.GetAttribute("Name")
        End Sub
    End Class

    ''' <summary>A file property; stored as its type name and its text.</summary>
    Public Class [Property]
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute("Type")> Public TypeName As String = "String"
        <XmlText> Public Text As String = ""

        <XmlIgnore> Public Property Value As Object
            Get
                Select Case TypeName
                    Case "Double" : Return Double.Parse(Text, Globalization.CultureInfo.InvariantCulture)
                    Case "Int32" : Return Integer.Parse(Text, Globalization.CultureInfo.InvariantCulture)
                    Case "Boolean" : Return Boolean.Parse(Text)
                    Case "DateTime" : Return DateTime.Parse(Text, Globalization.CultureInfo.InvariantCulture)
                End Select
                Return Text
            End Get
            Set(value As Object)
                If value Is Nothing Then value = ""
                TypeName = value.GetType.Name
                Text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property

        Public Sub Delete()
            CType(Parent, Properties).RemoveItem(Me)
        End Sub
    End Class

    ''' <summary>The variables of a document.</summary>
    Public Class Variables
        Inherits HostCollection(Of variable)

        ''' <summary>A plain number gives the variable that value and no formula; anything else is its formula.</summary>
        Public Function Add(ByVal pName As String, ByVal pFormula As String, Optional ByVal UnitsType As Object = Nothing) As variable
            Dim v As variable = AddItem(New variable With {.Name = pName, .UnitsType = If(UnitsType Is Nothing, 0, CInt(UnitsType))})
            If Not Double.TryParse(pFormula, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v.Value) Then v.Formula = pFormula
            Return v
        End Function
    End Class

    ''' <summary>
    ''' A variable: name, value (database units), formula ("" for a plain value), comment, unit type.
    ''' Setting a formula evaluates it over the document's variables (see VariableFormula); the file
    ''' keeps both, so a formula read back keeps its value.
    ''' </summary>
    Public Class variable
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public Value As Double
        <XmlAttribute> Public Comment As String = ""
        <XmlAttribute> Public UnitsType As Integer
        Private _Formula As String = ""

        <XmlAttribute, ComponentModel.DefaultValue("")> Public Property Formula As String
            Get
                Return _Formula
            End Get
            Set(value As String)
                If value <> "" AndAlso Document IsNot Nothing Then Me.Value = VariableFormula.Evaluate(value, Document.Variables)
                _Formula = value
            End Set
        End Property

        <XmlIgnore> Public Property DisplayName As String
            Get
                Return Name
            End Get
            Set(value As String)
                Name = value
            End Set
        End Property

        Public Sub Delete()
            CType(Parent, Variables).RemoveItem(Me)
        End Sub
    End Class
#End Region

End Namespace
