' Reads, writes, tests and deletes document properties on a late-bound document object, whose
' Properties() call returns a set of named property collections. Name lookups in the built-in sets
' also try the other-language spelling from GetForeinPropertyname. Enum-based lookups first choose
' a set with GetPropCollByID and then take a property by ID or by position. Each routine that does
' its own lookup gets the PropertySets, then the Properties, then the Property, and passes all
' three to ReleaseCOM at the end, between g_Logging.IndentLog and UnindentLog. For the
' custom-property helpers, a leading "!" on the name means the name without it, and
' SetDocCustomProperty treats such a name as a delete request.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports SolidEdgeFramework_VALRETIA

Module SEPropertyFunctions

#Region "DECLARATIONS"

    ''' <summary>
    ''' Members run from 0 to 22 in order. GetPropCollByID maps each member to the property set that
    ''' holds it, and GetDocPropertyByID maps it to a property ID or an item position inside that
    ''' set.
    ''' </summary>
    Friend Enum epbuFileProperties
        sePropsCategory = 0
        sePropsManager
        sePropsCompany
        sePropsSavingApplication
        sePropsStatus
        sePropsUsername
        sePropsCreationLocale
        sePropsDocumentID
        sePropsHardware
        sePropsMaterial
        sePropsDocumentNumber
        sePropsRevision
        sePropsProjectName
        sePropsTitle
        sePropsSubject
        sePropsAuthor
        sePropsKeywords
        sePropsComments
        sePropsTemplate
        sePropsLastAuthor
        sePropsCreationDate
        sePropsLastSaveDate
        sePropsApplicationName
    End Enum

    ''' <summary>
    ''' Set names and property names. Each _D constant is paired with an _E constant, and
    ''' GetForeinPropertyname and GetGermanPropertyname translate between the two spellings of each
    ''' pair. Some pairs, such as Manager, Revision and Material, are spelled the same in both.
    ''' </summary>
    Public Const SUMMARY_COLLECTION As String = "SummaryInformation"
    Public Const SUMMARY_TITEL_D As String = "Titel"
    Public Const SUMMARY_TITEL_E As String = "Title"
    Public Const SUMMARY_THEMA_D As String = "Thema"
    Public Const SUMMARY_THEMA_E As String = "Subject"
    Public Const SUMMARY_AUTOR_D As String = "Autor"
    Public Const SUMMARY_AUTOR_E As String = "Author"
    Public Const SUMMARY_KEYWORDS_D As String = "Stichwörter"
    Public Const SUMMARY_KEYWORDS_E As String = "Keywords"
    Public Const SUMMARY_COMMENTS_D As String = "Kommentare"
    Public Const SUMMARY_COMMENTS_E As String = "Comments"

    Public Const DOC_SUMMARY_COLLECTION As String = "DocumentSummaryInformation"
    Public Const DOC_SUMMARY_KATEGORIE_D As String = "Kategorie"
    Public Const DOC_SUMMARY_KATEGORIE_E As String = "Category"
    Public Const DOC_SUMMARY_MANAGER_D As String = "Manager"
    Public Const DOC_SUMMARY_MANAGER_E As String = "Manager"
    Public Const DOC_SUMMARY_FIRMA_D As String = "Firma"
    Public Const DOC_SUMMARY_FIRMA_E As String = "Company"

    Public Const PROJECT_COLLECTION As String = "ProjectInformation"
    Public Const PROJECT_DOKUMENTNUMMER_D As String = "Dokumentnummer"
    Public Const PROJECT_DOKUMENTNUMMER_E As String = "Document Number"
    Public Const PROJECT_REVISION_D As String = "Revision"
    Public Const PROJECT_REVISION_E As String = "Revision"
    Public Const PROJECT_PROJECT_D As String = "Projektname"
    Public Const PROJECT_PROJECT_E As String = "Project Name"

    Public Const MECHANICAL_COLLECTION As String = "MechanicalModeling"
    Public Const MECHANICAL_MATERIAL_D As String = "Material"
    Public Const MECHANICAL_MATERIAL_E As String = "Material"

    Public Const CUSTOM_COLLECTION As String = "Custom"

    ''' <summary>
    ''' Compared with CInt(Prop.Type) in SetDocCustomProperty to decide whether a stored custom
    ''' property's type still fits the new value.
    ''' </summary>
    Public Const SE_Proptype_Long As Integer = 3
    Public Const SE_Proptype_Double As Integer = 5
    Public Const SE_Proptype_Boolean As Integer = 11
    Public Const SE_Proptype_String As Integer = 30
    Public Const SE_Proptype_Date As Integer = 64

    ''' <summary>
    ''' Compared with the .NET Type.Name of a value passed to SetDocCustomProperty, which picks the
    ''' SE_Proptype code that the stored property is expected to have.
    ''' </summary>
    Public Const TYPE_NAME_Long As String = "Long"
    Public Const TYPE_NAME_Short As String = "Int16"
    Public Const TYPE_NAME_Integer As String = "Int32"
    Public Const TYPE_NAME_Double As String = "Double"
    Public Const TYPE_NAME_Single As String = "Single"
    Public Const TYPE_NAME_Boolean As String = "Boolean"
    Public Const TYPE_NAME_String As String = "String"
    Public Const TYPE_NAME_Date As String = "DateTime"

#End Region

#Region "PUBLIC FUNCTIONS"

    ''' <summary>
    ''' Returns the property's value as a String, Nothing when neither spelling of the name is
    ''' found, and "" when the set itself cannot be read. Failures are swallowed, not raised.
    ''' </summary>
    Public Function GetDocPropertyByName(ByRef SEDocument As Object, ByVal PropCollection As String, ByVal PropName As String) As String
        'get a property by property collection key
        Dim PropertySets As SolidEdgeFramework_VALRETIA.PropertySets = Nothing
        Dim Props As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim Prop As SolidEdgeFramework_VALRETIA.Property = Nothing
        Dim CustomPropName As String

        ' Paired with UnindentLog at the end; no path returns before it, so the log indentation
        ' stays balanced.
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PROP"

        GetDocPropertyByName = ""

        Try
            'get collection
            PropertySets = SEDocument.Properties()
            ' The set name is passed straight to Item, so an unknown set throws into the outer
            ' Catch and the result stays "".
            Props = PropertySets.Item(PropCollection)

            'get property
            Try
                ' A missing name may throw here instead of returning Nothing; the empty Catch
                ' turns both cases into Prop = Nothing, so the fallback lookup below can run.
                Prop = Props.Item(PropName)
            Catch ex As Exception
            End Try

            ' The other-language fallback is skipped for the Custom set, compared
            ' case-insensitively. For example, "Titel" missing in SummaryInformation is retried as
            ' "Title".
            If Prop Is Nothing And PropCollection.ToLower <> CUSTOM_COLLECTION.ToLower Then
                CustomPropName = GetForeinPropertyname(PropName)

                If CustomPropName <> "" Then
                    Try
                        Prop = Props.Item(CustomPropName)
                    Catch ex As Exception
                    End Try
                End If
            End If

            If Prop Is Nothing Then
                g_Logging.WriteLog("PROP", 4, "Property get failed: " & PropName)

                ' Nothing, not "", tells callers that the property was not found in either
                ' spelling.
                GetDocPropertyByName = Nothing
            Else
                ' Option Strict Off lets the late-bound value convert implicitly to String.
                GetDocPropertyByName = Prop.Value

                ' If the value was Nothing, ToString throws here and the outer Catch swallows it,
                ' so the result stays Nothing.
                g_Logging.WriteLog("PROP", 4, "Property get: " & PropName & "(" & GetDocPropertyByName.ToString & ")")
            End If
        Catch ex As Exception
        End Try

        'kill COMs
        ReleaseCOM(Prop)
        ReleaseCOM(Props)
        ReleaseCOM(PropertySets)

        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Propname is an output that receives the found property's Name. Both the result and Propname
    ''' stay "" when the set is not present. Exceptions are logged and rethrown, except for
    ''' sePropsHardware.
    ''' </summary>
    Public Function GetDocPropertyByID(ByRef SEDocument As Object, ByVal PropID As epbuFileProperties, ByRef Propname As String) As String
        'returns property value by id. optional returns property name
        Dim PropertySets As SolidEdgeFramework_VALRETIA.PropertySets = Nothing
        Dim Props As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim Prop As SolidEdgeFramework_VALRETIA.Property = Nothing
        Dim PropValueString As String = ""

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PROP"

        GetDocPropertyByID = ""
        Propname = ""

        Try
            'get collection
            PropertySets = SEDocument.Properties()
            ' Nothing here means the document has no set of the required name; this is logged
            ' below and no exception is raised.
            Props = GetPropCollByID(PropertySets, PropID)


            If Not Props Is Nothing Then
                'get property by id
                Select Case PropID
                    ' The same numeric ID points to different properties in different sets. For
                    ' example, sePropsTitle, sePropsDocumentNumber and sePropsCategory all use
                    ' PropertyByID(2), but GetPropCollByID has already picked SummaryInformation,
                    ' ProjectInformation or DocumentSummaryInformation for them.
                    Case epbuFileProperties.sePropsCategory
                        Prop = Props.PropertyByID(2)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsManager
                        ' Manager is taken by position, not by ID. ElementAtOrDefault is
                        ' zero-based, so 9 is the tenth item in enumeration order. With fewer
                        ' items it yields Nothing, Prop.Value then throws, and the Catch logs and
                        ' rethrows the error.
                        Prop = Props.Cast(Of Object)().ElementAtOrDefault(9)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsCompany
                        ' Company is likewise the eleventh item in enumeration order, at index 10.
                        Prop = Props.Cast(Of Object)().ElementAtOrDefault(10) 'Company mit Doppelbelegung von pdrwTitleBlockPropertiesEnum    
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsSavingApplication
                        Prop = Props.PropertyByID(2)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsStatus
                        Prop = Props.PropertyByID(7)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsUsername
                        Prop = Props.PropertyByID(8)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsCreationLocale
                        Prop = Props.PropertyByID(9)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsDocumentID
                        Prop = Props.PropertyByID(6)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsHardware
                        Prop = Props.PropertyByID(14)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsMaterial
                        Prop = Props.PropertyByID(3)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsDocumentNumber
                        Prop = Props.PropertyByID(2)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsRevision
                        Prop = Props.PropertyByID(3)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsProjectName
                        Prop = Props.PropertyByID(4)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsTitle
                        Prop = Props.PropertyByID(2)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsSubject
                        Prop = Props.PropertyByID(3)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsAuthor
                        Prop = Props.PropertyByID(4)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsKeywords
                        Prop = Props.PropertyByID(5)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsComments
                        Prop = Props.PropertyByID(6)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsTemplate
                        Prop = Props.PropertyByID(7)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsLastAuthor
                        Prop = Props.PropertyByID(8)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsCreationDate
                        Prop = Props.PropertyByID(12)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsLastSaveDate
                        Prop = Props.PropertyByID(13)
                        PropValueString = Prop.Value

                    Case epbuFileProperties.sePropsApplicationName
                        Prop = Props.PropertyByID(18)
                        PropValueString = Prop.Value

                    ' Every enum member has a case here and in GetPropCollByID, so an undefined
                    ' numeric ID already stops at the Props Nothing check above.
                    Case Else
                        ReleaseCOM(PropertySets)
                        Throw New ArgumentException("Wrong ID: " & PropID.ToString)
                End Select

                GetDocPropertyByID = PropValueString
                ' Prop is still held at this point; it is released in Finally only after its Name
                ' has been read.
                Propname = Prop.Name
                g_Logging.WriteLog("PROP", 4, "Property get: " & PropID.ToString & "=" & Propname & "(" & PropValueString & ")")
            Else
                g_Logging.WriteLog("PROP", 4, "Property NOT available: " & PropID.ToString)
            End If
        Catch ex As Exception
            g_Logging.WriteLog("PROP", 4, "Property get failed (" & PropID.ToString & "): " & ex.Message)

            ' Only failures for sePropsHardware are absorbed, and the caller then gets "". Every
            ' other ID passes the exception on.
            If PropID = epbuFileProperties.sePropsHardware Then
                'excpetion bei Alt+C löbösch
            Else
                Throw ex
            End If
        Finally
            'kill COMs
            ReleaseCOM(Prop)
            ReleaseCOM(Props)
            ReleaseCOM(PropertySets)

            g_Logging.UnindentLog()
        End Try
    End Function

    ''' <summary>
    ''' Returns the custom property's value as text, or "" when the name is blank, not found, or the
    ''' value cannot be read. A leading "!" is stripped before the lookup, so "!Foo" reads "Foo".
    ''' </summary>
    Public Function GetDocCustomProperty(ByRef SEDocument As Object, ByRef PropName As String) As String
        'get a custom property
        Dim PropertySets As SolidEdgeFramework_VALRETIA.PropertySets = Nothing
        Dim Props As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim Prop As SolidEdgeFramework_VALRETIA.Property = Nothing

        GetDocCustomProperty = ""

        ' The blank-name exit sits before IndentLog, so no UnindentLog is owed on this path.
        If Trim(PropName) = "" Then Exit Function

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PROP"
        Try
            'get collection
            PropertySets = SEDocument.Properties()
            Props = PropertySets.Item(CUSTOM_COLLECTION)

            'get property
            If PropName.StartsWith("!") Then
                Prop = Props.Item(PropName.Substring(1))
            Else
                Prop = Props.Item(PropName)
            End If


            If Prop Is Nothing Then
            Else
                ' A Nothing value makes ToString throw; the Catch swallows it and the result stays
                ' "".
                GetDocCustomProperty = Prop.Value.ToString

                g_Logging.WriteLog("PROP", 4, "Custom Property get: " & PropName & " = " & GetDocCustomProperty)
            End If
        Catch ex As Exception
        End Try

        'kill COMs
        ReleaseCOM(Prop)
        ReleaseCOM(Props)
        ReleaseCOM(PropertySets)

        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Returns True only when Item finds the name in the Custom set. Any exception, including one
    ''' for a missing name or a missing set, leaves False. Unlike the other custom helpers, the name
    ''' is used as given, with no "!" stripping.
    ''' </summary>
    Public Function TestDocCustomPropertyExists(ByRef SEDocument As Object, ByRef PropName As String) As Boolean
        'test if a custom property exists
        Dim PropertySets As SolidEdgeFramework_VALRETIA.PropertySets = Nothing
        Dim Props As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim Prop As SolidEdgeFramework_VALRETIA.Property = Nothing

        TestDocCustomPropertyExists = False

        If Trim(PropName) = "" Then Exit Function

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PROP"
        Try
            'get collection
            PropertySets = SEDocument.Properties()
            Props = PropertySets.Item(CUSTOM_COLLECTION)

            'get property
            Prop = Props.Item(PropName)

            If Prop Is Nothing Then
            Else
                g_Logging.WriteLog("PROP", 4, "Custom Property exists: " & PropName)

                TestDocCustomPropertyExists = True
            End If
        Catch ex As Exception
        End Try

        'kill COMs
        ReleaseCOM(Prop)
        ReleaseCOM(Props)
        ReleaseCOM(PropertySets)

        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Deletes the named custom property when it exists, stripping a leading "!" first. Missing
    ''' names and all errors are ignored silently.
    ''' </summary>
    Public Sub DeleteDocCustomProperty(ByRef SEDocument As Object, ByRef PropName As String)
        'delete a custom property
        Dim PropertySets As SolidEdgeFramework_VALRETIA.PropertySets = Nothing
        Dim Props As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim Prop As SolidEdgeFramework_VALRETIA.Property = Nothing

        If Trim(PropName) = "" Then Exit Sub

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PROP"
        Try
            'get collection
            PropertySets = SEDocument.Properties()
            Props = PropertySets.Item(CUSTOM_COLLECTION)

            'get property
            If PropName.StartsWith("!") Then
                Prop = Props.Item(PropName.Substring(1))
            Else
                Prop = Props.Item(PropName)
            End If


            If Prop Is Nothing Then
                ' Clears the legacy Err object only; nothing in this routine reads Err afterwards.
                Err.Clear()
            Else
                g_Logging.WriteLog("PROP", 4, "Custom Property delete: " & PropName)

                Prop.Delete()
            End If
        Catch ex As Exception
        End Try

        'kill COMs
        ReleaseCOM(Prop)
        ReleaseCOM(Props)
        ReleaseCOM(PropertySets)

        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Returns False for a blank name or when any step throws. Otherwise it returns True, even when
    ''' nothing changed. A name starting with "!" deletes the property named by the rest of the
    ''' string and ignores PropValue. PropValue must not be Nothing, since ToString and GetType are
    ''' called on it, and the resulting exception makes the function return False.
    ''' </summary>
    Public Function SetDocCustomProperty(ByRef SEDocument As Object, ByRef PropName As String, ByRef PropValue As Object) As Boolean
        'create/update custom property. Property//Custom_Collection must exist
        Dim PropertySets As SolidEdgeFramework_VALRETIA.PropertySets = Nothing
        Dim Props As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim Prop As SolidEdgeFramework_VALRETIA.Property = Nothing
        Dim PropUpdated As Boolean = False
        Dim PropSuccess As Boolean = False

        ' Leaving before IndentLog keeps the indent and unindent calls paired; the result is the
        ' default False.
        If Trim(PropName) = "" Then Exit Function

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PROP"
        Try
            'get collection
            PropertySets = SEDocument.Properties()


            If PropName.StartsWith("!") Then
                'obsolete Element löschen
                Props = PropertySets.Item(CUSTOM_COLLECTION)

                'get property
                Try
                    ' As in the lookups above, a missing name may throw, and the empty Catch
                    ' leaves Prop as Nothing.
                    Prop = Props.Item(PropName.Substring(1))
                Catch ex As Exception
                End Try


                If Prop Is Nothing Then
                Else
                    g_Logging.WriteLog("PROP", 4, "Property delete: " & PropName)

                    ' No Save follows the delete on this path; only the add paths call Props.Save.
                    Prop.Delete()
                End If
            Else
                Props = PropertySets.Item(CUSTOM_COLLECTION)

                'get property
                Try
                    Prop = Props.Item(PropName)
                Catch ex As Exception
                End Try


                ' With no existing property and an empty value, nothing is created.
                If Prop Is Nothing And PropValue.ToString <> "" Then
                    'create property
                    g_Logging.WriteLog("PROP", 4, "Property create: " & PropName & "(" & PropValue.ToString & ")")

                    ' The property's type follows the value given to Add. Save is called right
                    ' after, so the new property is written before the function returns.
                    Prop = Props.Add(PropName, PropValue)
                    Props.Save()

                    PropUpdated = True
                ElseIf Prop IsNot Nothing Then
                    Dim MyPropType As Type
                    Dim PropTypeMismatch As Boolean
                    PropTypeMismatch = False


                    'check type
                    MyPropType = PropValue.GetType
                    ' PropTypeMismatch becomes True when the stored type code differs from the one
                    ' expected for the value's type name. A value whose type name matches no
                    ' branch leaves it False and goes on to the value comparison.
                    If MyPropType.Name = TYPE_NAME_String Then
                        ' Worked example: a stored property of type 3 (SE_Proptype_Long) given the
                        ' String "12" has type name "String", 3 differs from 30, and the property
                        ' is deleted and re-added.
                        If CInt(Prop.Type) = SE_Proptype_String Then
                        Else
                            PropTypeMismatch = True
                        End If

                    ElseIf MyPropType.Name = TYPE_NAME_Double Or MyPropType.Name = TYPE_NAME_Single Then
                        If CInt(Prop.Type) = SE_Proptype_Double Then
                        Else
                            PropTypeMismatch = True
                        End If

                    ElseIf MyPropType.Name = TYPE_NAME_Short Or MyPropType.Name = TYPE_NAME_Integer Then
                        ' Int16 and Int32 values both count as matching SE_Proptype_Long. An Int32
                        ' value 5 against a stored type 3 passes, and then only the text "5" is
                        ' compared with the stored value.
                        If CInt(Prop.Type) = SE_Proptype_Long Then
                        Else
                            PropTypeMismatch = True
                        End If

                    ElseIf MyPropType.Name = TYPE_NAME_Date Then
                        If CInt(Prop.Type) = SE_Proptype_Date Then
                        Else
                            PropTypeMismatch = True
                        End If

                    ElseIf MyPropType.Name = TYPE_NAME_Boolean Then
                        If CInt(Prop.Type) = SE_Proptype_Boolean Then
                        Else
                            PropTypeMismatch = True
                        End If
                    End If

                    'determine if property must be updated
                    If PropTypeMismatch = True Then
                        '   original property must be deleted befor create a new one and add its the same name
                        '   ex. PropertyType is not defined at Solid Edge-Execution an definition on property Library of assembly manager. Value becomes the  PropertyType 3(long)  to 30(string)
                        Prop.Delete()
                        ReleaseCOM(Prop)
                        ' Deleting and adding under the same name recreates the property with the
                        ' new value's type.
                        Prop = Props.Add(PropName, PropValue)
                        PropUpdated = True
                        Props.Save()

                    ElseIf Prop.Value.ToString() <> PropValue.ToString Then
                        ' The old reference is released before Prop is reassigned to the object
                        ' returned by Add, so only one reference is held when the final cleanup
                        ' runs.
                        ReleaseCOM(Prop)
                        Prop = Props.Add(PropName, PropValue)
                        PropUpdated = True
                        Props.Save()

                        g_Logging.WriteLog("PROP", 4, "Property set: " & PropName & "(" & PropValue.ToString & ")")
                    End If
                End If
            End If

            ' Reached on every path that does not throw, including delete-not-found and no-change,
            ' so True means no error occurred rather than that something was written.
            PropSuccess = True
        Catch ex As Exception
        End Try

        'kill COMs
        ReleaseCOM(Prop)
        ' ReleaseCOM takes its argument ByVal, so the local variables are cleared here separately.
        Prop = Nothing
        ReleaseCOM(Props)
        Props = Nothing
        ReleaseCOM(PropertySets)
        PropertySets = Nothing

        g_Logging.UnindentLog()

        SetDocCustomProperty = PropSuccess
    End Function
    ''' <summary>
    ''' Sets a property of any set by name. Custom properties go through SetDocCustomProperty; in the
    ''' built-in sets the name in the other language is tried too, and a missing one is added.
    ''' Returns False when any step fails.
    ''' </summary>
    Public Function SetDocPropertyByName(ByRef SEDocument As Object, ByVal PropCollection As String, ByVal PropName As String, ByVal PropValue As Object) As Boolean
        Dim PropertySets As SolidEdgeFramework_VALRETIA.PropertySets = Nothing
        Dim Props As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim Prop As SolidEdgeFramework_VALRETIA.Property = Nothing

        ' A Custom set, matched case-insensitively, goes to SetDocCustomProperty unchanged, so its
        ' "!" delete rule and type handling apply to it. That call does its own logging
        ' indentation, which is why the return comes before IndentLog here.
        If PropCollection.ToLower = CUSTOM_COLLECTION.ToLower Then Return SetDocCustomProperty(SEDocument, PropName, PropValue)

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PROP"
        SetDocPropertyByName = False
        Try
            PropertySets = SEDocument.Properties()
            Props = PropertySets.Item(PropCollection)
            ' The given name is tried first and then its other-language spelling. Once Prop is
            ' found, the remaining names are skipped, and an empty spelling is never looked up.
            ' For "Author", "Author" is tried and then "Autor".
            For Each sName As String In New String() {PropName, GetForeinPropertyname(PropName)}
                Try
                    If Prop Is Nothing And sName <> "" Then Prop = Props.Item(sName)
                Catch ex As Exception
                End Try
            Next
            If Prop Is Nothing Then
                ' A property found under neither spelling is added under the name the caller
                ' passed, not under the translated one.
                Prop = Props.Add(PropName, PropValue)
            Else
                Prop.Value = PropValue
            End If
            ' Save runs on both the add and the update path. Any exception before
            ' SetDocPropertyByName = True leaves the result False.
            Props.Save()
            g_Logging.WriteLog("PROP", 4, "Property set: " & PropCollection & "|" & PropName & "(" & PropValue.ToString & ")")
            SetDocPropertyByName = True
        Catch ex As Exception
        End Try

        ReleaseCOM(Prop)
        ReleaseCOM(Props)
        ReleaseCOM(PropertySets)

        g_Logging.UnindentLog()
    End Function
#End Region

#Region "PRIVATE FUNCTIONS"

    ''' <summary>
    ''' Returns the other-language spelling of a built-in property name, or "" for names in neither
    ''' table. The _D to _E table is tried first and GetGermanPropertyname is tried second, so the
    ''' mapping works in both directions. Names spelled alike, such as "Material", map to
    ''' themselves, so callers simply retry the same name.
    ''' </summary>
    Private Function GetForeinPropertyname(ByVal sPropertyName As String) As String
        'determine custom Propname in other language (Backward compatibility)
        GetForeinPropertyname = ""

        Select Case sPropertyName
            Case SUMMARY_TITEL_D
                GetForeinPropertyname = SUMMARY_TITEL_E

            Case SUMMARY_THEMA_D
                GetForeinPropertyname = SUMMARY_THEMA_E

            Case SUMMARY_AUTOR_D
                GetForeinPropertyname = SUMMARY_AUTOR_E

            Case SUMMARY_KEYWORDS_D
                GetForeinPropertyname = SUMMARY_KEYWORDS_E

            Case SUMMARY_COMMENTS_D
                GetForeinPropertyname = SUMMARY_COMMENTS_E


            Case DOC_SUMMARY_KATEGORIE_D
                GetForeinPropertyname = DOC_SUMMARY_KATEGORIE_E

            Case DOC_SUMMARY_MANAGER_D
                GetForeinPropertyname = DOC_SUMMARY_MANAGER_E

            Case DOC_SUMMARY_FIRMA_D
                GetForeinPropertyname = DOC_SUMMARY_FIRMA_E


            Case PROJECT_DOKUMENTNUMMER_D
                GetForeinPropertyname = PROJECT_DOKUMENTNUMMER_E

            Case PROJECT_REVISION_D
                GetForeinPropertyname = PROJECT_REVISION_E

            Case PROJECT_PROJECT_D
                GetForeinPropertyname = PROJECT_PROJECT_E


            Case MECHANICAL_MATERIAL_D
                GetForeinPropertyname = MECHANICAL_MATERIAL_E
        End Select

        If GetForeinPropertyname = "" Then
            'check if we are English
            GetForeinPropertyname = GetGermanPropertyname(sPropertyName)
        End If
    End Function

    ''' <summary>
    ''' The reverse table of GetForeinPropertyname, from each _E constant to its _D partner. It
    ''' returns "" when nothing matches.
    ''' </summary>
    Private Function GetGermanPropertyname(ByVal sPropertyName As String) As String
        'determine custom Propname in other language (Backward compatibility)
        GetGermanPropertyname = ""

        Select Case sPropertyName
            Case SUMMARY_TITEL_E
                GetGermanPropertyname = SUMMARY_TITEL_D

            Case SUMMARY_THEMA_E
                GetGermanPropertyname = SUMMARY_THEMA_D

            Case SUMMARY_AUTOR_E
                GetGermanPropertyname = SUMMARY_AUTOR_D

            Case SUMMARY_KEYWORDS_E
                GetGermanPropertyname = SUMMARY_KEYWORDS_D

            Case SUMMARY_COMMENTS_E
                GetGermanPropertyname = SUMMARY_COMMENTS_D


            Case DOC_SUMMARY_KATEGORIE_E
                GetGermanPropertyname = DOC_SUMMARY_KATEGORIE_D

            Case DOC_SUMMARY_MANAGER_E
                GetGermanPropertyname = DOC_SUMMARY_MANAGER_D

            Case DOC_SUMMARY_FIRMA_E
                GetGermanPropertyname = DOC_SUMMARY_FIRMA_D


            Case PROJECT_DOKUMENTNUMMER_E
                GetGermanPropertyname = PROJECT_DOKUMENTNUMMER_D

            Case PROJECT_REVISION_E
                GetGermanPropertyname = PROJECT_REVISION_D

            Case PROJECT_PROJECT_E
                GetGermanPropertyname = PROJECT_PROJECT_D


            Case MECHANICAL_MATERIAL_E
                GetGermanPropertyname = MECHANICAL_MATERIAL_D
        End Select
    End Function

    ''' <summary>
    ''' Returns the Properties collection named for the ID's set, or Nothing when the ID is unmapped
    ''' or the set is absent. The caller owns the returned object and must pass it to ReleaseCOM.
    ''' For example, sePropsStatus maps to "ExtendedSummaryInformation", and the loop returns the
    ''' first item with that Name.
    ''' </summary>
    Private Function GetPropCollByID(ByVal SEPropSets As SolidEdgeFramework_VALRETIA.PropertySets, ByVal PropID As epbuFileProperties) As SolidEdgeFramework_VALRETIA.Properties
        'Bestimmt die Collection aus der die in PropID angegebene Property bezogen werden kann
        'Achtung, wir verwenden hier die OLE Konstanten, reihenfolge := Reihenfolge in den Title Blocks
        'Falls nicht in Verwendung, Return leer.
        Dim objPropColl As SolidEdgeFramework_VALRETIA.Properties = Nothing
        Dim PropSetName As String

        'Determine Propertyset Name
        Select Case PropID
            Case epbuFileProperties.sePropsCategory, epbuFileProperties.sePropsManager, epbuFileProperties.sePropsCompany
                PropSetName = DOC_SUMMARY_COLLECTION

            Case epbuFileProperties.sePropsSavingApplication, epbuFileProperties.sePropsStatus, epbuFileProperties.sePropsUsername, epbuFileProperties.sePropsCreationLocale, epbuFileProperties.sePropsDocumentID, epbuFileProperties.sePropsHardware
                PropSetName = "ExtendedSummaryInformation"

            Case epbuFileProperties.sePropsMaterial
                PropSetName = MECHANICAL_COLLECTION

            Case epbuFileProperties.sePropsDocumentNumber, epbuFileProperties.sePropsRevision, epbuFileProperties.sePropsProjectName
                PropSetName = PROJECT_COLLECTION

            Case epbuFileProperties.sePropsTitle, epbuFileProperties.sePropsSubject, epbuFileProperties.sePropsAuthor, epbuFileProperties.sePropsKeywords, epbuFileProperties.sePropsComments, epbuFileProperties.sePropsTemplate, epbuFileProperties.sePropsLastAuthor, epbuFileProperties.sePropsCreationDate, epbuFileProperties.sePropsLastSaveDate, epbuFileProperties.sePropsApplicationName
                PropSetName = SUMMARY_COLLECTION

            Case Else
                Return Nothing
        End Select

        'find property set
        For i As Short = 1 To SEPropSets.Count
            objPropColl = SEPropSets.Item(i)
            If objPropColl.Name = PropSetName Then Return objPropColl
            ' Each set that does not match is released right away, so only the matching set stays
            ' referenced on return.
            ReleaseCOM(objPropColl)
        Next i

        'Property nicht vorhanden
        ReleaseCOM(objPropColl)
        Return Nothing
    End Function

    ''' <summary>
    ''' Releases the object only when it is a COM runtime wrapper, so Nothing and plain .NET objects
    ''' are ignored, which lets callers pass variables that were never assigned. Because the
    ''' argument is ByVal, the caller's variable still refers to the released wrapper afterwards.
    ''' </summary>
    Private Sub ReleaseCOM(ByVal this As Object)
        'free COM 
        If Not this Is Nothing AndAlso Marshal.IsComObject(this) Then
            Marshal.ReleaseComObject(this)
        End If
    End Sub

#End Region

End Module
