Imports VALRETIA.Framework.Text
Imports VALRETIATool

''' <summary>
''' Gives the host the tool's name, description and identity. Name and description come from the
''' language file, with the tool's constants as fallback.
''' </summary>
Public Class VALRETIAToolInfo
    Implements VALRETIAToolInterfaces1.IPBUToolInfo

    Dim _ToolName As String = MY_NAME                      'Hardcoded Name used if error in Language File
    Dim _ToolDescription As String = MY_DESC

    ''' <summary>
    ''' Shared, so all instances use one NLS object; the first GetLanguage or SetLanguage creates
    ''' it.
    ''' </summary>
    Private Shared _Nls As NLS
    Private _culture As String

    Friend Shared Function GetNLS() As NLS
        Return _Nls
    End Function

    Public Function GetLanguage() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetLanguage
        'Alle im Folgenden angeforderten language spezifischen Strings sol
        'ten in GetToolruleInfo mit Language zurückgegeben werden, letzteres kommt in Zukunft wohl aus der Registry

        If _culture Is Nothing Then
            ' Only the first call of an instance loads: the default language, or the language of
            ' the shared NLS object another instance made. Later calls return the stored culture,
            ' including one set by SetLanguage.
            Dim Culture As String = If(_Nls Is Nothing, MY_TOOL_DEFAULT_LANGUAGE, _Nls.Language)
            If _Nls Is Nothing Then _Nls = New NLS
            _culture = SetMyLanguage(Culture)
        End If

        Return _culture

    End Function

    Public Sub SetLanguage(ByVal Language As String) Implements VALRETIAToolInterfaces1.IPBUToolInfo.SetLanguage
        ' Always reloads, unlike GetLanguage.
        If _Nls Is Nothing Then _Nls = New NLS
        _culture = SetMyLanguage(Language)
    End Sub

    Public Function GetToolShortName() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolShortName
        Return MY_SHORT_NAME
    End Function

    Public Function GetToolName() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolName
        Return _ToolName
    End Function

    Public Function GetToolDescription() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolDescription
        Return _ToolDescription
    End Function

    Public Function GetToolIndex() As Integer Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolIndex
        Return MY_TOOL_INDEX
    End Function

    Public Function GetToolKey() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolKey
        Return MY_TOOL_UID
    End Function

    Public Function GetToolSEVersion() As Integer Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolSEVersion
        Return MY_SE_VERSION
    End Function

    Private Function SetMyLanguage(ByVal Culture As String) As String
        Dim WarningRC As Integer
        _Nls.LangFilePath = ""                                    'Sucht den Pfad zum Language-Ordner starten im bin-Ordner des test-tools
        _Nls.AppName = MY_SHORT_NAME
        _Nls.LangFilePath = GetLanguageSource(My.Application.Info.DirectoryPath)

        ' Setting Language loads the file; failures show up in LastError.
        _Nls.Language = Culture
        Dim myCulture = _Nls.Language
        ' On error, tries the default language once and returns "" if that also fails. If the
        ' failing culture already was the default, the culture read back from _Nls is returned.
        If _Nls.LastError <> "" Then
            MsgBox("Language file error: " & _Nls.LastError, MsgBoxStyle.Exclamation, MY_NAME)
            If Culture <> MY_TOOL_DEFAULT_LANGUAGE Then
                _Nls.Language = MY_TOOL_DEFAULT_LANGUAGE
                If _Nls.LastError <> "" Then
                    MsgBox("Language file error: " & _Nls.LastError, MsgBoxStyle.Exclamation, MY_NAME)
                    myCulture = ""
                Else
                    myCulture = MY_TOOL_DEFAULT_LANGUAGE
                End If
            End If
        End If

        ' A positive WarningRC means the key could not be used, so the constants apply.
        _ToolName = _Nls.GetNLString("VALRETIATool.ToolName", WarningRC)
        If WarningRC > 0 Then _ToolName = MY_NAME
        _ToolDescription = _Nls.GetNLString("VALRETIATool.ToolDesc", WarningRC)
        If WarningRC > 0 Then _ToolDescription = MY_DESC

        Return myCulture
    End Function

    ''' <summary>
    ''' Codes 1 to 3 get a message. Any other nonzero code shows an empty message but still sets
    ''' FoundError.
    ''' </summary>
    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Key As String, ByRef FoundError As Boolean)
        Dim Message As String = ""
        If RC <> 0 Then
            Select Case RC
                Case 1
                    Message = "Key: " & Key & " not found"
                Case 2
                    Message = "Substitute error: " & Key
                Case 3
                    Message = "Value error: " & Key
            End Select
            MsgBox(Message, MsgBoxStyle.Exclamation, MY_NAME)  'Langtext darf max. 40 Zeichen lang sein
            FoundError = True
        End If
    End Sub

End Class
