Option Explicit On

''' <summary>
''' Publishes user variables as custom properties: each UserVarOptions\UserVariable0..9 entry is
''' "Variable" or "Variable|Property"; the variable's (or dimension's) value goes into the
''' property named after it.
''' </summary>
Module SE_Additional_Vars

    Public gbVariablesEnabled As Boolean
    Private ReadOnly maUserVars As New List(Of String())

    Public Sub GetConfiguration(ByRef MyConfig As ClsOptions)
        Dim sEntry As String

        gbVariablesEnabled = CBool(MyConfig.GetOption("ToolOptions\EnableVariablePublish"))
        ' Cleared first, so reading the configuration again replaces the list instead of adding
        ' duplicate entries.
        maUserVars.Clear()
        For i As Integer = 0 To 9
            sEntry = Trim(CStr(MyConfig.GetOption("UserVarOptions\UserVariable" & i.ToString)))
            ' Blank entries are skipped; the last part of the split is the property name, so
            ' "Mass" writes property Mass and "Mass|Weight" writes property Weight.
            If sEntry <> "" Then maUserVars.Add(sEntry.Split("|"c))
        Next

        If gbVariablesEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "::User Variables:: ON")
            For Each aVar As String() In maUserVars
                g_Logging.WriteLog("CONF", 0, 0, "V:<" & aVar(0) & "> P:<" & aVar(aVar.Length - 1) & ">")
            Next
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::User Variables:: OFF")
        End If
    End Sub

    Public Sub SetUserProperties(ByRef oDoc As Object)
        Dim dValue As Double

        ' Relies on the list GetConfiguration filled; with publishing off nothing is written.
        If Not gbVariablesEnabled Then Exit Sub
        g_Logging.IndentLog()
        For Each aVar As String() In maUserVars
            ' A result above 0 means dValue holds the value to write; otherwise the miss is logged
            ' at Details level.
            If TestVariableTypeAndReturnValue(oDoc, aVar(0), dValue) > 0 Then
                SEPropertyFunctions.SetDocCustomProperty(oDoc, aVar(aVar.Length - 1), dValue)
            Else
                g_Logging.WriteLog("VARS", 2, "User variable not found: " & aVar(0))
            End If
        Next
        ' Undoes the IndentLog above, so later log lines keep their depth.
        g_Logging.UnindentLog()
    End Sub

End Module
