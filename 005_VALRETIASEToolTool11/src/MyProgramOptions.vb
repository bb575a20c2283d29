' Loads and saves this tool's settings through a ProgramOptions instance and stores typed objects
' as XML on draft sheets. The constructor creates the options object, sets the global path and
' calls InitProfiles. InitProfiles registers a per-user private properties object and points it at
' the user's application data folder. It then loads a shared global file only when GlobalPath is
' non-empty and the file exists. The sheet helpers pair up: SaveAttributesToSheet writes with
' PrivatePropertiesToXmlString, and ReadAttributesFromSheet reads back with FromXmlString, using
' the same attribute list and attribute names.
Option Strict Off
Option Explicit On

Imports VALRETIA.Framework.Config

Friend Class MyProgramOptions

    ''' <summary>
    ''' Holds the file paths and the registered option objects; the constructor creates it first,
    ''' because the PrivateConfig setter registers nothing while it is Nothing.
    ''' </summary>
    Friend options As ProgramOptions

    Friend Property PrivateConfig() As ToolPrivateProperties
        Get
            Return _privateConfig
        End Get
        Set(ByVal value As ToolPrivateProperties)
            ' The previous object is kept so it can be unregistered before the new one is added,
            ' leaving one private option registered after each swap.
            Dim PreviousConfig As ToolPrivateProperties = _privateConfig
            _privateConfig = value

            If Not options Is Nothing And Not _privateConfig Is Nothing Then
                options.RemovePrivateOption(PreviousConfig)

                options.AddPrivateOption(_privateConfig)
            End If

        End Set
    End Property


    Dim _privateConfig As ToolPrivateProperties
    Dim _globalConfig As ToolGlobalProperties
    ''' <summary>
    ''' Stays False unless InitProfiles finds the global file and options reports it initialized.
    ''' </summary>
    Dim _GlobalPrefFound As Boolean = False

    Dim _GlobalPath As String

       Public Const ATTRIBUTE_LIST_NAME_UI_SURFACE As String = "UISurfaceDlg"
    Public Const ATTRIBUTE_NAME_PRODUCTION_METHOD_LIST As String = "ListProductionMethod"
    Public Const ATTRIBUTE_NAME_SURFACE_ROUGHNESS_LIST As String = "ListSurfaceRoughness"
    Public Const ATTRIBUTE_NAME_PRODUCTION_METHOD_LAST_SELECTION As String = "ProductionMethodLastSel"
    Public Const ATTRIBUTE_NAME_SURFACE_ROUGHNESS_LAST_SELECTION As String = "SurfaceRoughnessLastSel"
    Public Const ATTRIBUTE_NAME_SYMBOL_LAST_SELECTION As String = "SymbolLastSel"

    Public Const ATTRIBUTE_LIST_NAME_SYM_COL As String = "SymColDefault"
    Public Const ATTRIBUTE_NAME_START_POS_DIFF As String = "SymbolPosDiff"

    Private Const MY_NAME As String = "SymCol"
    Friend Const GLOBAL_CONFIG_FILE_Name As String = "SymCol.xml"
    Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"
    Private Const PRIVATE_CONFIG_FILE_NAME As String = "SymCol.xml"
    Private Const ATTR_LIST_NAME As String = "PBUSEToolsSym"
    Private Const ATTR_NAME_TOL_TAB As String = "SymColAttributes"

    Friend Property GlobalPath() As String
        Get
            Return _GlobalPath
        End Get
        Set(ByVal value As String)
            _GlobalPath = value
        End Set
    End Property

    Friend ReadOnly Property GlobalConfig() As ToolGlobalProperties
        Get
            Return _globalConfig
        End Get
    End Property

    Friend ReadOnly Property HasGlobalPrefs() As Boolean
        Get
            Return _GlobalPrefFound
        End Get
    End Property


    ''' <summary>
    ''' The order matters: options must exist before InitProfiles assigns PrivateConfig, and
    ''' GlobalPath must be set before InitProfiles reads it.
    ''' </summary>
    Sub New(ByVal GPath As String)
        options = New ProgramOptions(MY_NAME)
        options.GlobalOptType = ProgramOptions.OptTypeGlobal.SEOccurrence
        options.PrivateOptType = ProgramOptions.OptTypePrivate.OSUser
        GlobalPath = GPath
        InitProfiles()
    End Sub

    Private Sub InitProfiles()
        ' Assigned through the property so the new object is registered with options before
        ' InitializePrivate loads data into it.
        PrivateConfig = New ToolPrivateProperties

        ' The per-user file lives under the roaming application data folder, for example
        ' "<AppData>\VALRETIA\VALRETIA_Tools".
        options.PrivatePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\" + PRIVATE_CONFIG_FILE_SUB_PATH

        options.InitializePrivate()

        '---------------------------------
        '---initialize global

        If GlobalPath <> "" Then
            options.GlobalFileName = GlobalPath + "\" + Me.GLOBAL_CONFIG_FILE_Name

            If IO.File.Exists(options.GlobalFileName) Then
                _globalConfig = New ToolGlobalProperties
                ' The global object is registered before InitializeGlobal runs so that the call
                ' has a target to fill.
                options.AddGlobalOption(_globalConfig)

                options.InitializeGlobal(False)
                _GlobalPrefFound = options.GlobalInitialized
            End If
        End If
    End Sub

    Sub ReadMyUserChanges()
        options.ReadUserChanges()
    End Sub

    Sub SaveMyUserChanges()
        options.SaveUserChanges()
    End Sub

    ''' <summary>
    ''' Returns the default of T, which is Nothing for reference types, when the list holds no
    ''' attributes or when the stored text cannot be deserialized as T.
    ''' </summary>
    Public Function ReadAttributesFromSheet(Of T)(ByVal DftSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal attributeListName As String, ByVal attributeName As String) As T
        Dim MySEAttributes As SE_Attributes = New SE_Attributes

        MySEAttributes.AttributeListName = attributeListName

        If MySEAttributes.AttributesCount(DftSheet) > 0 Then
            Dim strToolSettings As String = MySEAttributes.GetAttributeByName(DftSheet, attributeName)

            Try
                ReadAttributesFromSheet = FromXmlString(Of T)(strToolSettings)
            Catch ex As Exception
                ReadAttributesFromSheet = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' A Nothing sheet returns silently; otherwise the XML text of obj replaces or creates the
    ''' named attribute in the named list.
    ''' </summary>
    Public Sub SaveAttributesToSheet(Of T)(ByVal DftSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal attributeListName As String, ByVal attributeName As String, ByVal obj As T)
        Dim MySEAttributes As SE_Attributes = New SE_Attributes
        Dim strToolSettings As String

        If DftSheet Is Nothing Then Exit Sub

        MySEAttributes.AttributeListName = attributeListName

        strToolSettings = PrivatePropertiesToXmlString(Of T)(obj)

        MySEAttributes.SetAttributeByName(DftSheet, attributeName, strToolSettings)
    End Sub

    Public Sub ClearAttributesFromSheet(ByVal DftSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal attributeListName As String, ByVal attributeName As String)
        Dim MySEAttributes As SE_Attributes = New SE_Attributes

        If DftSheet Is Nothing Then Exit Sub

        MySEAttributes.AttributeListName = attributeListName
        MySEAttributes.DeleteAttributeByName(DftSheet, attributeName)
    End Sub
    
    ''' <summary>
    ''' When the list has no attributes the If body is skipped and the function returns the Boolean
    ''' default, False.
    ''' </summary>
    Public Function HasAttributesOnSheet(ByVal DftSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal attributeListName As String, ByVal attributeName As String) As Boolean
        Dim MySEAttributes As SE_Attributes = New SE_Attributes
        Dim iValueType As Integer

        MySEAttributes.AttributeListName = attributeListName

        If MySEAttributes.AttributesCount(DftSheet) > 0 Then
            Return MySEAttributes.IsAttributePresent(DftSheet, attributeName, iValueType)
        End If
    End Function

    ''' <summary>
    ''' A serializer error is shown to the user in a message box and yields Nothing instead of an
    ''' exception.
    ''' </summary>
    Public Function PrivatePropertiesToXmlString(Of T)(ByVal obj As T) As String
        Try
            Dim serializerForSession As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(T))
            Dim stringWriter As New System.IO.StringWriter()

            serializerForSession.Serialize(stringWriter, obj)
            stringWriter.Close()

            PrivatePropertiesToXmlString = stringWriter.ToString()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error xml serializer")
            PrivatePropertiesToXmlString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' In VB, Nothing compares equal to "", so both give the default of T; malformed XML throws
    ''' from Deserialize, and ReadAttributesFromSheet catches that.
    ''' </summary>
    Friend Function FromXmlString(Of T)(ByVal serialString As String) As T
        Dim serializerxml As New System.Xml.Serialization.XmlSerializer(GetType(T))
        Dim stringReaderxml As System.IO.StringReader

        If serialString = "" Then
            Return Nothing
        End If

        stringReaderxml = New System.IO.StringReader(serialString)

        Dim Result As T

        Result = CType(serializerxml.Deserialize(stringReaderxml), T)
        stringReaderxml.Close()

        Return Result
    End Function
End Class
