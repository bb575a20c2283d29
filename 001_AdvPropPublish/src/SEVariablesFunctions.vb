''' <summary>
''' Reads, creates, deletes and exposes named entries in a document's Variables collection, telling
''' user variables apart from dimensions by their Type. Each routine looks a name up with Query or
''' Translate and acts on the first or only match. Dimensions are never deleted, and CreateVariable
''' only changes how they are exposed. Every routine indents the shared log and sets its module to
''' "VARS" before the lookup, then unindents afterwards. It releases its COM references outside the
''' Try, so the cleanup also runs after a swallowed exception.
''' </summary>
Module SEVariablesFunctions

    ''' <summary>
    ''' Returns True only when Query yields exactly one match. Dimensions and variables both count.
    ''' No match, several matches, or any exception while reading Variables all give False.
    ''' </summary>
    Function bTestVariableExists(ByRef SEDocument As Object, ByRef VariableName As String) As Boolean
        Dim SEVariables As SolidEdgeFramework_VALRETIA.Variables = Nothing
        Dim SEVariableList As SolidEdgeFramework_VALRETIA.VariableList = Nothing

        Tool_Commons.g_Logging.IndentLog()
        Tool_Commons.g_Logging.LoggingModule = "VARS"
        Try
            SEVariables = SEDocument.Variables
            SEVariableList = SEVariables.Query(VariableName)
            If SEVariableList.Count = 1 Then
                Tool_Commons.g_Logging.WriteLog("VARS", 4, "Test VariableExists: " & VariableName)
                bTestVariableExists = True
            Else
                bTestVariableExists = False
            End If
        Catch ex As Exception
            bTestVariableExists = False
        End Try
        ' Unindent and release sit after the Try, so the indent from the start is undone even when
        ' the lookup fails.
        Tool_Commons.g_Logging.UnindentLog()
        ToolBase.ReleaseCOM(SEVariableList)
        ToolBase.ReleaseCOM(SEVariables)
    End Function

    ''' <summary>
    ''' Test if a Dimension or Variable exists, and return the value of the Dimension or Variable
    ''' The Function returns
    '''-1 if it failed to read the variables
    '''0 if it could not find the dimension or variable
    '''1 if it found the variable
    '''2 if it found a dimension
    ''' </summary>
    ''' <param name="SEDocument"></param>
    ''' <param name="VariableName"></param>
    ''' <param name="VarValue">Returns the Value of the Variable that was found</param>
    ''' <returns></returns>
    Public Function TestVariableTypeAndReturnValue(ByRef SEDocument As Object, ByRef VariableName As String, ByRef VarValue As Double) As Integer
        Dim SEVariables As SolidEdgeFramework_VALRETIA.Variables = Nothing
        Dim SEVariableList As SolidEdgeFramework_VALRETIA.VariableList = Nothing

        Tool_Commons.g_Logging.IndentLog()
        Tool_Commons.g_Logging.LoggingModule = "VARS"
        ' The default of -1 is still returned when exactly one match is found but its Type is
        ' neither dimension nor variable. VarValue is written only on results 1 and 2 and
        ' otherwise keeps the caller's value.
        TestVariableTypeAndReturnValue = -1 ' Fails to find any part or assembly dimensions or variables
        Try
            SEVariables = SEDocument.Variables
            SEVariableList = SEVariables.Query(VariableName)
            ' Two or more matches count as not found and return 0, the same as no match.
            If SEVariableList.Count = 1 Then
                'Check that it is a variable and not a dimension
                If SEVariableList.Item(1).Type = SolidEdgeConstants_VALRETIA.ObjectType.igDimension Then
                    ' The dimension branch is tested first. A matching dimension with value 25
                    ' sets VarValue to 25 and returns 2.
                    VarValue = SEVariableList.Item(1).value
                    Tool_Commons.g_Logging.WriteLog("VARS", 4, "DIM Variable exists: " & VariableName & "=" & VarValue)
                    TestVariableTypeAndReturnValue = 2
                ElseIf SEVariableList.Item(1).Type = SolidEdgeConstants_VALRETIA.ObjectType.igVariable Then
                    VarValue = SEVariableList.Item(1).value
                    Tool_Commons.g_Logging.WriteLog("VARS", 4, "Variable exists: " & VariableName & "=" & VarValue)
                    TestVariableTypeAndReturnValue = 1
                End If
            Else
                TestVariableTypeAndReturnValue = 0
            End If
        Catch ex As Exception
            TestVariableTypeAndReturnValue = -1
        End Try
        Tool_Commons.g_Logging.UnindentLog()
        ToolBase.ReleaseCOM(SEVariableList)
        ToolBase.ReleaseCOM(SEVariables)

    End Function

    ''' <summary>
    ''' Uses Translate, which resolves a single name, where the other routines use Query. Only user
    ''' variables are deleted; a dimension with that name is logged and left. Any exception, such as
    ''' a failed lookup, is swallowed and the call does nothing.
    ''' </summary>
    Public Sub DeleteVariable(ByRef SEDocument As Object, VariableName As String)
        Dim SEVariable As SolidEdgeFramework_VALRETIA.variable = Nothing
        Dim SEVariables As SolidEdgeFramework_VALRETIA.Variables = Nothing
        Tool_Commons.g_Logging.IndentLog()
        Tool_Commons.g_Logging.LoggingModule = "VARS"
        Try
            SEVariables = SEDocument.Variables
            SEVariable = SEVariables.Translate(VariableName)
            If Not SEVariable Is Nothing Then
                If SEVariable.Type = SolidEdgeConstants_VALRETIA.ObjectType.igDimension Then
                    Tool_Commons.g_Logging.WriteLog("VARS", 4, "will not delete Dimenstion variable: " & VariableName)
                ElseIf SEVariable.Type = SolidEdgeConstants_VALRETIA.ObjectType.igVariable Then
                    Tool_Commons.g_Logging.WriteLog("VARS", 4, "Variable delete: " & VariableName)
                    SEVariable.Delete()
                End If
            End If
        Catch ex As Exception
        End Try
        ' The reference is released even after Delete, because the local still holds the COM
        ' object.
        ToolBase.ReleaseCOM(SEVariable)
        ToolBase.ReleaseCOM(SEVariables)
        Tool_Commons.g_Logging.UnindentLog()
    End Sub


    ''' <summary>
    ''' Function to test and create variables
    ''' </summary>
    ''' <param name="SEDocument"></param>
    ''' <param name="VariableName">A leading "!" deletes the variable instead</param>
    ''' <param name="UnitType"></param>
    ''' <param name="ExposeName">"" and the Variable will not be exposed; otherwise it is exposed under this name
    ''' and a Custom Property with that name is removed</param>
    ''' <param name="Comment">String that gets set in the Comment</param>
    ''' <param name="DoCreate"></param>
    ''' <returns>Returns the Created or Found SE variable</returns>
    Public Function CreateVariable(ByRef SEDocument As Object, ByRef VariableName As String, ByRef UnitType As Integer, ByRef ExposeName As String, ByRef Comment As String, ByRef DoCreate As Boolean) As SolidEdgeFramework_VALRETIA.variable
        ' Control splits on a leading "!". With it, the name is deleted when it is a variable.
        ' Without it, the variable is found or created, and then its expose state and comment are
        ' brought in line with the arguments.
        Dim SEVariables As SolidEdgeFramework_VALRETIA.Variables = Nothing
        Dim SEVariableTest As Object = Nothing
        Dim SEVariable As SolidEdgeFramework_VALRETIA.variable = Nothing
        Dim SEDimension As SolidEdgeFrameworkSupport_VALRETIA.Dimension = Nothing
        Dim SEVariableList As SolidEdgeFramework_VALRETIA.VariableList = Nothing
        Tool_Commons.g_Logging.IndentLog()
        Tool_Commons.g_Logging.LoggingModule = "VARS"
        CreateVariable = Nothing
        Try
            SEVariables = SEDocument.Variables
            ' A name such as "!Length" queries "Length". Only the first match is examined. This
            ' branch never sets SEVariable, so the function returns Nothing after a delete
            ' request.
            If VariableName.StartsWith("!") Then
                SEVariableList = SEVariables.Query(VariableName.Substring(1))
                If SEVariableList.Count > 0 Then
                    SEVariableTest = SEVariableList.Item(1)
                    If SEVariableTest.Type = SolidEdgeConstants_VALRETIA.ObjectType.igDimension Then
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Found Dimension, not delete: " & VariableName)
                        ' The matched dimension is released here. The deleted variable is only
                        ' cleared at 128, since the list is released right after.
                        ToolBase.ReleaseCOM(SEVariableTest)
                    ElseIf SEVariableTest.Type = SolidEdgeConstants_VALRETIA.ObjectType.igVariable Then
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Variable delete: " & VariableName)
                        SEVariableTest.Delete()
                        SEVariableTest = Nothing
                    End If
                End If
                ToolBase.ReleaseCOM(SEVariableList)
            Else
                SEVariableList = SEVariables.Query(VariableName)
                ' When nothing matches and DoCreate is False, SEVariable stays Nothing. No expose
                ' or comment changes are made, and the function returns Nothing.
                If SEVariableList.Count = 0 Then
                    If DoCreate Then
                        'Create the Variable
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Variable create: " & VariableName)
                        ' A new variable starts with the value 0 (no formula) in the given unit type.
                        SEVariable = SEVariables.Add(VariableName, "0", UnitType)
                    End If
                Else
                    SEVariableTest = SEVariableList.Item(1)
                    If SEVariableTest.Type = SolidEdgeConstants_VALRETIA.ObjectType.igDimension Then
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Found Dimension, no variable create: " & VariableName)
                        ' Keeping the dimension in SEDimension lets its expose settings be updated
                        ' below. The function still returns Nothing for a dimension.
                        SEDimension = SEVariableTest
                        SEVariable = Nothing
                    ElseIf SEVariableTest.Type = SolidEdgeConstants_VALRETIA.ObjectType.igVariable Then
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Variable exists: " & VariableName)
                        SEVariable = SEVariableTest
                    End If
                End If
                ToolBase.ReleaseCOM(SEVariableList)
                ' SEVariableTest is cleared so the release at 192 cannot free the object now held
                ' by SEVariable or SEDimension. That release only runs when the match was neither
                ' type.
                If Not SEVariable Is Nothing Then
                    SEVariableTest = Nothing
                    If ExposeName = "" Then
                        SEVariable.ExposeName = ""
                        SEVariable.Expose = 0
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Do not Expose Variable: " & VariableName)
                    Else
                        ' A custom property named ExposeName is removed only when an unexposed
                        ' variable becomes exposed. A variable that is already exposed skips the
                        ' check.
                        If SEVariable.Expose = 0 Then
                            'The Variable is not currently exposed, but the request is to expose
                            If TestDocCustomPropertyExists(SEVariables.Parent, ExposeName) Then
                                DeleteDocCustomProperty(SEVariables.Parent, ExposeName)
                            End If
                        End If
                        SEVariable.ExposeName = ExposeName
                        SEVariable.Expose = 1
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Expose Variable: " & VariableName & "--> " & ExposeName)
                    End If
                    ' The comment is written only when it differs, so an unchanged comment causes
                    ' no write.
                    If Not SEVariable.GetComment() = Comment Then
                        SEVariable.SetComment(Comment)
                    End If
                ElseIf Not SEDimension Is Nothing Then
                    SEVariableTest = Nothing
                    ' Same expose rules as the variable branch: an empty ExposeName clears the
                    ' name and sets Expose to 0.
                    If ExposeName = "" Then
                        SEDimension.ExposeName = ""
                        SEDimension.Expose = 0
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Do not Expose Variable: " & VariableName)
                    Else
                        If SEDimension.Expose = 0 Then
                            'The Variable is not currently exposed, but the request is to expose
                            If TestDocCustomPropertyExists(SEDimension.Parent, ExposeName) Then
                                DeleteDocCustomProperty(SEDimension.Parent, ExposeName)
                            End If
                        End If
                        SEDimension.ExposeName = ExposeName
                        SEDimension.Expose = 1
                        Tool_Commons.g_Logging.WriteLog("VARS", 4, "Expose Variable: " & VariableName & "--> " & ExposeName)
                    End If
                    ' The dimension is released here because the caller never receives it.
                    ToolBase.ReleaseCOM(SEDimension)
                Else
                    ToolBase.ReleaseCOM(SEVariableTest)
                End If
            End If
            ' The variable reference is not released here, so the caller receives it and must
            ' release it. A new variable created at 139 with an exposed name gets the same expose
            ' and comment handling as a variable that was found.
            CreateVariable = SEVariable
        Catch ex As Exception
            CreateVariable = Nothing
        End Try
        ' Released after the Try, so this runs on both success and a caught exception. The Catch
        ' makes the function return Nothing.
        ToolBase.ReleaseCOM(SEVariables)
        Tool_Commons.g_Logging.UnindentLog()
    End Function

End Module
