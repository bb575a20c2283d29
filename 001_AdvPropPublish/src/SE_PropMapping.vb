''' <summary>
''' Applies configured property mappings to a document. GetConfiguration must run first, because it
''' builds the rule array, the user-name table and the shared PropertiesIntern cache that the other
''' routines use without checks. SetMappedProperties then clears that cache, lets
''' CalculatePropertyMappings evaluate each rule in index order, and has SavePropertiesToFile write
''' back only cached properties whose Changed flag is set. A rule fires when its key property
''' exists, and equals the configured value if one is given. Its template of
''' &lt;collection|property&gt; placeholders is then filled from the cache, which reads each
''' property from the document once. The per-rule aMapKeyFound flags left behind decide
''' UserDialogWished, while GetTableUsername is a separate lookup in the user table.
''' </summary>
Module SE_PropMapping

#Region "global classes and Types"
    ''' <summary>
    ''' Read from ToolOptions\EnablePropertyMapping; when False, SetMappedProperties and
    ''' CalculatePropertyMappings return at once, the configuration log only records OFF, and
    ''' UserDialogWished returns True.
    ''' </summary>
    Public gbMappingEnabled As Boolean
    Dim sCurrentUser As String
    ''' <summary>
    ''' Created anew by each GetConfiguration call and used by the other routines without a Nothing
    ''' check, so configuration must be read first.
    ''' </summary>
    Public PropertiesIntern As cPropertiesIntern         'Collection mit neu gesetzten oder gelesenen Eigenschaften

#Region "Class to hold all Intern Active Properties To Set, with Keys:  Collections, fast Search, Old or New Value"
    ''' <summary>
    ''' Cache keyed by lowercase "collection|name", so lookups ignore case; each property is read
    ''' from the document once, later reads and writes go to its cProperty, and that entry's Changed
    ''' flag decides what gets saved.
    ''' </summary>
    Friend Class cPropertiesIntern
        Implements IEnumerable
        ''' <summary>
        ''' SortedList keeps keys ordered, so enumeration, and with it saving, visits properties
        ''' sorted by key.
        ''' </summary>
        Private _PropertiesList As New SortedList(Of String, cProperty)

        Public Sub Clear()
            Dim PropItem As cProperty

            For Each PropItem In _PropertiesList.Values
                PropItem = Nothing
            Next
            ' Drops every cached entry, so the next GetProperty reads from the document again and
            ' unsaved values are discarded.
            _PropertiesList.Clear()
        End Sub
        ''' <summary>
        ''' Only updates a property already in the cache and does nothing for an unknown key; that
        ''' is why CalculateMapping loads the target through GetTargetProperty before setting it.
        ''' </summary>
        Public Sub SetPropertyValue(ByVal sCollection As String, ByVal sPropertyName As String, ByVal sValue As String)
            Dim HashKey As String
            HashKey = cProperty.Key(sCollection, sPropertyName)
            If _PropertiesList.ContainsKey(HashKey) Then
                With _PropertiesList.Item(HashKey)
                    .Value = sValue
                End With
            End If
        End Sub

        ''' <summary>
        ''' Performs the same read as GetProperty, then flags the cached entry as a mapping target.
        ''' </summary>
        Public Function GetTargetProperty(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String) As String
            Dim bChanged, bMapTarget As Boolean
            'Gibt sich als TargetProperty aus, so daß spaeter wenigstens bei der Targetproperty zu erkennen ist in der Datei,
            'warum diese nicht berechnet wurde.
            GetTargetProperty = GetProperty(oDocument, sCollection, sPropertyName, bChanged, bMapTarget)
            _PropertiesList.Item(cProperty.Key(sCollection, sPropertyName)).IsMapTarget = True
        End Function


        ''' <summary>
        ''' Convenience overload that discards the Changed and IsMapTarget outputs.
        ''' </summary>
        Public Function GetProperty(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String) As String
            Dim bChanged, bMapTarget As Boolean
            GetProperty = GetProperty(oDocument, sCollection, sPropertyName, bChanged, bMapTarget)
        End Function

        ''' <summary>
        ''' Returns the cached value and flags when present; otherwise, given a document, adds an
        ''' entry filled by GetDocPropertyByName and reports both flags False. Without a document
        ''' only the cache is consulted, and an unknown key yields Nothing while leaving the ByRef
        ''' flags untouched.
        ''' </summary>
        Public Function GetProperty(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String, ByRef IsChanged As Boolean, ByRef IsMapTarget As Boolean) As String
            Dim hashKey As String
            hashKey = cProperty.Key(sCollection, sPropertyName)

            GetProperty = Nothing
            If Not oDocument Is Nothing Then
                If _PropertiesList.ContainsKey(hashKey) Then      'Property already in list, no need to look for it in document
                    With _PropertiesList.Item(hashKey)
                        GetProperty = .Value
                        IsChanged = .Changed
                        IsMapTarget = .IsMapTarget
                    End With
                Else                           'Property not yet readed, open file, list property, add item to list.
                    ' The entry is added before reading, so a property missing from the document
                    ' stays cached as Nothing and is not looked up again until Clear.
                    _PropertiesList.Add(hashKey, New cProperty(sCollection, sPropertyName))
                    With _PropertiesList.Item(hashKey)
                        ' Because this is the entry's first assignment, the value is stored
                        ' without marking it changed (see cProperty.Value).
                        .Value = GetDocPropertyByName(oDocument, sCollection, sPropertyName)
                        ' A missing property is reported in a message box, except in the
                        ' collection "custom" (compared lowercase), where absence goes unreported.
                        If .Value Is Nothing And sCollection.ToLower <> "custom" Then
                            MsgBox("Fehler: Eigenschaft <" & sPropertyName & "> ist unbekannt in <" & sCollection & ">")
                        End If

                        GetProperty = .Value
                        IsChanged = False
                        IsMapTarget = False
                    End With
                End If
            Else
                If _PropertiesList.ContainsKey(hashKey) Then
                    With _PropertiesList.Item(hashKey)
                        GetProperty = .Value
                        IsChanged = .Changed
                        IsMapTarget = .IsMapTarget
                    End With
                End If
            End If

        End Function
        'Benötigt eine Function: hier die Kapselung zum Umgehen des Problems, NEXT braucht ein obj, wleches 
        'es aber Intern nicht gibt, da sonst alle nested Listen mit durchlaufen werden
        'GetEnumerator kapselt eine Klasse, die die Durchlaufobjekte weiter liefert
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Each For Each gets a fresh enumerator positioned before the first entry of the
            ' cache's own list.
            GetEnumerator = New PropInternEnum(_PropertiesList)
        End Function
    End Class

    'PropInternEnum ist eine Enumerator-Klasse speziell für cPropertiesIntern
    Public Class PropInternEnum : Implements IEnumerator
        ''' <summary>
        ''' Holds the same list the cache uses; position -1 means before the first element, as
        ''' IEnumerator requires.
        ''' </summary>
        Friend _PropertiesList As SortedList(Of String, cProperty)
        Dim position As Integer = -1

        Public Sub New(ByVal list As SortedList(Of String, cProperty))
            _PropertiesList = list
        End Sub

        ''' <summary>
        ''' Advances by one and re-reads Count, so an empty list returns False on the first call.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            position += 1
            Return (position < _PropertiesList.Count)
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            position = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Try
                    ' Values(position) indexes in key order, so items come out sorted by
                    ' "collection|name".
                    Current = _PropertiesList.Values(position)
                Catch ex As IndexOutOfRangeException
                    Throw New InvalidOperationException
                End Try
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One cached property: its location, its current value, and whether that value now differs
    ''' from what was first read. Changed can only become True through the Value setter.
    ''' </summary>
    Friend Class cProperty
        Private _PropCollection, _PropName, _Value As String
        Private _Changed, _ValueInitialized As Boolean
        Private _IsMapTarget As Boolean = False
        Public Sub New()
            _Changed = False
            _IsMapTarget = False
            _ValueInitialized = False
        End Sub
        Public Sub New(ByVal PropCollection As String, ByVal PropertyName As String)
            _PropCollection = PropCollection
            _PropName = PropertyName
            _Value = Nothing
            _Changed = False
            _ValueInitialized = False
            _IsMapTarget = False
        End Sub

        Friend Property PropCollection() As String
            Get
                Return _PropCollection
            End Get
            Set(ByVal value As String)
                _PropCollection = value
            End Set
        End Property
        Friend Property PropName As String
            Get
                Return _PropName
            End Get
            Set(value As String)
                _PropName = value
            End Set
        End Property
        Friend Property Value() As String
            Get
                Return _Value
            End Get
            Set(ByVal sValue As String)
                ' The first assignment records the read value without a change; later ones mark
                ' Changed only when a non-Nothing value differs, and once Changed every
                ' assignment, Nothing included, overwrites. Example: read "A", set "A" stays
                ' unchanged; set "B" gives Changed and "B"; set Nothing then gives Nothing.
                If _ValueInitialized Then             'Same Property may be asked 2 or more times
                    If _Changed Then                 'but first passive variable values wouldn't be copied
                        _Value = sValue
                    Else
                        If Not sValue Is Nothing Then 'only compare existing values for changes
                            ' VB compares a Nothing string as "", so a property read as Nothing
                            ' and later set to "" stays unchanged, while setting it to "x" marks
                            ' it Changed.
                            If _Value <> sValue Then
                                _Changed = True
                                _Value = sValue
                            End If
                        End If
                    End If
                Else                                      'First Value
                    _ValueInitialized = True
                    ' A Nothing first value leaves _Value as Nothing but still counts as
                    ' initialized, so the next non-Nothing value is compared against it.
                    If sValue Is Nothing Then            'Mapping-Property without    value!
                    Else
                        _Value = sValue
                    End If
                    _Changed = False
                End If
            End Set
        End Property
        Friend Property IsMapTarget As Boolean
            Get
                Return _IsMapTarget
            End Get
            Set(value As Boolean)
                _IsMapTarget = value
            End Set
        End Property
        Friend ReadOnly Property Changed() As Boolean
            Get
                Return _Changed
            End Get
        End Property
        ''' <summary>
        ''' Same key format as Key, but returns Nothing instead of failing when either part is
        ''' unset.
        ''' </summary>
        Friend ReadOnly Property GetKey() As String
            Get
                If Not _PropCollection Is Nothing And Not _PropName Is Nothing Then
                    GetKey = _PropCollection.ToLower() & "|" & _PropName.ToLower()
                Else
                    GetKey = Nothing
                End If
            End Get
        End Property
        ''' <summary>
        ''' Builds the cache key, e.g. ("Custom", "Title") gives "custom|title"; both arguments must
        ''' be non-Nothing because ToLower is called on them.
        ''' </summary>
        Friend Shared Function Key(ByVal PropCollection As String, ByVal PropertyName As String) As String
            Key = PropCollection.ToLower() & "|" & PropertyName.ToLower()
        End Function
    End Class

    ''' <summary>
    ''' One configured rule: key collection and property with an optional required value, target
    ''' collection and property, the template with &lt;collection|property&gt; placeholders, and the
    ''' dialog field index.
    ''' </summary>
    Private Class cMapping           'Klasse um eine Mapping zu speichern mit Key and Work
        Public sKeyColl, sKeyProp, sKeyValue As String
        Public NoDialogWhenKeyFound As Boolean
        Public sDestColl, sDestProp As String
        Public nPropFieldIndex As Integer
        Public sMapping As String
    End Class
    ''' <summary>
    ''' One entry of the user table; FromUserName is stored lowercase so matching ignores case.
    ''' </summary>
    Private Structure tUserReplaces
        Dim FromUserName As String
        Dim ToUserName As String
    End Structure

#End Region
#End Region

#Region "global Functions"

    ''' <summary>
    ''' Rules in configuration order, with invalid entries dropped; aMapKeyFound has the same length
    ''' and records, per rule index, whether that key matched in the last CalculatePropertyMappings
    ''' pass.
    ''' </summary>
    Private aMappings() As cMapping
    Private aUserReplaces() As tUserReplaces
    Private sSeperator As String
    Private sStandardUser As String
    Private aMapKeyFound() As Boolean

    'Lesen der Mapping Konfiguration
    Public Sub GetConfiguration(ByRef MyConfig As ClsOptions)
        ' Reads rules i = 1..n from the option pairs Mappings\KeyProperty{i}
        ' ("collection|property[|value]") and Mappings\Mapping{i}
        ' ("collection|property:template"), using j to pack valid rules at the front; then reads
        ' the user table.
        Dim i, j, nLastIndex, nLastUserIndex As Integer
        Dim bResult As Boolean
        Dim sStringOption As String
        Dim sSplitStrings(), sSplitKeys() As String

        gbMappingEnabled = MyConfig.GetOption("ToolOptions\EnablePropertyMapping")

        PropertiesIntern = New cPropertiesIntern

        i = 1
        nLastIndex = MyConfig.GetLastOptionIndex("Mappings\KeyProperty", 1)
        If nLastIndex > 0 Then
            ReDim aMappings(nLastIndex - 1)                   'Indexbereich von Null Bis nLast -1 
        Else
            ' An upper bound of -1 creates an empty array, so the Length-based loops later run
            ' zero times.
            ReDim aMappings(-1)
        End If
        j = 0
        For i = 1 To nLastIndex
            bResult = True
            sStringOption = MyConfig.GetOption("Mappings\KeyProperty" & i.ToString).ToString
            sSplitStrings = sStringOption.Split(CChar("|"))
            ' An empty key option gives an unconditional rule with empty collection and property,
            ' no required value and NoDialogWhenKeyFound False; a single non-empty part makes the
            ' entry invalid.
            If sSplitStrings.Length <= 1 Then
                If sSplitStrings(0) = "" Then
                    aMappings(j) = New cMapping
                    aMappings(j).sKeyColl = ""
                    aMappings(j).sKeyProp = ""
                Else
                    bResult = False
                End If
            ElseIf sSplitStrings.Length >= 2 Then
                ' Writing into slot j lets the next valid entry reuse the slot of an invalid one,
                ' since j only advances when bResult stays True.
                aMappings(j) = New cMapping
                aMappings(j).sKeyColl = sSplitStrings(0)
                aMappings(j).sKeyProp = sSplitStrings(1)
                If aMappings(j).sKeyColl = "" Or aMappings(j).sKeyProp = "" Then
                    bResult = False
                End If
                aMappings(j).NoDialogWhenKeyFound = MyConfig.GetOption("Mappings\NoDialogWhenKeyMatch" & i.ToString)
            End If
            ' The third part is the value the key property must equal; without it, the key
            ' property only has to exist. Any parts beyond the third are ignored.
            If sSplitStrings.Length >= 3 Then
                aMappings(j).sKeyValue = sSplitStrings(2)
            End If


            If bResult = True Then
                With aMappings(j)
                    sStringOption = MyConfig.GetOption("Mappings\Mapping" & i.ToString).ToString
                    ' Only the text between the first and second ':' becomes the template, e.g.
                    ' "A|t:<B|x> - <C|y>" gives target A|t and template "<B|x> - <C|y>"; an option
                    ' without ':' invalidates the rule.
                    sSplitStrings = sStringOption.Split(CChar(":"))
                    If sSplitStrings.Length > 1 Then
                        sSplitKeys = sSplitStrings(0).Split(CChar("|"))
                        ' A target without '|' leaves collection and property empty but keeps the
                        ' rule valid.
                        If sSplitKeys.Length > 1 Then
                            .sDestColl = sSplitKeys(0)
                            .sDestProp = sSplitKeys(1)
                        Else
                            .sDestProp = ""
                            .sDestColl = ""
                        End If
                        .sMapping = sSplitStrings(1)
                    Else
                        bResult = False
                        .sDestProp = ""
                        .sDestColl = ""
                        .sMapping = ""
                    End If
                    ' Stays -1 unless the dialog is enabled, in which case the index returned by
                    ' SE_AskProperties.SetPropDialogIndex for this target is stored.
                    .nPropFieldIndex = -1
                    If SE_AskProperties.gbDialogEnabled Then
                        .nPropFieldIndex = SE_AskProperties.SetPropDialogIndex(.sDestColl, .sDestProp, j)
                    End If
                End With
            End If

            If bResult Then
                j += 1
            End If
        Next
        ' Trims the slots left unused by invalid entries; with j = 0 the bound -1 empties the
        ' array.
        If nLastIndex > j Then
            ReDim Preserve aMappings(j - 1)                   'Indexbereich von Null Bis nLast -1 
        End If
        ' Sized after trimming, so each flag index matches a rule index.
        ReDim aMapKeyFound(aMappings.Length - 1)              'Initialisieren der Mapp-KeyFound counter auf Null

        ' From here on nLastIndex counts only valid rules, for the log below.
        nLastIndex = j

        sStandardUser = MyConfig.GetOption("UserTable\StandardUsername")
        sSeperator = MyConfig.GetOption("UserTable\SeparatorCharacter")

        nLastUserIndex = MyConfig.GetLastOptionIndex("UserTable\User", 1)
        If nLastUserIndex > 0 Then
            ReDim aUserReplaces(nLastUserIndex - 1)                   'Indexbereich von Null Bis nLast -1 
        Else
            ReDim aUserReplaces(-1)
        End If
        For i = 1 To nLastUserIndex
            sStringOption = MyConfig.GetOption("UserTable\User" & i.ToString).ToString
            ' CChar takes only the first character of the configured separator.
            sSplitStrings = sStringOption.Split(CChar(sSeperator))
            ' Split always returns at least one element, so every user line fills its slot; a line
            ' without the separator gets the literal name "missing user name".
            If sSplitStrings.Length > 0 Then
                With aUserReplaces(i - 1)
                    .FromUserName = sSplitStrings(0).ToLower
                    If sSplitStrings.Length < 2 Then
                        .ToUserName = "missing user name"
                    Else
                        .ToUserName = sSplitStrings(1)
                    End If
                End With
            End If
        Next

        If gbMappingEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Mappings: " & nLastIndex)
            For j = 0 To nLastIndex - 1
                With aMappings(j)
                    g_Logging.WriteLog("CONF", 0, 0, "Mapping " & j & ": IF <" & .sKeyColl & ">|<" & .sKeyProp &
                                           "> == (" & .sKeyValue & ") THEN <" & .sDestColl & ">|<" & .sDestProp &
                                           "> := <" & .sMapping & ">,  Dialog=" & (Not .NoDialogWhenKeyFound).ToString)
                End With
            Next
            g_Logging.WriteLog("CONF", 0, 0, "User replaces Standard name <" & sStandardUser & ">, Separtor: <" & sSeperator & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Users: " & nLastUserIndex)
            For i = 0 To nLastUserIndex - 1
                With aUserReplaces(i)
                    g_Logging.WriteLog("CONF", 0, 0, "Replace " & i & ": from <" & .FromUserName & "> to <" & .ToUserName & ">")
                End With
            Next
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: OFF")
        End If
    End Sub

    ''' <summary>
    ''' Runs a full pass for one document: clears the cache so values are read fresh, evaluates all
    ''' rules, then writes the changes back.
    ''' </summary>
    Public Sub SetMappedProperties(ByRef oDocument As Object)
        If gbMappingEnabled Then
            g_Logging.IndentLog()
            g_Logging.LoggingModule = "MAP "
            g_Logging.WriteLog(2, "Begin Set mapped properties")
            InitPropertiesIntern()
            CalculatePropertyMappings(oDocument)
            SavePropertiesToFile(oDocument)
            g_Logging.WriteLog(2, "End Set mapped properties")
            g_Logging.UnindentLog()
        End If
    End Sub

    Public Sub InitPropertiesIntern()
        'In InitHauptdialog nötig, um alle temporär codierten oder gelesenen Eigenschaftswerte vor Dialog zurück zu setzen
        PropertiesIntern.Clear()
    End Sub

    Public Function UserDialogWished() As Boolean
        'Checks the calculated Mapping information to show zero or more dialog parts specified.
        If gbMappingEnabled = False Then
            Return True
        End If
        UserDialogWished = True                         'Standard ist UserDialog ja
        ' Relies on aMapKeyFound from the last CalculatePropertyMappings pass; the first rule
        ' whose key matched and that has NoDialogWhenKeyFound set returns False, and otherwise the
        ' result is True.
        If aMappings.Length > 0 Then
            Dim index As Integer
            For index = 0 To aMappings.Length - 1      'Find first entry Where mapping found with option NoDialog recognized
                If aMapKeyFound(index) And aMappings(index).NoDialogWhenKeyFound Then
                    g_Logging.WriteLog("MAP ", 4, "No Dialog, " & "Key found: " & aMappings(index).sKeyProp)
                    UserDialogWished = False                   'Mapping-Bedingung erfüllt, keine Dialogfrage
                    Exit Function                              'Avoid more checking
                End If
            Next
        End If
    End Function

    'Speichert alle Properties aus der internen Liste in Occurence-Properties ab, falls Änderungen stattgefunden haben!
    Public Sub SavePropertiesToFile(ByRef oDocument As Object)
        Dim PropItem As cProperty

        ' When the dialog is enabled and DoDialog is set, rules are evaluated again on the
        ' existing cache, which is not cleared here, so values already cached feed the templates.
        If SE_AskProperties.gbDialogEnabled And DoDialog Then
            CalculatePropertyMappings(oDocument)
        End If

        'Speichern der Änderungen:
        g_Logging.WriteLog("MAP ", 4, "Save changed Properties")
        ' Visits the cache in key order; properties that were only read, or were set back to their
        ' read value, are not written.
        For Each PropItem In PropertiesIntern
            With PropItem
                If .Changed Then
                    ' Values are trimmed before writing, so leading and trailing spaces produced
                    ' by a template are not stored.
                    SEPropertyFunctions.SetDocPropertyByName(oDocument, .PropCollection, .PropName, .Value.Trim)
                End If
            End With
        Next
    End Sub
#End Region

    Public Sub CalculatePropertyMappings(ByRef oDocument As Object)
        Dim i As Integer

        If Not gbMappingEnabled Then
            Exit Sub
        End If

        g_Logging.IndentLog()
        g_Logging.WriteLog("MAP ", 2, "Calculate all mappings")

        ' Each rule's flag is reset just before it is evaluated, so UserDialogWished sees only
        ' this pass. Rules run in index order on a shared cache, so a template can use a target
        ' already set by an earlier rule in the same pass.
        For i = 0 To aMappings.Length - 1
            'Initialisieren des aMapKeyFound array Werte:
            aMapKeyFound(i) = False
            CalculateMapping(i, oDocument)
        Next
        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Evaluates one rule and returns the new target value, or Nothing when the index is out of
    ''' range, the key does not match or the template cannot be filled.
    ''' </summary>
    Public Function CalculateMapping(ByVal Mapindex As Integer, ByRef oDocument As Object) As String
        Dim sNewValue, sOldValue, sKeyValue As String
        Dim bChanged, bMapTarget As Boolean

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "MAP "

        CalculateMapping = Nothing
        If Mapindex >= 0 And Mapindex < aMappings.Length Then
            With aMappings(Mapindex)
                ' A rule with empty key collection and property always matches: sKeyValue becomes
                ' "" and its configured value is Nothing.
                If .sKeyColl = "" And .sKeyProp = "" Then
                    sKeyValue = ""                                  'Empty Key prop defines alwas found with value ""
                Else
                    sKeyValue = PropertiesIntern.GetProperty(oDocument, .sKeyColl, .sKeyProp, bChanged, bMapTarget)
                End If

                ' A key property absent from the document is cached as Nothing and never matches,
                ' even when the rule has no required value.
                If Not sKeyValue Is Nothing Then                        'Wenn Mapping-Startkriteriumsproperty !!gefunden!!
                    If .sKeyValue Is Nothing Then
                        aMapKeyFound(Mapindex) = True
                    Else
                        ' Example: a key option "A|status|done" matches only when A|status reads
                        ' "done".
                        If .sKeyValue = sKeyValue Then
                            aMapKeyFound(Mapindex) = True
                        End If
                    End If

                    ' The flag is only ever set to True here; CalculatePropertyMappings clears it,
                    ' so a direct call keeps a True left over from an earlier pass.
                    If aMapKeyFound(Mapindex) Then
                        g_Logging.WriteLog("MAP ", 3, "Key found: " & .sKeyProp & " in " & .sKeyColl & IIf(.sKeyValue Is Nothing, "", "(" & .sKeyValue & ")").ToString)

                        'Calculate new Map-String:
                        sNewValue = sGetMappedString(.sMapping, oDocument)
                        If sNewValue Is Nothing Then
                            g_Logging.WriteLog("MAP ", 3, "Error when combining new string")
                        Else
                            g_Logging.WriteLog("MAP ", 3, "New combined string: <" & sNewValue & ">")
                        End If

                        ' Loads the target into the cache if it is not there, which
                        ' SetPropertyValue requires, and flags it as a map target; this happens
                        ' even when the template failed.
                        sOldValue = PropertiesIntern.GetTargetProperty(oDocument, .sDestColl, .sDestProp)

                        If Not sNewValue Is Nothing Then
                            CalculateMapping = sNewValue
                            ' Through the cProperty setter, the target becomes Changed only if the
                            ' new value differs from the value read.
                            PropertiesIntern.SetPropertyValue(.sDestColl, .sDestProp, sNewValue)
                        End If
                    Else
                        g_Logging.WriteLog("MAP ", 3, "Key not found: " & .sKeyProp & " in " & .sKeyColl & IIf(.sKeyValue Is Nothing, "", "(" & .sKeyValue & ")").ToString)
                    End If
                Else
                    g_Logging.WriteLog("MAP ", 3, "Key Property not found: " & .sKeyProp & " in " & .sKeyColl)
                End If
            End With
        Else
            'Mapindex is NOT inside the array!!
        End If
        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Returns the ToUserName of the first entry whose FromUserName equals the lowercased input,
    ''' and falls back to sStandardUser when nothing matches or the match is empty. With separator
    ''' ";", the line "u1;Name One" maps "U1" to "Name One".
    ''' </summary>
    Public Function GetTableUsername(ByVal sUsername As String) As String
        Dim i As Integer

        'Entsprechend der Tabelle Replacement Benutzernamen setzen
        GetTableUsername = ""
        For i = 0 To aUserReplaces.Length - 1
            With aUserReplaces(i)
                If .FromUserName = LCase(sUsername) Then
                    GetTableUsername = .ToUserName
                    Exit For
                End If
            End With
        Next
        If GetTableUsername = "" Then
            GetTableUsername = sStandardUser
        End If
    End Function

    ''' <summary>
    ''' Fills a template by collecting each &lt;collection|name&gt; placeholder, reading its value
    ''' through the cache and replacing it. Returns Nothing when a placeholder lacks '|' or a value
    ''' is missing, and "" for an empty template.
    ''' </summary>
    Private Function sGetMappedString(ByVal sMapping As String, ByVal oDocument As Object) As String
        ' The arrays hold up to 11 placeholders (indices 0 to 10); a twelfth raises
        ' IndexOutOfRangeException.
        Dim sName(10), sSubName(10), sText, sSearch As String
        Dim index, subindex, pos As Integer

        If sMapping <> "" Then
            pos = 0
            subindex = 0
            sText = sGetNamedSubString(pos, sMapping, "<", ">")
            ' sGetNamedSubString sets pos to 0 when no further placeholder exists, and otherwise
            ' past the closing '>', which is always above 0, so the loop visits every placeholder.
            Do While pos > 0
                ' An empty "<>" is skipped and stays in the text.
                If sText <> "" Then
                    Dim sSplitStrings() As String
                    sSplitStrings = sText.Split(CChar("|"))
                    ' Only the first two parts are used, so for "<A|b|c>" the replacement searches
                    ' for "<A|b>" and the placeholder stays in the text.
                    If sSplitStrings.Length >= 2 Then
                        sName(subindex) = sSplitStrings(0)
                        sSubName(subindex) = sSplitStrings(1)
                        subindex += 1
                    Else
                        subindex = 0
                        sGetMappedString = Nothing
                        Exit Function
                    End If
                End If
                sText = sGetNamedSubString(pos, sMapping, "<", ">")
            Loop
            sText = sMapping

            ' Example: template "<A|x> / <B|y>" with A|x = "1" and B|y = "2" yields "1 / 2";
            ' Replace hits every occurrence, so a repeated placeholder is filled on its first
            ' pass.
            For index = 0 To subindex - 1
                sSearch = PropertiesIntern.GetProperty(oDocument, sName(index), sSubName(index))

                If Not sSearch Is Nothing Then
                    sText = sReplaceNamedSubString(sText, sName(index) & "|" & sSubName(index), sSearch, "<", ">")
                Else
                    sText = Nothing
                    Exit For
                End If
            Next

            sGetMappedString = sText

        Else
            sGetMappedString = ""
        End If

    End Function

    ''' <summary>
    ''' The next name between sStart and sEnd at or after pos (0-based); pos moves behind it, or
    ''' becomes 0 when no further name is found.
    ''' </summary>
    Private Function sGetNamedSubString(ByRef pos As Integer, ByVal sText As String, ByVal sStart As String, ByVal sEnd As String) As String
        Dim nStart, nEnd As Integer

        nStart = sText.IndexOf(sStart, pos)
        ' The end marker is searched only after the start marker; when nStart < 0, OrElse skips
        ' reading nEnd.
        If nStart >= 0 Then nEnd = sText.IndexOf(sEnd, nStart + sStart.Length)
        If nStart < 0 OrElse nEnd < 0 Then
            pos = 0
            Return ""
        End If
        pos = nEnd + sEnd.Length
        ' Example: text "a <X|y> b" with pos 0 returns "X|y" and moves pos to 7.
        Return sText.Substring(nStart + sStart.Length, nEnd - nStart - sStart.Length)
    End Function

    Private Function sReplaceNamedSubString(ByVal sText As String, ByVal sName As String, ByVal sValue As String, ByVal sStart As String, ByVal sEnd As String) As String
        ' Replaces every occurrence of the bracketed name, matched exactly as written.
        Return sText.Replace(sStart & sName & sEnd, sValue)
    End Function

End Module
