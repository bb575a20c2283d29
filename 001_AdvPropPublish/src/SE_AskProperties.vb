' Reads the property-dialog settings from the tool options, then fills, shows and saves a property
' form for a Solid Edge document. GetConfiguration must run first: it builds aPropFields, the one
' shared array of field definitions that every later method reads by index. ShowPropertyDialog
' then gathers the user, author and file name and loads values into the in-memory property store.
' For drafts it also reads values from the linked model, applies customer rules, maps fields to
' the form and optionally shows the modal PropDialog. Material-table helpers supply the form's
' table and material lists, where table index 0 stands for the recently used and favorite lists.
Imports System.Security.Principal
Imports System.IO
Imports ToolBase

Module SE_AskProperties
    ''' <summary>
    ''' Set from the EnablePropertyDialog option in GetConfiguration; it controls only which
    ''' configuration lines are logged there.
    ''' </summary>
    Public gbDialogEnabled As Boolean
    ''' <summary>
    ''' Per-call context for the dialog; ShowPropertyDialog refills the document-related members on
    ''' each call, while layout and customer come from GetConfiguration.
    ''' </summary>
    Structure tPropertyDialogData
        'user
        Dim sCurrentUser As String
        Dim sCurrentFile As String
        Dim sNameFromFile As String
        Dim bIsDraft As Boolean
        Dim HasDrawingView As Boolean
        Dim bIsASM As Boolean
        'layout-data
        Dim nFieldWidth1 As Integer
        Dim nFieldWidth2 As Integer
        Dim StdColor As String
        Dim MandColor As String
        Dim sFileAutorName As String
        Dim sCalculatedAutorName As String
        Dim sCustomer As String
    End Structure

    ''' <summary>
    ''' One configured form field. PropCol holds the lower-cased property collection and PropName
    ''' the property inside it, both taken from a "collection|name" option value.
    ''' </summary>
    Structure tPropertyField
        Dim DisplayName As String
        Dim FieldEnabled As Boolean
        Dim PropName As String
        Dim PropCol As String
        Dim DefaultValue As String
        Dim sDVModelValue As String
        Dim ValueRequired As Boolean
        Dim bNoDft As Boolean
        Dim bNoAsm As Boolean
        Dim bIsMaterial As Boolean
        Dim bFilenameConnect As Boolean
        ''' <summary>
        ''' Set to -1 on load; SetPropDialogIndex later stores the mapping index of the matching
        ''' property here.
        ''' </summary>
        Dim nMapIndex As Integer
    End Structure

    Friend DialogData As tPropertyDialogData
    ''' <summary>
    ''' Sized in GetConfiguration to the number of PropertyName options, so slot n-1 holds
    ''' PropertyName n.
    ''' </summary>
    Friend aPropFields() As tPropertyField 'These fields must exist so we load them
    Private UserDialog As PropDialog
    ''' <summary>
    ''' Material read from a part in GetValuesFromDocument; SaveFormSpecialValues changes the
    ''' material only when sNewMaterial differs from it.
    ''' </summary>
    Friend sOldMaterial As String
    Friend NewMatNotInTable As Boolean
    Friend sNewMaterial As String
    ''' <summary>
    ''' 0 when favorite materials are shown, otherwise 1, so the first entry of GetMaterialTables,
    ''' which is the user list, is skipped.
    ''' </summary>
    Friend MatTablesStartIndex As Integer = 0
    Friend MatTablesCurrentIndex As Integer = 0
    Friend ShowFavoriteMaterials As Boolean

    ''' <summary>
    ''' Reads all dialog options and rebuilds aPropFields. Options are numbered from 1
    ''' (PropertyName1, PropertyOption1, ...) and field n goes into array slot n-1.
    ''' </summary>
    Public Sub GetConfiguration(ByRef MyConfig As ClsOptions)
        Dim nPropIndex As Integer
        Dim bHasMat As Boolean
        Dim PropNameParts() As String
        Dim PropOptions() As String
        Dim nLastPropIndex As Integer
        Dim sOption As String
        Dim i As Integer

        gbDialogEnabled = MyConfig.GetOption("ToolOptions\EnablePropertyDialog")
        ShowFavoriteMaterials = MyConfig.GetOption("PropDialog\ShowFavoriteMaterials")
        ' Index 0 selects the recently used and favorite lists in GetMaterialNames, and library
        ' tables start at 1.
        If ShowFavoriteMaterials Then
            SE_AskProperties.MatTablesStartIndex = 0
        Else
            SE_AskProperties.MatTablesStartIndex = 1
        End If
        SE_AskProperties.MatTablesCurrentIndex = SE_AskProperties.MatTablesStartIndex

        'Form-Layout values
        SE_AskProperties.DialogData.nFieldWidth1 = MyConfig.GetOption("PropDialog\TitleWidth")
        SE_AskProperties.DialogData.nFieldWidth2 = MyConfig.GetOption("PropDialog\FieldWidth")
        SE_AskProperties.DialogData.StdColor = MyConfig.GetOption("PropDialog\FieldColorStd")
        SE_AskProperties.DialogData.MandColor = MyConfig.GetOption("PropDialog\FieldColorMandatory")
        bHasMat = False
        SE_AskProperties.DialogData.sCustomer = MyConfig.GetOption("PropDialog\Firma")

        'Count the Propertyname-Options
        nLastPropIndex = MyConfig.GetLastOptionIndex("PropDialog\PropertyName", 1)
        ' With no PropertyName options the last index is 0, and ReDim to -1 gives an empty array,
        ' so every later loop over the fields does nothing.
        ReDim SE_AskProperties.aPropFields(nLastPropIndex - 1)

        'get the names
        For nPropIndex = 1 To nLastPropIndex
            sOption = MyConfig.GetOption("PropDialog\PropertyName" & nPropIndex.ToString()).ToString()
            ' Expected form is "collection|name", e.g. "custom|Weight" gives PropCol "custom" and
            ' PropName "Weight"; any text after a second "|" is ignored.
            PropNameParts = sOption.Split("|"c)
            'get the Options
            sOption = MyConfig.GetOption("PropDialog\PropertyOption" & nPropIndex.ToString()).ToString.Trim()
            ' Options are separated by ";", so "NOASM;NODFT" sets both flags and a trailing ";"
            ' gives an empty entry that is skipped.
            PropOptions = sOption.Split(";"c)
            With SE_AskProperties.aPropFields(nPropIndex - 1)
                ' Reset before the name check, so a field with a malformed name still has no
                ' mapping and keeps its other members empty.
                .nMapIndex = -1
                ' A name without "|" leaves the field unconfigured, and its option string is then
                ' not checked.
                If PropNameParts.Length >= 2 Then 'should be prop-collection PART, DRAFTDOC, ASSEMBLY, ...
                    .PropCol = PropNameParts(0).ToLower
                    .PropName = PropNameParts(1)
                    'load all Properties into the PropertyFields
                    .DisplayName = MyConfig.GetOption("PropDialog\PropertyAlias" & nPropIndex.ToString())
                    .DefaultValue = MyConfig.GetOption("PropDialog\PropertyDefault" & nPropIndex.ToString())
                    ' Only the value 1 makes the field mandatory; 0 or a missing option leaves it
                    ' optional.
                    .ValueRequired = (MyConfig.GetOption("PropDialog\PropertyMadatory" & nPropIndex.ToString()) = 1) 'value=0 or disabled
                    .bFilenameConnect = MyConfig.GetOption("PropDialog\PropertyFilenameConnect" & nPropIndex.ToString())
                    .bNoAsm = False
                    .bNoDft = False
                    .bIsMaterial = False
                    For i = 0 To PropOptions.Length - 1
                        ' Matching is case-insensitive because each option is upper-cased before
                        ' the comparison.
                        Select Case PropOptions(i).ToUpper
                            Case "" 'empty option - do nothing
                            Case "MATERIAL"
                                'only one material field - additional fields will be ignored
                                If Not bHasMat Then
                                    .bIsMaterial = True
                                    bHasMat = True
                                    .bNoAsm = True 'material should only appear in the part
                                    .bNoDft = True
                                End If
                            Case "NOASM"
                                .bNoAsm = True
                            Case "NODFT"
                                .bNoDft = True
                            Case Else
                                ' An unknown option only shows a message box and loading goes on
                                ' with the next option.
                                MsgBox("Unbekannte Option " & PropOptions(i) & " in Eigenschaft " & nPropIndex)
                        End Select
                    Next
                End If
            End With
        Next
        If SE_AskProperties.gbDialogEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "::User Dialog:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Customer: " & SE_AskProperties.DialogData.sCustomer)
            g_Logging.WriteLog("CONF", 0, 0, "Width1: " & SE_AskProperties.DialogData.nFieldWidth1 & ", Width2: " & SE_AskProperties.DialogData.nFieldWidth2 & ", Std. Color: " & SE_AskProperties.DialogData.StdColor & ", Mand.Color: " & SE_AskProperties.DialogData.MandColor)
            g_Logging.WriteLog("CONF", "Flags: VR=Value required, nD=not in Draft, nA=not in Assembly, FN=Filename, Mt=Material")
            ' Logs one line per field with short flag codes; the legend written just before
            ' explains each code.
            For nPropIndex = 0 To nLastPropIndex - 1
                g_Logging.WriteLog("CONF", 0, 0, "FormField " & nPropIndex & ": DName: <" & aPropFields(nPropIndex).DisplayName & "> from <" & aPropFields(nPropIndex).PropCol & ">|<" & aPropFields(nPropIndex).PropName & ">, default=<" & aPropFields(nPropIndex).DefaultValue & ">" & ", Flags: " & IIf(aPropFields(nPropIndex).ValueRequired, "VR", "") & IIf(aPropFields(nPropIndex).bNoDft, "nD", "") & IIf(aPropFields(nPropIndex).bNoAsm, "nA", "") & IIf(aPropFields(nPropIndex).bFilenameConnect, "FN", "") & IIf(aPropFields(nPropIndex).bIsMaterial, "Mt", ""))
            Next
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::User Dialog:: OFF")
        End If
    End Sub
    ''' <summary>
    ''' Fills aPropFields for one document, optionally shows the dialog, then always writes the
    ''' properties back. The steps run in this order because each one reads values that the previous
    ''' step stored in shared state.
    ''' </summary>
    Public Sub ShowPropertyDialog(ByRef oDocument As Object)
        Dim sAuthorPropName As String = ""

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "AskP"
        g_Logging.WriteLog("AskP", 2, "Begin Show Property Dialog")
        'get all values from document
        SE_AskProperties.DialogData.sCurrentFile = oDocument.FullName
        SE_AskProperties.DialogData.sCurrentUser = sGetUserName()
        ' Only one of bIsASM and bIsDraft can be true; when both are false the document is treated
        ' as a part.
        SE_AskProperties.DialogData.bIsASM = oDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igAssemblyDocument
        SE_AskProperties.DialogData.bIsDraft = oDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument

        SE_AskProperties.DialogData.sFileAutorName = SEPropertyFunctions.GetDocPropertyByID(oDocument,
             SEPropertyFunctions.epbuFileProperties.sePropsAuthor, sAuthorPropName)
        ' Author name derived from the Windows login via the mapping table; SaveFormSpecialValues
        ' writes it when the file has no author yet or is being saved for the first time.
        SE_AskProperties.DialogData.sCalculatedAutorName = SE_PropMapping.GetTableUsername(SE_AskProperties.DialogData.sCurrentUser)

        InitPropertiesIntern() 'load all properties into memory and clear them afterwards

        ' Clears the model values of the last document so a draft without a drawing view shows
        ' none of them.
        ClearValuesFrom3DDocument()     'clean all fields
        GetValuesFromDocument(oDocument) 'not from DVmodel!

        ' Only drafts have model links, so only they read values from the referenced 3D model.
        If SE_AskProperties.DialogData.bIsDraft Then
            GetValuesFrom3DDocument(oDocument)
        End If
        GetCustomValues(SE_AskProperties.DialogData.sCustomer)

        CalculatePropertyMappings(oDocument) 'map property lists to form

        ' The form is created once and reused for later documents.
        If UserDialogWished() Then
            If SE_AskProperties.UserDialog Is Nothing Then
                SE_AskProperties.UserDialog = New PropDialog
            End If
            g_Logging.WriteLog("AskP", 4, "Show Dialog")
            UserDialog.SEAppl = oDocument.Parent
            ' ShowDialog is modal, so the material and author updates below run only after the
            ' user closes the form.
            SE_AskProperties.UserDialog.ShowDialog()
            'Get Results from form
            'store values into document
            SaveFormSpecialValues(oDocument)
        Else
            g_Logging.WriteLog("AskP", 4, "NOT show Dialog")
        End If
        ' Runs whether or not the dialog was shown, so filename-linked and customer values are
        ' stored in both cases.
        SavePropertiesToFile(oDocument)
        g_Logging.WriteLog("AskP", 2, "End Show Property Dialog")
        g_Logging.UnindentLog()
    End Sub
    Private Sub ClearValuesFrom3DDocument()
        Dim i As Integer

        For i = 0 To SE_AskProperties.aPropFields.Length - 1
            SE_AskProperties.aPropFields(i).sDVModelValue = ""
        Next
    End Sub
    ''' <summary>
    ''' Reads each field's value from the model of the draft's first model link into sDVModelValue.
    ''' If getting the link or model throws, oModel stays Nothing and HasDrawingView becomes false.
    ''' </summary>
    Private Sub GetValuesFrom3DDocument(ByRef oDocument As Object) 'only possible, if DrawingView is present

        Dim oDraft As SolidEdgeDraft_VALRETIA.DraftDocument
        Dim oModel As Object = Nothing '3D Document
        Dim oMdlLink As SolidEdgeDraft_VALRETIA.ModelLink = Nothing
        Dim oMdlLinks As SolidEdgeDraft_VALRETIA.ModelLinks = Nothing
        Dim CalcResult As Object
        Dim sResult As String
        Dim i As Integer

        Try
            oDraft = oDocument 'should not fail here
            oMdlLinks = oDocument.ModelLinks
            oMdlLink = oMdlLinks.Item(1)
            oModel = oMdlLink.ModelDocument
        Catch ex As Exception
            'no DV present
        End Try
        If Not oModel Is Nothing Then 'has Drawing View - get PartProps
            SE_AskProperties.DialogData.HasDrawingView = True
            For i = 0 To SE_AskProperties.aPropFields.Length - 1
                With SE_AskProperties.aPropFields(i)
                    ' A material field takes the model's global material parameter rather than a
                    ' document property.
                    If .bIsMaterial Then
                        Try
                            .sDVModelValue = ""
                            CalcResult = Nothing
                            oModel.GetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igMaterial, CalcResult)
                            .sDVModelValue = CalcResult.ToString
                            sResult = SE_PropMapping.PropertiesIntern.GetProperty(oDocument, _
                               .PropCol, .PropName)
                        Catch ex As Exception
                        End Try
                    Else
                        ' All other fields read the same collection and property from the model
                        ' document.
                        .sDVModelValue = SEPropertyFunctions.GetDocPropertyByName(oModel, _
                          .PropCol, .PropName)
                    End If
                End With
            Next
        Else
            SE_AskProperties.DialogData.HasDrawingView = False
        End If
        g_Logging.WriteLog("AskP", 4, "Has a drawing view: " & SE_AskProperties.DialogData.HasDrawingView.ToString)
        ' The COM references are released in the reverse order of acquisition: model, link, then
        ' link collection.
        ReleaseCOM(oModel)
        ReleaseCOM(oMdlLink)
        ReleaseCOM(oMdlLinks)
        oDraft = Nothing
    End Sub
    ''' <summary>
    ''' Loads each field's value from the document itself and sets FieldEnabled. A field is disabled
    ''' when its NOASM or NODFT flag matches the document type.
    ''' </summary>
    Private Sub GetValuesFromDocument(ByRef oDocument As Object)
        Dim CalcResult As Object
        Dim bChanged As Boolean
        Dim sResult As String
        Dim bMapTarget As Boolean
        Dim iterator As Integer

        'check for document properties
        SE_AskProperties.DialogData.sNameFromFile = sGetStringFromFilename(oDocument)

        For iterator = 0 To SE_AskProperties.aPropFields.Length - 1
            With SE_AskProperties.aPropFields(iterator)
                .FieldEnabled = True
                ' And binds tighter than Or, so this is (assembly and NOASM) or (draft and NODFT).
                If SE_AskProperties.DialogData.bIsASM And .bNoAsm Or SE_AskProperties.DialogData.bIsDraft And .bNoDft Then
                    .FieldEnabled = False
                ElseIf Not (SE_AskProperties.DialogData.bIsASM Or SE_AskProperties.DialogData.bIsDraft) And .bIsMaterial Then 'nur global
                    Try
                        CalcResult = Nothing
                        oDocument.GetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igMaterial, CalcResult)
                        SE_AskProperties.sOldMaterial = CalcResult.ToString
                        sResult = SE_PropMapping.PropertiesIntern.GetProperty(oDocument, .PropCol, .PropName)
                    Catch ex As Exception
                    End Try
                Else
                    sResult = SE_PropMapping.PropertiesIntern.GetProperty(oDocument, .PropCol, .PropName, bChanged, bMapTarget)
                    ' A filename-linked field is overwritten with the file name when it is empty
                    ' or the document is saved for the first time, e.g. "Plate" for Plate.par.
                    If .bFilenameConnect And (sResult = "" Or IsFirstSave) Then
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(.PropCol, .PropName, SE_AskProperties.DialogData.sNameFromFile)
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Applies a customer-specific rule: a position-number field is derived from the
    ''' document-number field. Customer names without a rule, and an empty name, change nothing.
    ''' </summary>
    Public Sub GetCustomValues(ByVal CustomerName As String)
        Dim nPosNo As Integer
        Dim nPosNoIndex As Integer
        Dim nPosFieldIndex As Integer
        Dim bChanged As Boolean
        Dim bMapTarget As Boolean
        Dim sPosNoAlt As String
        Dim nPosNoPoint As Integer
        Dim nPosVersPoint As Integer

        If CustomerName = "" Then
            Exit Sub
        End If
        For nPosNo = 0 To SE_AskProperties.aPropFields.Length - 1
            With SE_AskProperties.aPropFields(nPosNo)
                ' The first loop only finds the array slots of the two fields the rule needs.
                If CustomerName = "BRADAVEL" Then
                    If .PropName = "PLMDokumentnummer" Then
                        nPosNoIndex = nPosNo
                    End If
                    If .PropName = "Positionsnummer" Then
                        nPosFieldIndex = nPosNo
                    End If
                End If
            End With
        Next

        If CustomerName = "BRADAVEL" Then
            ' The rule is skipped for document types in which the position field is disabled by
            ' its NODFT or NOASM flag.
            If (SE_AskProperties.DialogData.bIsDraft And SE_AskProperties.aPropFields(nPosFieldIndex).bNoDft) Or (SE_AskProperties.DialogData.bIsASM And (SE_AskProperties.aPropFields(nPosFieldIndex).bNoAsm)) Then
                Exit Sub 'not for assemblies and drafts
            End If
            g_Logging.WriteLog("AskP", 4, "Do Custom action: " & SE_AskProperties.DialogData.sCustomer)
            Try
                sPosNoAlt = SE_PropMapping.PropertiesIntern.GetProperty(Nothing, aPropFields(nPosNoIndex).PropCol, aPropFields(nPosNoIndex).PropName, bChanged, bMapTarget)
                ' InStr is 1-based. For "15.0042.3" the first dot is at 3 and the second at 8.
                nPosVersPoint = InStr(1, sPosNoAlt, ".")
                nPosNoPoint = InStr(nPosVersPoint + 1, sPosNoAlt, ".")
                If nPosVersPoint > 0 And nPosNoPoint > 0 Then
                    ' With "15.0042.3", the text before the first dot is "15"; the part between
                    ' the dots, "0042", is converted to 42 and stored as "42".
                    If sPosNoAlt.Substring(0, nPosVersPoint - 1) = "15" Then
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(aPropFields(nPosFieldIndex).PropCol, aPropFields(nPosFieldIndex).PropName, "") 'reset old value
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(aPropFields(nPosFieldIndex).PropCol, aPropFields(nPosFieldIndex).PropName, CInt(sPosNoAlt.Substring(nPosVersPoint, nPosNoPoint - nPosVersPoint - 1)).ToString) 'write number only
                    ElseIf sPosNoAlt.Substring(0, nPosVersPoint - 1) = "16" Then
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(aPropFields(nPosFieldIndex).PropCol, aPropFields(nPosFieldIndex).PropName, "") 'reset old value
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(aPropFields(nPosFieldIndex).PropCol, aPropFields(nPosFieldIndex).PropName, sPosNoAlt.Substring(0, nPosNoPoint - 1))
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes the author and the material chosen in the form back to the document; it is called
    ''' only after the dialog was shown.
    ''' </summary>
    Private Sub SaveFormSpecialValues(ByVal oDocument As Object)

        Dim oMatTab As SolidEdgeFramework_VALRETIA.MatTable = Nothing
        Dim ex As System.Exception

        ' The author is written only on the first save or when the file has none, so an existing
        ' author is kept.
        If IsFirstSave Or SE_AskProperties.DialogData.sFileAutorName = "" Then 'Only if there is no Autor in the file or it is the first save
            SEPropertyFunctions.SetDocPropertyByName(oDocument, "SummaryInformation", "Autor", SE_AskProperties.DialogData.sCalculatedAutorName)
        End If

        If SE_AskProperties.sNewMaterial <> SE_AskProperties.sOldMaterial Then
            Try
                ' A material that is not in a material table is set directly as the global
                ' parameter; otherwise the table applies it with all its settings.
                If SE_AskProperties.NewMatNotInTable Then 'material from properties
                    'Set the material as global material
                    oDocument.SetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igMaterial, SE_AskProperties.sNewMaterial)
                Else 'first get the Table where the material is in
                    oMatTab = oDocument.Parent.GetMaterialTable()
                    oMatTab.ApplyMaterial(oDocument, SE_AskProperties.sNewMaterial)
                End If
            Catch ex
            End Try
        End If
        ReleaseCOM(oMatTab)
        ' Cleared here so that later calls neither overwrite the author nor refill filename-linked
        ' fields that are not empty.
        IsFirstSave = False
    End Sub
    ''' <summary>
    ''' Links a configured field to a mapping index and returns the field's array slot, or -1 when
    ''' none matches. Matching is case-insensitive: PropCol is already lower-cased, and both names
    ''' are lowered here. Only the first match is updated.
    ''' </summary>
    Public Function SetPropDialogIndex(ByVal sPropColl As String, ByVal sPropName As String, _
                                       ByVal MappingIndex As Integer) As Integer
        Dim Index As Integer
        Dim RetIndex As Integer = -1
        For Index = 0 To SE_AskProperties.aPropFields.Length - 1
            If SE_AskProperties.aPropFields(Index).PropCol = sPropColl.ToLower AndAlso SE_AskProperties.aPropFields(Index).PropName.ToLower = sPropName.ToLower Then
                SE_AskProperties.aPropFields(Index).nMapIndex = MappingIndex
                RetIndex = Index
                Exit For
            End If
        Next
        Return RetIndex
    End Function
    ''' <summary>
    ''' Returns the list of material table names for the form. Entry 0 is the localized name of the
    ''' user list, followed by each library file name without its extension. On an exception, the
    ''' names collected so far are returned.
    ''' </summary>
    Friend Function GetMaterialTables(ByVal oAppl As SolidEdgeFramework_VALRETIA.Application) As List(Of String)
        Dim oMatTab As SolidEdgeFramework_VALRETIA.MatTable = Nothing
        Dim aLibraryFiles As Array = Nothing
        Dim nitems As Integer
        Dim ListOfTables As New List(Of String)
        Dim res As Integer
        Dim oLibraryFile As Object
        Dim ex As System.Exception
        Try
            oMatTab = oAppl.GetMaterialTable()
            oMatTab.GetMaterialLibraryFileList(aLibraryFiles, nitems) 'get all files of the specified Material Table directory
            ListOfTables.Add(g_NLS.GetNLString("PropertyDialog.MatTableUser", res))
            'below this list the other available tables
            For Each oLibraryFile In aLibraryFiles
                ListOfTables.Add(Path.GetFileNameWithoutExtension(oLibraryFile))
            Next
            Return ListOfTables
        Catch ex
            Return ListOfTables 'wrong file in the directory
        End Try
    End Function
    ''' <summary>
    ''' Builds the material list for the table chosen in the form. A TablesIndex above 0 names a
    ''' library table in TableNames; index 0 returns the recently used materials followed by the
    ''' favorites. Errors return the list collected so far.
    ''' </summary>
    Friend Function GetMaterialNames(ByVal oAppl As SolidEdgeFramework_VALRETIA.Application, _
                                ByVal TableNames As List(Of String), ByVal TablesIndex As Integer) As List(Of String)
        Dim oMatTab As SolidEdgeFramework_VALRETIA.MatTable
        Dim oMatItm As Object = Nothing
        Dim ex As System.Exception
        Dim MaterialNames As New List(Of String)

        Try
            g_Logging.WriteLog("DIAL", 3, "Get Materials")
            oMatTab = oAppl.GetMaterialTable()
            If TablesIndex > 0 Then
                g_Logging.WriteLog("DIAL", 3, "Get all materials")
                MaterialNames = GetAllMaterialNames(oMatTab, TableNames.Item(TablesIndex), _
                                                    MaterialNames)
            Else
                g_Logging.WriteLog("DIAL", 3, "Get MRU materials")
                ' Both helpers append to and return the same list, so the favorites follow the
                ' recently used entries.
                MaterialNames = GetMRUMaterialNames(oMatTab, MaterialNames)
                g_Logging.WriteLog("DIAL", 3, "Get favorite materials")
                MaterialNames = GetFavoriteMaterialNames(oMatTab, MaterialNames)
            End If
            Return MaterialNames
        Catch ex
            Return MaterialNames
        End Try
    End Function
    ''' <summary>
    ''' Appends every material of the named library to MList. When the library has no materials, a
    ''' localized placeholder is appended instead.
    ''' </summary>
    Private Function GetAllMaterialNames(ByVal oMatTab As SolidEdgeFramework_VALRETIA.MatTable, _
                                 ByVal TableName As String, ByVal MList As List(Of String)) As List(Of String)
        Dim ex As System.Exception
        Dim aMaterials As Object = Nothing
        Dim nitems As Integer
        Dim res As Integer
        Dim oMaterial As Object

        Try
            oMatTab.GetMaterialListFromLibrary(TableName, nitems, aMaterials)
            If nitems > 0 Then
                For Each oMaterial In aMaterials
                    MList.Add(oMaterial.ToString)
                Next
            Else
                MList.Add(g_NLS.GetNLString("PropertyDialog.NoMaterials", res))
            End If
            g_Logging.WriteLog("AskP", 4, "Materials found: " & nitems.ToString)
            Return MList
        Catch ex
            g_Logging.WriteLog("AskP", 4, "Error reading MRU materials: " & ex.Message)
            Return MList
        End Try
    End Function
    ''' <summary>
    ''' Appends a localized heading and then the recently used materials. When the count is zero,
    ''' only the heading is appended.
    ''' </summary>
    Private Function GetMRUMaterialNames(ByVal oMatTab As SolidEdgeFramework_VALRETIA.MatTable, _
                                 ByVal MList As List(Of String)) As List(Of String)
        Dim nitems As Integer
        Dim aMaterials As Object = Nothing
        Dim Props As Object = Nothing
        Dim oMaterial As Object
        Dim res As Integer
        Dim ex As System.Exception

        Try
            oMatTab.GetMRUMaterialList(Props, aMaterials, nitems)
            If nitems > 0 Then
                If aMaterials.Length > 0 Then 'else we will have only the "empty" list
                    MList.Add(g_NLS.GetNLString("PropertyDialog.MRUMaterials", res))
                End If
                For Each oMaterial In aMaterials
                    MList.Add(oMaterial.ToString)
                Next
            Else
                MList.Add(g_NLS.GetNLString("PropertyDialog.MRUMaterials", res))
            End If
            g_Logging.WriteLog("AskP", 4, "Last Used Materials found: " & nitems.ToString)
            Return MList
        Catch ex
            g_Logging.WriteLog("AskP", 4, "Error reading MRU materials: " & ex.Message)
            Return MList
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetMRUMaterialNames, but for the favorite materials.
    ''' </summary>
    Private Function GetFavoriteMaterialNames(ByVal oMatTab As SolidEdgeFramework_VALRETIA.MatTable, _
                                ByVal MList As List(Of String)) As List(Of String)
        Dim nitems As Integer
        Dim aMaterials As Object = Nothing
        Dim Props As Object = Nothing
        Dim oMaterial As Object
        Dim res As Integer
        Dim ex As System.Exception

        Try
            oMatTab.GetFavoriteMaterialList(Props, aMaterials, nitems)
            If nitems > 0 Then
                If aMaterials.Length > 0 Then 'else "empty" list only
                    MList.Add(g_NLS.GetNLString("PropertyDialog.FavoriteMaterials", res))
                End If
                For Each oMaterial In aMaterials
                    MList.Add(oMaterial.ToString)
                Next
            Else
                MList.Add(g_NLS.GetNLString("PropertyDialog.FavoriteMaterials", res))
            End If
            g_Logging.WriteLog("AskP", 4, "Favorite Materials found: " & nitems.ToString)
            Return MList
        Catch ex
            g_Logging.WriteLog("AskP", 4, "Error reading favorite materials: " & ex.Message)
            Return MList
        End Try
    End Function
    ''' <summary>
    ''' Returns the file name without its extension, cutting at the last dot before any "!" suffix.
    ''' For example, "Block.asm!Config1" gives "Block" and "Plate.par" gives "Plate". An unsaved
    ''' document with an empty path returns its name unchanged.
    ''' </summary>
    Private Function sGetStringFromFilename(ByVal oDocument As Object) As String
        Dim StartPos As Integer
        Dim nSearchEnd As Integer
        Dim sFile As String

        sFile = oDocument.Name
        If oDocument.Path = "" Then
            sGetStringFromFilename = sFile
        Else
            ' The search starts at index 1, so a "!" in the first character is not taken as the
            ' suffix.
            StartPos = sFile.IndexOf("!", 1)
            If StartPos = -1 Then
                nSearchEnd = sFile.Length
                StartPos = 0
            Else
                nSearchEnd = StartPos
            End If
            ' LastIndexOf searches backward from nSearchEnd, so a dot inside the "!" suffix is
            ' ignored.
            StartPos = sFile.LastIndexOf(".", nSearchEnd)
            sGetStringFromFilename = sFile.Substring(0, StartPos)
        End If
    End Function
    ''' <summary>
    ''' Returns the user name part of the Windows identity, e.g. "DOMAIN\jdoe" gives "jdoe"; a name
    ''' without a backslash is returned whole.
    ''' </summary>
    Private Function sGetUserName() As String
        'Get anCurrent User - All names should be QName!
        Dim id As WindowsIdentity = WindowsIdentity.GetCurrent
        Dim slist() As String
        sGetUserName = "??"
        slist = id.Name.Split("\"c)
        ' Exactly one backslash means domain and user; any other split keeps the first part.
        If slist.Length = 2 Then
            sGetUserName = slist(1)
        Else
            sGetUserName = slist(0)
        End If
    End Function

End Module
