''' <summary>
''' Reads, writes and deletes named attributes on a late-bound COM object, keeping them all in one
''' attribute set whose name is held in AttributeListName. Each member first checks
''' IsAttributeSetPresent, then walks the object's AttributeSets to find the set whose SetName
''' matches, then walks that set's attributes by Name. Each set or attribute that is skipped is
''' passed to ReleaseCOM at once, and the Finally block of each member passes the remaining
''' references to ReleaseCOM again. Exceptions are caught and discarded, so a failure shows only as
''' the member's default result. SetAttributeByName calls CreateAttrSet first, so writing to an
''' object without the set creates that set.
''' </summary>
Class SE_Attributes

    ''' <summary>
    ''' Every member except DeleteAttributeSetByName looks only in the set with this name, so
    ''' changing it between calls sends later reads and writes to a different set.
    ''' </summary>
    Property AttributeListName As String
    Sub New()
        ' A new instance works on the set named "Default" until AttributeListName is reassigned.
        AttributeListName = "Default"
    End Sub

    ''' <summary>
    ''' The parameter is untyped, so every call on it is late-bound. The result is 0 when the set is
    ''' absent or when any COM call throws.
    ''' </summary>
    ReadOnly Property AttributesCount(SEObjekt) As Integer
        Get
            Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
            Dim teileAttributeSet As SolidEdgeFramework_VALRETIA.AttributeSet = Nothing
            Dim Result As Integer = 0
            Try
                If SEObjekt.IsAttributeSetPresent(AttributeListName) Then
                    teileAttributeSets = SEObjekt.AttributeSets
                    ' Non-matching sets are released during the loop, so after Exit For only the
                    ' matching set is still held, and the Finally block releases it.
                    For Each teileAttributeSet In teileAttributeSets
                        If teileAttributeSet.SetName = AttributeListName Then
                            Result = teileAttributeSet.Count
                            Exit For
                        Else
                            ReleaseCOM(teileAttributeSet)
                        End If
                    Next
                End If
            Catch ex As Exception
            Finally
                ReleaseCOM(teileAttributeSet)
                ReleaseCOM(teileAttributeSets)
            End Try
            Return Result
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when the set is absent or when a call throws before the loop starts. If the
    ''' set exists but holds no attributes, the result is an empty list.
    ''' </summary>
    Function AttributeNames(SEObjekt) As ArrayList
        Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
        Dim teileAttributeSet As SolidEdgeFramework_VALRETIA.AttributeSet = Nothing
        Dim teileAttribute As SolidEdgeFramework_VALRETIA.Attribute = Nothing
        AttributeNames = Nothing
        Try
            If SEObjekt.IsAttributeSetPresent(AttributeListName) Then
                teileAttributeSets = SEObjekt.AttributeSets
                For Each teileAttributeSet In teileAttributeSets
                    ' A new list is made for each set visited, and only the matching set adds
                    ' names before Exit For. Example: with sets "A" then "Default", the list made
                    ' at "A" is replaced at "Default" and filled there.
                    AttributeNames = New ArrayList()
                    If teileAttributeSet.SetName = AttributeListName Then
                        For Each teileAttribute In teileAttributeSet
                            AttributeNames.Add(teileAttribute.Name)
                            ReleaseCOM(teileAttribute)
                        Next
                        Exit For
                    Else
                        ReleaseCOM(teileAttributeSet)
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            ReleaseCOM(teileAttribute)
            ReleaseCOM(teileAttributeSet)
            ReleaseCOM(teileAttributeSets)
        End Try
    End Function
    ''' <summary>
    ''' AttrType is written only when a match is found, so the caller's value stays as it was when
    ''' the result is False.
    ''' </summary>
    Function IsAttributePresent(SEObjekt As Object, AttrName As String, ByRef AttrType As Integer) As Boolean
        Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
        Dim teileAttributeSet As SolidEdgeFramework_VALRETIA.AttributeSet = Nothing
        Dim teileAttribute As SolidEdgeFramework_VALRETIA.Attribute = Nothing
        IsAttributePresent = False
        Try
            If SEObjekt.IsAttributeSetPresent(AttributeListName) Then
                teileAttributeSets = SEObjekt.AttributeSets
                For Each teileAttributeSet In teileAttributeSets
                    If teileAttributeSet.SetName = AttributeListName Then
                        For Each teileAttribute In teileAttributeSet
                            If teileAttribute.Name = AttrName Then
                                IsAttributePresent = True
                                AttrType = teileAttribute.Type
                                ReleaseCOM(teileAttribute)
                                ' Exit For here leaves only the inner loop, and the outer Exit For
                                ' below then stops the walk over sets.
                                Exit For
                            Else
                                ReleaseCOM(teileAttribute)
                            End If
                        Next
                        Exit For
                    Else
                        ReleaseCOM(teileAttributeSet)
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            ReleaseCOM(teileAttribute)
            ReleaseCOM(teileAttributeSet)
            ReleaseCOM(teileAttributeSets)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first matching attribute's Value as text, or "" when the set or the attribute is
    ''' missing. If Value is Nothing, ToString throws, the exception is caught, and the result stays
    ''' "".
    ''' </summary>
    Function GetAttributeByName(SEObjekt As Object, AttrName As String) As String
        Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
        Dim teileAttributeSet As SolidEdgeFramework_VALRETIA.AttributeSet = Nothing
        Dim teileAttribute As SolidEdgeFramework_VALRETIA.Attribute = Nothing
        GetAttributeByName = ""
        Try
            If SEObjekt.IsAttributeSetPresent(AttributeListName) Then
                teileAttributeSets = SEObjekt.AttributeSets
                For Each teileAttributeSet In teileAttributeSets
                    If teileAttributeSet.SetName = AttributeListName Then
                        For Each teileAttribute In teileAttributeSet
                            If teileAttribute.Name = AttrName Then
                                GetAttributeByName = teileAttribute.Value.ToString
                                ReleaseCOM(teileAttribute)
                                Exit For
                            Else
                                ReleaseCOM(teileAttribute)
                            End If
                        Next
                        Exit For
                    Else
                        ReleaseCOM(teileAttributeSet)
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            ReleaseCOM(teileAttribute)
            ReleaseCOM(teileAttributeSet)
            ReleaseCOM(teileAttributeSets)
        End Try
    End Function
    ''' <summary>
    ''' The value is stored as a string, both when an existing attribute is updated and when a new
    ''' one is added.
    ''' </summary>
    Sub SetAttributeByName(SEObjekt As Object, AttrName As String, Value As String)
        Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
        Dim teileAttributeSet As SolidEdgeFramework_VALRETIA.AttributeSet = Nothing
        Dim teileAttribute As SolidEdgeFramework_VALRETIA.Attribute = Nothing
        Dim foundAttrName As Boolean
        Try
            ' CreateAttrSet runs before AttributeSets is read, so that the loop below can find the
            ' set it just added.
            If Not (SEObjekt.IsAttributeSetPresent(AttributeListName)) Then
                CreateAttrSet(SEObjekt)
            End If
            teileAttributeSets = SEObjekt.AttributeSets
            foundAttrName = False
            For Each teileAttributeSet In teileAttributeSets
                If teileAttributeSet.SetName = AttributeListName Then
                    For Each teileAttribute In teileAttributeSet
                        If teileAttribute.Name = AttrName Then
                            foundAttrName = True
                            teileAttribute.Value = Value
                            ReleaseCOM(teileAttribute)
                            Exit For
                        Else
                            ReleaseCOM(teileAttribute)
                        End If
                    Next
                    ' Reached after the inner loop ends with no name match. Example: if "Mass" is
                    ' absent, Add("Mass", igAttributeText) creates a text attribute and then its
                    ' Value is set.
                    If Not (foundAttrName) Then
                        teileAttribute = teileAttributeSet.Add(AttrName, (SolidEdgeFramework_VALRETIA.AttributeTypeConstants.igAttributeText))
                        teileAttribute.Value = Value
                        ReleaseCOM(teileAttribute)
                    End If
                    Exit For
                Else
                    ReleaseCOM(teileAttributeSet)
                End If
            Next
        Catch ex As Exception
        Finally
            ReleaseCOM(teileAttribute)
            ReleaseCOM(teileAttributeSet)
            ReleaseCOM(teileAttributeSets)
        End Try
    End Sub
    ''' <summary>
    ''' The set is added only when absent, so calling this again on the same object adds no second
    ''' set with the same name.
    ''' </summary>
    Sub CreateAttrSet(SEObjekt)
        Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
        Try
            If Not (SEObjekt.IsAttributeSetPresent(AttributeListName)) Then
                teileAttributeSets = SEObjekt.AttributeSets
                teileAttributeSets.Add(AttributeListName)
            End If
        Catch ex As Exception
        Finally
            ReleaseCOM(teileAttributeSets)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other members, this skips the IsAttributeSetPresent check. If no set matches, the
    ''' loop runs to its end and nothing is removed.
    ''' </summary>
    Sub DeleteAttributeByName(SEObjekt As Object, AttrName As String)
        Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
        Dim teileAttributeSet As SolidEdgeFramework_VALRETIA.AttributeSet = Nothing
        Dim teileAttribute As SolidEdgeFramework_VALRETIA.Attribute = Nothing
        Try
            teileAttributeSets = SEObjekt.AttributeSets
            For Each teileAttributeSet In teileAttributeSets
                If teileAttributeSet.SetName = AttributeListName Then
                    For Each teileAttribute In teileAttributeSet
                        If teileAttribute.Name = AttrName Then
                            ReleaseCOM(teileAttribute)
                            ' The attribute reference is released before Remove, and Exit For
                            ' right after stops enumerating the set that was just changed.
                            teileAttributeSet.Remove(AttrName)
                            Exit For
                        Else
                            ReleaseCOM(teileAttribute)
                        End If
                    Next
                    Exit For
                Else
                    ReleaseCOM(teileAttributeSet)
                End If
            Next
        Catch ex As Exception
        Finally
            ReleaseCOM(teileAttribute)
            ReleaseCOM(teileAttributeSet)
            ReleaseCOM(teileAttributeSets)
        End Try
    End Sub
    ''' <summary>
    ''' Works on the set named by AttrSetName rather than AttributeListName, and does nothing when
    ''' that set is absent.
    ''' </summary>
    Sub DeleteAttributeSetByName(SEObjekt As Object, AttrSetName As String)
        Dim teileAttributeSets As SolidEdgeFramework_VALRETIA.AttributeSets = Nothing
        Try
            If SEObjekt.IsAttributeSetPresent(AttrSetName) Then
                teileAttributeSets = SEObjekt.AttributeSets
                teileAttributeSets.Remove(AttrSetName)
            End If
        Catch ex As Exception
        Finally
            ReleaseCOM(teileAttributeSets)
        End Try
    End Sub
End Class
