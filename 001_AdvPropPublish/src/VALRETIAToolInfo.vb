''' <summary>
''' Before GetLanguage or SetLanguage runs, the name and description are the built-in defaults.
''' </summary>
Public Class VALRETIAToolInfo
    Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo

    'Set the default name and description. These might be overwritten by the language file.
    Private m_ToolName As String = MY_NAME
    Private m_ToolDescription As String = MY_DESC

    Private m_Nls As NLS
    Private m_culture As String

    Public Function GetLanguage() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.GetLanguage
        'If the language is requested and the Nls object hasn't been created,
        'ie. this is the first call to each interface function, then make default Nls 
        'so the ToolName, ToolDescription & Button strings can be fetched initially
        If m_Nls Is Nothing Then m_Nls = New NLS : m_culture = SetMyLanguage(MY_TOOL_DEFAULT_LANGUAGE)
        Return m_culture
    End Function

    Public Sub SetLanguage(ByVal Language As String) Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.SetLanguage
        'If the language is set and the Nls object hasn't been created,
        'ie. this is the very first interface function to be called by
        'The Cage then make one after setting the Nls.
        If m_Nls Is Nothing Then m_Nls = New NLS
        ' The language file is reloaded on every call, even if the culture is unchanged.
        m_culture = SetMyLanguage(Language)
    End Sub

    Public Function GetToolShortName() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.GetToolShortName
        Return MY_SHORT_NAME
    End Function
    Public Function GetToolName() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.GetToolName
        Return m_ToolName
    End Function
    Public Function GetToolDescription() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.GetToolDescription
        Return m_ToolDescription
    End Function
    Public Function GetToolIndex() As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.GetToolIndex
        Return ToolBase.MY_TOOL_INDEX
    End Function
    Public Function GetToolKey() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.GetToolKey
        Return ToolBase.MY_TOOL_UID
    End Function
    Public Function GetToolSEVersion() As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces.IPBUToolInfo.GetToolSEVersion
        Return ToolBase.MY_SE_VERSION
    End Function

#Region "Language"
    Private Function SetMyLanguage(ByVal Culture As String) As String
        'Set language every time just in case the language has changed.
        m_Nls.LangFilePath = ""
        m_Nls.AppName = MY_SHORT_NAME
        ' Set AppName and the path before Language. LastError is read right after Language is
        ' assigned.
        m_Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        m_Nls.Language = Culture
        Dim RC As Integer
        Dim ReturnCulture As String = m_Nls.Language
        If m_Nls.LastError <> "" Then
            MsgBox("Language file error: " & m_Nls.LastError, MsgBoxStyle.Exclamation, MY_NAME)
            'Fall back on default; if that fails as well,
            'the culture is empty
            If Culture <> MY_TOOL_DEFAULT_LANGUAGE Then
                m_Nls.Language = MY_TOOL_DEFAULT_LANGUAGE
                If m_Nls.LastError <> "" Then
                    MsgBox("Language file error: " & m_Nls.LastError, MsgBoxStyle.Exclamation, MY_NAME)
                    ' An empty culture means both the requested and the default language failed.
                    ReturnCulture = ""
                Else
                    ReturnCulture = MY_TOOL_DEFAULT_LANGUAGE
                End If
            End If
        End If
        m_ToolName = m_Nls.GetNLString("VALRETIATool.ToolName", RC)
        ' Only positive codes fall back. Zero or negative keeps the fetched string.
        If RC > 0 Then
            'There was a problem getting the NL string. Use a default.
            m_ToolName = MY_NAME
        End If
        m_ToolDescription = m_Nls.GetNLString("VALRETIATool.ToolDesc", RC)
        If RC > 0 Then
            'There was a problem getting the NL string. Use a default.
            m_ToolDescription = "Erweiterte Eigenschaften in Variablen und Dateieigenschaften für Solid Edge Part, Sheet Metal und Draft"
        End If
        Return ReturnCulture
    End Function
    ''' <summary>
    ''' Any nonzero RC sets FoundError, and it is never cleared here. One flag can therefore collect
    ''' several checks. Codes other than 1 to 3 show an empty message.
    ''' </summary>
    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Tip As String, ByRef FoundError As Boolean)
        Dim ErrorText As String = ""
        If RC <> 0 Then
            Select Case RC
                Case 1
                    ErrorText = "Key: " & Tip & " not found"
                Case 2
                    ErrorText = "Substitute error: " & Tip
                Case 3
                    ErrorText = "Value error: " & Tip
            End Select
            MsgBox(ErrorText, MsgBoxStyle.Exclamation, MY_NAME)
            FoundError = True
        End If
    End Sub
#End Region
End Class
