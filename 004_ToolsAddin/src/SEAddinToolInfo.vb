' Holds the settings of one add-in tool, with shared helpers that read and write tool settings in
' the Windows registry. An instance keeps the tool's names, its license state, an enabled flag and
' seven parallel per-command lists. Setting Initalised to True, after Tool and
' ToolInterfaceVersion are set, asks the tool object for each command and appends one entry per
' command to every list. The shared methods read and write values under per-version keys in
' HKEY_LOCAL_MACHINE (global preferences path, enabled flag) and under a per-user key in
' HKEY_CURRENT_USER (culture, test mode).
Option Explicit On
Option Compare Binary

Imports VALRETIA_Framework.API.Log
Imports VALRETIA_Framework.API.Log.Log

Imports System.Resources
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

Imports SolidEdgeInstallData_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports System.IO
Imports System.Globalization
Imports System.Collections.Generic

Partial Friend Class SEAddinToolInfo

#Region "Constants"

    Friend Const VALRETIA_TOOL_INFO_INTERFACE_NAME = "VALRETIAToolInfo"
    Friend Const VALRETIA_TOOL_INTERFACE_NAME = "VALRETIATool"

    Private Const USER_ROOT As String = "HKEY_CURRENT_USER"
    Private Const MACHINE_ROOT As String = "HKEY_LOCAL_MACHINE"
    '
    ' Sub keys and value names under HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools - all may not apply here
    Private Const REG_KEY_TOOLS_BASE As String = "Software\VALRETIA\SE Tools"
    ''' <summary>
    ''' The {0} placeholder takes the Solid Edge version number, so a version of 20 gives the subkey
    ''' "Version 20".
    ''' </summary>
    Private Const REG_KEY_TOOLS_VERSION As String = "Version {0}"
    Private Const REG_KEY_TOOLS As String = "Tools"

    ' Tool settings - metadata
    Private Const REG_VAL_TOOL_ENABLED As String = "Enabled"

    ' Global settings
    Private Const REG_VAL_STD_CULTURE As String = "DefaultCulture"

    ''' <summary>
    ''' GetTestMode treats only the exact string "1" in this value as test mode on.
    ''' </summary>
    Private Const REG_VAL_TEST_MODE As String = "AddinTest"

    ''' <summary>
    ''' Read by GetGlobalPath and written by SetGlobalPath, under the per-version key.
    ''' </summary>
    Private Const REG_VAL_GLOB_PREF_PATH = "GlobalPreferencesPath"

#End Region


#Region "Declarations"

    ''' <summary>
    ''' Backing field for ToolShortName; its setter also fills ToolName and ToolDescription when
    ''' they are still empty.
    ''' </summary>
    Private _ShortName As String
    ''' <summary>
    ''' Starts False, and NeedsLicense can only change it while it is still False.
    ''' </summary>
    Private _NeedsLicense As Boolean = False
    Private _Initialized As Boolean = False
    ''' <summary>
    ''' Left unset, this holds the enum's zero value, LicenseOK, so a tool that never sets
    ''' NeedsLicense reports as licensed.
    ''' </summary>
    Private _Licensed As LicenseStatus

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Names start as "" so the empty checks in the ToolShortName setter see them as unset, and
    ''' Enabled defaults to True.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ToolName = ""
        ToolDescription = ""
        ToolIndex = 0
        Enabled = True

        ' All seven lists are parallel: entry i of each list describes command i, so every code
        ' path that adds to one must add to all.
        Groups = New List(Of String)
        Commands = New List(Of String)
        ToolTipTexts = New List(Of String)
        StatusBarTexts = New List(Of String)
        Icons = New List(Of String)
        CommandStyles = New List(Of Integer)
        HelpContexts = New List(Of Integer)

    End Sub

#End Region

#Region "Tool Information"

    '' Subkey name
    Public Property ToolKey As String

    ' Short name for tool
    Public Property ToolShortName() As String
        Get
            Return _ShortName
        End Get
        Set(ByVal Value As String)
            _ShortName = Value

            ' Fills the name only while it is empty: setting the short name to "X" on a fresh
            ' instance gives ToolName "X", but a ToolName set earlier is kept.
            If _ToolName = "" Then
                _ToolName = _ShortName
            End If

            If _ToolDescription = "" Then
                _ToolDescription = _ShortName
            End If
        End Set
    End Property

    ' Descriptive name for tool
    Public Property ToolName() As String

    ' Description (and current tool version)
    Public Property ToolDescription() As String

    ' Index in registry
    Public Property ToolIndex() As Integer

    ' Default language
    Public Property DefaultLanguage() As String

    ' Need license for this tool?
    Public Property NeedsLicense() As Boolean
        Get
            Return _NeedsLicense
        End Get
        Set(ByVal Value As Boolean)
            ' Once True, the flag can't be cleared and later sets are ignored. Each accepted set
            ' also overwrites _Licensed, so set NeedsLicense before Licensed or the license status
            ' is lost.
            If Not _NeedsLicense Then
                _NeedsLicense = Value

                ' If this tool needs a license set the status to LicenseInvalid. Otherwise, set to LicenseOK
                If _NeedsLicense Then
                    _Licensed = LicenseStatus.LicenseInvalid
                Else
                    _Licensed = LicenseStatus.LicenseOK
                End If
            End If
        End Set
    End Property

    ' Have a valid license?
    Public Property Licensed() As LicenseStatus
        Get
            Return _Licensed
        End Get
        Set(ByVal Value As LicenseStatus)
            ' No check here: any status, including LicenseOK, can be set whatever NeedsLicense
            ' says.
            _Licensed = Value
        End Set
    End Property

    ' Tool enabled
    Public Property Enabled() As Boolean

    ' Pointer to tool help file
    Public Property ToolHelpFile() As String

    Public Property Groups() As List(Of String)

    Public Property Commands() As List(Of String)

    Public Property ToolTipTexts() As List(Of String)

    Public Property StatusBarTexts() As List(Of String)

    Public Property Icons() As List(Of String)

    Public Property CommandStyles() As List(Of Integer)

    Public Property HelpContexts() As List(Of Integer)

    ' Tool file name
    Public Property AssName() As String

    ' Tool version string
    Public Property VersionString() As String

    ' Tool version
    Public Property ToolSEVersion() As Integer

    ''' <summary>
    ''' Setting True with a tool present appends the commands to the lists, and each further True
    ''' set appends them again. Tool and ToolInterfaceVersion must therefore be set first.
    ''' </summary>
    Public Property Initalised() As Boolean
        Get
            Return _Initialized
        End Get
        Set(ByVal Value As Boolean)
            Dim i As Short

            _Initialized = Value

            If Value AndAlso Not _Tool Is Nothing Then
                ' Get Groups and Commands if not yet saved
                For i = 0 To _Tool.GetCommandCount - 1
                    ' Only the value 1 selects the version 11 reader. Any other value, including
                    ' the default 0, uses the version 10 reader.
                    If ToolInterfaceVersion = 1 Then
                        GetToolCommandV11(_Tool, i)
                    Else
                        GetToolCommandV10(_Tool, i)
                    End If
                Next

            End If
        End Set
    End Property

    ' The tool
    Private _Tool As Object

    ''' <summary>
    ''' Kept as Object; each command reader casts it to the interface for its version, and a failed
    ''' cast lands in that reader's outer handler.
    ''' </summary>
    Public Property Tool() As Object
        Get
            Return _Tool
        End Get
        Set(ByVal Value As Object)
            _Tool = Value
        End Set
    End Property

    ' Tool version (10 or 11)
    Public Property ToolInterfaceVersion() As Integer

#End Region

#Region "Shared methods"
    '
    '======================================================================================================
    Public Shared Function GetGlobalPath(ByVal SEVersion As Integer, ByVal DefaultPath As String, ByRef SavedPath As String, ByRef DirFound As Boolean) As String
        '
        Dim RegistryKey As String = "", ReadValue As String = ""

        '
        ' Get global preferences path from registry, if empty/missing or target directory does not exists 
        ' return default path.

        RegistryKey = "HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools\" & String.Format(REG_KEY_TOOLS_VERSION, SEVersion)
        ' Outputs are reset first, so callers see no stale values when the read fails.
        DirFound = False
        SavedPath = ""

        Try
            ' A missing value name yields DefaultPath. A missing key makes GetValue return
            ' Nothing, so ToString throws and the Catch falls back to the default.
            ReadValue = Registry.GetValue(RegistryKey, REG_VAL_GLOB_PREF_PATH, DefaultPath).ToString
            SavedPath = ReadValue ' for info

            ' Cases: value empty gives the default, and DirFound says whether the default exists;
            ' the saved directory is missing gives the default with DirFound False; the saved
            ' directory exists but holds no files gives the default with DirFound True.
            If ReadValue = "" Then
                ReadValue = DefaultPath
                DirFound = Directory.Exists(ReadValue)

            Else
                If Not Directory.Exists(ReadValue) Then
                    ReadValue = DefaultPath
                Else
                    DirFound = True
                    ' GetFiles counts only files at the top level, so a folder holding only
                    ' subfolders counts as empty.
                    If (Directory.GetFiles(ReadValue)).Count = 0 Then
                        ReadValue = DefaultPath
                    End If
                End If
            End If

        Catch ex As Exception
            ' On any read error the default is used, and DirFound reflects only whether the
            ' default directory exists.
            ReadValue = DefaultPath
            DirFound = Directory.Exists(ReadValue)
        End Try

        Return (ReadValue)

    End Function

    Public Shared Sub SetGlobalPath(ByVal SEVersion As Integer, ByVal NewPath As String)
        '
        Dim RegistryKey As String = ""

        RegistryKey = "HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools\" & String.Format(REG_KEY_TOOLS_VERSION, SEVersion)

        Try
            ' SetValue creates the key if needed. Any failure, for example lacking write access to
            ' HKEY_LOCAL_MACHINE, is swallowed and the caller is not told.
            Registry.SetValue(RegistryKey, REG_VAL_GLOB_PREF_PATH, NewPath)

        Catch ex As Exception

        End Try

    End Sub

    '======================================================================================================
    '
    Friend Shared Function GetEnabled(ByVal ToolShortName As String, ByVal ToolVersion As Integer, ByVal CurrentSEVersion As Integer) As Boolean
        '
        Dim Value As String
        Dim RegistryKey As String
        Dim SEVersion As Integer
        Dim Result As Boolean = False

        '
        ' If tool was for older SE version and is not enabled for a current version return False
        '
        If ToolVersion <= 0 Then
            SEVersion = CurrentSEVersion
        Else
            SEVersion = ToolVersion
        End If

        ' A tool tied to another version returns False without reading the registry: ToolVersion
        ' 19 with current version 20 gives False.
        If SEVersion = CurrentSEVersion Then

            RegistryKey = "HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools\" & String.Format(REG_KEY_TOOLS_VERSION, SEVersion) _
                 & "\" & REG_KEY_TOOLS & "\" & ToolShortName

            Try
                ' A missing value gives "true". A missing key makes GetValue return Nothing, and
                ' the NullReferenceException from ToString is caught below as enabled.
                Value = Registry.GetValue(RegistryKey, REG_VAL_TOOL_ENABLED, "true").ToString
                If Value Is Nothing Then
                    Result = True
                Else
                    ' CBool accepts "True"/"False" as written by SetEnabled. Other text throws an
                    ' InvalidCastException, which the NullReferenceException handler does not
                    ' catch.
                    Result = CBool(Value)
                End If

            Catch ex As NullReferenceException
                Result = True

            End Try
        End If

        Return Result

    End Function

    '======================================================================================================
    '
    Friend Shared Function SetEnabled(ByVal Enable As Boolean, ByVal ToolShortName As String, ByVal ToolVersion As Integer, ByVal CurrentSEVersion As Integer) As Boolean
        '
        Dim RegistryKey As String
        Dim SEVersion As Integer
        Dim Result As Boolean = False

        '
        ' Enable/Disable a tool for the given Solid Edge version
        '
        If ToolVersion <= 0 Then
            SEVersion = CurrentSEVersion
        Else
            SEVersion = ToolVersion
        End If

        RegistryKey = "HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools\" & String.Format(REG_KEY_TOOLS_VERSION, SEVersion) _
            & "\" & REG_KEY_TOOLS & "\" & ToolShortName

        Try
            ' Boolean.ToString writes "True" or "False", which GetEnabled reads back through
            ' CBool; Result is True only when the write did not throw.
            Registry.SetValue(RegistryKey, REG_VAL_TOOL_ENABLED, Enable.ToString)
            Result = True

        Catch ex As Exception
            Result = False

        End Try

        Return Result

    End Function

    '======================================================================================================
    '
    Public Shared Function GetLanguage(ByRef LangFound As String) As String
        '
        Dim OsCulture As String
        Dim UserCulture As String
        Dim InstallCulture As String
        Dim RegistryKey As String
        Dim InstallData As SEInstallData
        '
        ' Get language from registry/SE install data
        '
        OsCulture = ""
        UserCulture = ""
        InstallCulture = ""
        ' Priority order: the per-user DefaultCulture value, then the Solid Edge install language,
        ' then the OS UI culture. The first choice found is written back to the user key.
        GetLanguage = ""
        LangFound = ""

        RegistryKey = "HKEY_CURRENT_USER\Software\VALRETIA\SE Tools"
        Try
            ' A missing key or value leaves UserCulture as "", which moves on to the install
            ' language.
            UserCulture = Registry.GetValue(RegistryKey, REG_VAL_STD_CULTURE, "").ToString
        Catch ex As Exception
        End Try

        OsCulture = Globalization.CultureInfo.CurrentUICulture.Name
        ' LangFound returns a text trace of the sources checked, for diagnostics only.
        LangFound = "OS: " & OsCulture & ", HKEY_CURRENT_USER: " & UserCulture

        If UserCulture = "" Then
            InstallData = New SEInstallDataClass
            ' The id from GetLanguageID is passed to GetCultureInfo(Integer), so it is used as a
            ' culture identifier. An id the runtime doesn't know throws here, outside any Try.
            InstallCulture = Globalization.CultureInfo.GetCultureInfo(InstallData.GetLanguageID).Name
            LangFound = LangFound & ", SE: " & InstallCulture

            ' Releases the COM object at once instead of waiting for garbage collection.
            If Not InstallData Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(InstallData) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(InstallData)
        End If

        ' When both sources are empty, the OS culture is saved. UserCulture is set so the next If
        ' returns it through the Else branch.
        If UserCulture = "" And InstallCulture = "" Then
            GetLanguage = OsCulture
            Registry.SetValue(RegistryKey, REG_VAL_STD_CULTURE, OsCulture)
            UserCulture = OsCulture
        End If

        ' Saves the install culture to the user key: if the install data gives "de-DE", it is
        ' written and returned, and the next call finds "de-DE" in the user key directly. These
        ' SetValue calls are not inside a Try.
        If UserCulture = "" And InstallCulture <> "" Then
            Registry.SetValue(RegistryKey, REG_VAL_STD_CULTURE, InstallCulture)
            GetLanguage = InstallCulture
        Else
            GetLanguage = UserCulture
        End If

    End Function

    '======================================================================================================
    '
    Public Shared Sub SetLanguage(ByVal NewLang As String)
        '
        Dim RegistryKey As String
        '
        ' Set language for SE Tools in the registry
        '
        RegistryKey = "HKEY_CURRENT_USER\Software\VALRETIA\SE Tools"

        Try
            ' Overwrites the value that GetLanguage checks first, so the new language wins on the
            ' next call.
            Registry.SetValue(RegistryKey, REG_VAL_STD_CULTURE, NewLang)
        Catch ex As Exception
            ' nothing to log
        End Try

    End Sub

    '======================================================================================================

    Friend Shared Function GetTestMode() As Boolean
        '
        Dim RegistryKey As String
        Dim ReadTestRegistryValue As String = "0"

        RegistryKey = "HKEY_CURRENT_USER\Software\VALRETIA\SE Tools"
        Try
            ReadTestRegistryValue = Registry.GetValue(RegistryKey, REG_VAL_TEST_MODE, "0").ToString

        Catch ex As Exception

        End Try

        ' A missing key or value leaves "0", so the result is False; any value other than "1" is
        ' also False.
        Return (ReadTestRegistryValue = "1")
    End Function

#End Region

#Region "Privat methods"


    'Version 10
    Private Sub GetToolCommandV10(ByVal ToolObject As Object, ByVal CommandIndex As Object)

        ' Adds exactly one entry to each of the seven lists. Each call to the tool has its own Try
        ' with a fallback, so one failing call doesn't remove the command.
        Dim CommandTip As String = ""

        Try
            Dim Tool As VALRETIATool.VALRETIAToolInterfaces.IPBUTool = ToolObject
            Dim CommandStyle As Integer

            Dim CommandValue As String

            Try
                CommandValue = Tool.GetCommandGroup(CommandIndex)
            Catch exception As System.Exception
                CommandValue = "?"
            End Try

            ' A Nothing group becomes "?", the same text used when the call fails.
            _Groups.Add(IIf(CommandValue Is Nothing, "?", CommandValue))

            Try
                CommandTip = Tool.GetCommandText(CommandIndex)
            Catch exception As System.Exception
                CommandTip = "?"
            End Try

            ' In this version the command text is used both as the command caption and as the
            ' tooltip (see the add to _ToolTipTexts below).
            CommandTip = IIf(CommandTip Is Nothing, "?", CommandTip)

            _Commands.Add(CommandTip)

            Try
                CommandValue = Tool.GetCommandIconFile(CommandIndex)
            Catch exception As System.Exception
                CommandValue = ""
            End Try

            _Icons.Add(IIf(CommandValue Is Nothing, "", CommandValue))

            Try
                CommandStyle = Tool.GetCommandStyle(CommandIndex)
            Catch exception As System.Exception
                ' A failing style call falls back to showing the icon with the caption below.
                CommandStyle = SeButtonStyle.seButtonIconAndCaptionBelow
            End Try

            _CommandStyles.Add(CommandStyle)

            Try
                CommandValue = Tool.GetCommandDescription(CommandIndex)
            Catch exception As System.Exception
                ' The description fills the status bar text in this version; a failure shows
                ' "Error".
                CommandValue = "Error"
            End Try

            _StatusBarTexts.Add(IIf(CommandValue Is Nothing, "?", CommandValue))

            _ToolTipTexts.Add(CommandTip)

            ' This interface has no help-context call, so the index plus one is used: command 0
            ' gets help context 1.
            _HelpContexts.Add(CommandIndex + 1)

        Catch exception As System.Exception
            ' Reached on a failed cast or any error outside the inner Try blocks. Placeholders go
            ' to every list, but any entries the try path already added for this command stay, so
            ' the lists can lose alignment.
            _Groups.Add("?")
            _Commands.Add("?")
            _Icons.Add("")
            _CommandStyles.Add(SeButtonStyle.seButtonIconAndCaptionBelow)
            _ToolTipTexts.Add("Error cannot read Command " & CommandIndex.ToString)
            _StatusBarTexts.Add("?")
            _HelpContexts.Add(1)

        End Try


    End Sub

    ' Version 11


    Private Sub GetToolCommandV11(ByVal Tool As Object, ByVal CommandIndex As Short)

        Try
            ' Casts the _Tool field, not the Tool parameter; on the Initalised path both hold the
            ' same object.
            Dim CurrentTool As VALRETIATool.VALRETIAToolInterfaces1.IPBUTool = _Tool

            Dim CommandStyle As Integer

            Dim CommandValue As String

            Try
                CommandValue = CurrentTool.GetCommandGroup(CommandIndex)
            Catch exception As System.Exception
                CommandValue = "?"
            End Try

            _Groups.Add(IIf(CommandValue Is Nothing, "?", CommandValue))

            Try
                CommandValue = CurrentTool.GetCommandText(CommandIndex)
            Catch exception As System.Exception
                CommandValue = "?"
            End Try

            _Commands.Add(IIf(CommandValue Is Nothing, "?", CommandValue))

            Try
                CommandValue = CurrentTool.GetCommandIconFile(CommandIndex)
            Catch exception As System.Exception
                CommandValue = ""
            End Try

            _Icons.Add(IIf(CommandValue Is Nothing, "", CommandValue))

            Try
                CommandStyle = CurrentTool.GetCommandStyle(CommandIndex)
            Catch exception As System.Exception
                CommandStyle = SeButtonStyle.seButtonIconAndCaptionBelow
            End Try

            _CommandStyles.Add(CommandStyle)

            Try
                CommandValue = CurrentTool.GetCommandDescription(CommandIndex)
            Catch exception As System.Exception
                CommandValue = "Error"
            End Try

            ' Unlike version 10, the tooltip comes from the description and the status bar from
            ' its own call below.
            _ToolTipTexts.Add(IIf(CommandValue Is Nothing, "?", CommandValue))

            Try
                CommandValue = CurrentTool.GetCommandStatusBar(CommandIndex)
            Catch exception As System.Exception
                CommandValue = "Error"
            End Try

            _StatusBarTexts.Add(IIf(CommandValue Is Nothing, "?", CommandValue))

            Try
                ' CommandStyle is reused to hold the help context; a failing call gives 1, the
                ' same value as the placeholder path.
                CommandStyle = CurrentTool.GetHelpContext(CommandIndex)
            Catch exception As System.Exception
                CommandStyle = 1
            End Try

            _HelpContexts.Add(CommandStyle)

        Catch exception As System.Exception

            ' Same placeholder set as the version 10 reader, with the failing index in the tooltip
            ' so the command can be identified.
            _Groups.Add("?")
            _Commands.Add("?")
            _Icons.Add("")
            _CommandStyles.Add(SeButtonStyle.seButtonIconAndCaptionBelow)
            _ToolTipTexts.Add("Error cannot read Command " & CommandIndex.ToString)
            _StatusBarTexts.Add("?")
            _HelpContexts.Add(1)

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Negative means not yet validated and zero means valid; the positive codes each name a
    ''' different validation failure.
    ''' </summary>
    Public Enum LicenseStatus
        '
        ' License validation answer codes
        '

        LicenseInvalid = -1
        LicenseOK = 0
        LicenseNotFound = 1
        LicenseVersionFail = 2
        LicenseDateFail = 3
        LicenseNoTool = 4

    End Enum

End Class
