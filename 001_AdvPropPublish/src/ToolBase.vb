Imports System.Runtime.InteropServices

''' <summary>
''' Constants and helpers shared by the tool; the host reads most of these values through
''' VALRETIAToolInfo.
''' </summary>
Module ToolBase
    ' Name:         ToolBase
    ' Description:  Base information for the tool.
    '
    ' VALRETIA Tool Vorlage
    ' Verwendung
    ' Diese Datei kann aktualisiert werden, wenn eine neue Version der Bibliothek verfügbar wird.
    
    Public Declare Auto Function SetParent Lib "user32.dll" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
    Public Const MY_SE_VERSION As Integer = 107
    Public Const MY_SE_VERSION_STR As String = "107"

    ' Name:         MY_TOOL_INDEX
    ' Description:  This constant describes the tool index of the tool.
    '               The constant is purely arbitrary, however it is not recommended to reuse existing constants.
    Public Const MY_TOOL_INDEX As Integer = 7

    ' Name:         MY_SHORT_NAME
    ' Description:  This is the ShortName of the tool and it is used for file names etc.
    '               This name must be valid for file names and registration/licensing keys.
    Public Const MY_SHORT_NAME As String = "AdvProp"

    ' Name:         MY_NAME
    ' Description:  This is the default name of the tool and it is used when the language file does not exist.
    Public Const MY_NAME As String = "Advanced Property Publisher"

    ' Name:         MY_DESC
    ' Description:  This is the default description and it is used when the language file does not exist.
    Public Const MY_DESC As String = "Erweiterte Eigenschaften in Variablen und Dateieigenschaften für Solid Edge Part, Sheet Metal und Draft"
    
    ' Name:         MY_TOOL_UID
    ' Description:  Unique GUID for this tool for use in the registry.
    Public Const MY_TOOL_UID As String = "{F7E6D44C-5109-4c97-A531-D690E1DCC603}"

    ''' <summary>
    ''' Culture that SetMyLanguage falls back to when the requested language file fails to load.
    ''' GetLanguage also uses it before any language has been set.
    ''' </summary>
    Public Const MY_TOOL_DEFAULT_LANGUAGE As String = "de-DE"


    ' Name:         LOG_FILE_NAME
    ' Description:  This is the name of the log file which is created when the logging feature
    '               is enabled.
    Public Const LOG_FILE_NAME As String = "AdvPropPublish.log"
    Public Const VARIABLE_COMMENT As String = "VALRETIA AdvPropPublisher, published this variable"
    Public Const VARIABLE_OLD_COMMENT As String = "VALRETIA AdvPropPublisher, old variable, do not use"
    ''' <summary>
    ''' Ends with ": " so that a variable name can be appended directly.
    ''' </summary>
    Public Const VARIABLE_ERROR_VAR_COMMENT As String = "VALRETIA AdvPropPublisher, variable not defined: "
    Public Const VARIABLE_ERROR_COMMENT As String = "VALRETIA AdvPropPublisher, value not valid"
    Public Const PHYS_VERSION_NUMBER As String = "__PAP_Phys_Version"
    Public Const SE_Proptype_Long As Integer = 3
    Public Const SE_Proptype_Double As Integer = 5
    Public Const SE_Proptype_Boolean As Integer = 11
    Public Const SE_Proptype_String As Integer = 30
    Public Const SE_Proptype_Date As Integer = 64

    Public Const TYPE_NAME_Long As String = "Long"
    Public Const TYPE_NAME_Short As String = "Short"
    Public Const TYPE_NAME_Integer As String = "Integer"
    Public Const TYPE_NAME_Double As String = "Double"
    Public Const TYPE_NAME_Single As String = "Single"
    Public Const TYPE_NAME_Boolean As String = "Boolean"
    Public Const TYPE_NAME_String As String = "String"
    Public Const TYPE_NAME_Date As String = "Date"
    ' Name:         GetLanguageSource
    ' Description:  Returns the path to the language directory used for tool localization.
    ' Parameters:   string Startpath
    '               Startpath of the tool
    ' Returns:      path of the language dir
    Friend Function GetLanguageSource(ByVal Startpath As String) As String
        ' Get the culture path
        Dim LanguageSourceDir As New System.IO.DirectoryInfo(Startpath)
        Dim LanguagePath As String = ""
        Dim CultureDirectory As String
        ' The comparison ignores case. A start folder named "Tools" is a subfolder, so the
        ' language files sit beside it. For example, "C:\X\Tools" gives "C:\X\Languages" and
        ' "C:\X" gives "C:\X\Languages". The folder is not checked for existence.
        If LanguageSourceDir.Name.ToLower = "tools" Then
            CultureDirectory = LanguageSourceDir.Parent.FullName
        Else
            CultureDirectory = LanguageSourceDir.FullName
        End If
        CultureDirectory = CultureDirectory & "\Languages"
        LanguagePath = CultureDirectory
        LanguageSourceDir = Nothing
        Return LanguagePath
    End Function
    ' Name:         RegistryPath
    ' Description:  Path of the registry entry for this tool.
    Friend Function RegistryPath() As String
        ' The key is relative, with no hive. The version comes from the Integer constant and the
        ' last segment is a literal, so changing MY_SHORT_NAME does not move this key. Example:
        ' "VALRETIA\SE Tools\Version 107\Tools\AdvProp".
        Return "VALRETIA\SE Tools\Version " & ToolBase.MY_SE_VERSION & "\Tools\AdvProp"
    End Function

    ' Name:         ReleaseCOM
    ' Description:  Release any COM object passed in.
    '               This methods is used to release COM objects properly
    '               so Solid Edge doesn't remain in memory.
    '               This should be called for Solid Edge related COM objects
    '               when finished using them (Documents, Models, etc.)
    Friend Sub ReleaseCOM(ByVal this As Object)
        ' Passing Nothing does nothing. After the release, the caller's reference must not be used
        ' again.
        If this IsNot Nothing AndAlso Marshal.IsComObject(this) Then
            Marshal.ReleaseComObject(this)
        End If
    End Sub
End Module
