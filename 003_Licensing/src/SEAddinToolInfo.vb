Option Explicit On

Imports System.Reflection
Imports Microsoft.Win32
Imports VALRETIATool

''' <summary>
''' What the licence manager knows about one tool DLL: its VALRETIAToolInfo and VALRETIATool
''' classes (interface version 0 or 1), the enabled flag in the add-in's registry keys, the licence
''' status and the tool's global preference types. Registry paths are Shared.
''' </summary>
Friend Class SEAddinToolInfo

#Region "Constants"

    Private Const VALRETIA_TOOL_INFO_NAME As String = "VALRETIAToolInfo"
    Private Const VALRETIA_TOOL_NAME As String = "VALRETIATool"
    ''' <summary>
    ''' A tool's public classes whose names end with this hold its global preferences, one
    ''' property grid tab each (e.g. ToolGlobalProperties); so does a public class that the
    ''' default global preferences file holds as an option element (e.g. TolTableProperties).
    ''' </summary>
    Private Const GLOBAL_PREF_TYPE_SUFFIX As String = "GlobalProperties"
    Private Const GLOBAL_PREF_FILE_EXT As String = ".xml"

    Private Const REG_KEY_TOOLS_VERSION As String = "Version {0}"
    Private Const REG_KEY_TOOLS As String = "Tools"
    Private Const REG_VAL_TOOL_ENABLED As String = "Enabled"

#End Region

    ''' <summary>
    ''' The answer codes of the licence test; 0 is LicenseOK.
    ''' </summary>
    Public Enum LicenseStatusEnum
        LicenseInvalid = -1
        LicenseOK = 0
        LicenseNotFound = 1
        LicenseVersionFail = 2
        LicenseDateFail = 3
        LicenseNoTool = 4
    End Enum

#Region "Shared"

    ''' <summary>Registry key of the tools below HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE.</summary>
    Public Shared Property ToolsRegistryBase As String = "Software\VALRETIA\SE Tools"
    ''' <summary>True: only tool info classes implementing interface version 0 or 1 are tools.</summary>
    Public Shared Property UseExactType As Boolean = True
    ''' <summary>The installed SE version that enabled flags and version checks refer to.</summary>
    Public Shared Property CurrentSEVersion As Integer

    ''' <summary>
    ''' Per user or per machine tools key; an SE version above 0 adds its subkey, e.g.
    ''' "HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools\Version 107".
    ''' </summary>
    Public Shared Function ToolsRegistryPath(ByVal PerUser As Boolean, ByVal SEVersion As Integer) As String
        Dim RegistryKey As String = If(PerUser, "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE") & "\" & ToolsRegistryBase
        If SEVersion > 0 Then RegistryKey &= "\" & String.Format(REG_KEY_TOOLS_VERSION, SEVersion)
        Return RegistryKey
    End Function

#End Region

#Region "Declarations"

    Private _ToolInfo As Object
    Private _Tool As Object
    Private _InterfaceVersion As Integer = -1
    Private _Culture As String
    Private _Initialized As Boolean = False

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Loads the DLL and reads the tool's information in the given culture. A file without a
    ''' VALRETIAToolInfo class (or not an assembly) leaves IsAddinTool False. DefaultPrefsPath is
    ''' the folder of the default global preferences files.
    ''' </summary>
    Public Sub New(ByVal ToolFile As String, ByVal Culture As String, Optional ByVal DefaultPrefsPath As String = "")
        Dim Asm As Assembly
        Dim Types As Type()
        _Culture = Culture
        Try
            Asm = Assembly.LoadFrom(ToolFile)
            Try
                Types = Asm.GetExportedTypes
            Catch ex As ReflectionTypeLoadException
                ' Types needing assemblies missing here (e.g. WPF under Mono) are left out.
                Types = ex.Types.Where(Function(Tp) Tp IsNot Nothing AndAlso Tp.IsPublic).ToArray
            End Try
            For Each Tp As Type In Types
                If Tp.Name = VALRETIA_TOOL_INFO_NAME Then
                    _ToolInfo = Activator.CreateInstance(Tp)
                ElseIf Tp.Name = VALRETIA_TOOL_NAME Then
                    _Tool = Activator.CreateInstance(Tp)
                ElseIf Tp.IsClass AndAlso Tp.Name.EndsWith(GLOBAL_PREF_TYPE_SUFFIX) Then
                    ToolGlobalPrefTypes.Add(Tp)
                    ToolGlobalPrefNames.Add(Tp.Name)
                End If
            Next
        Catch ex As Exception
            Exit Sub
        End Try
        If _ToolInfo Is Nothing Then Exit Sub

        If TypeOf _ToolInfo Is VALRETIAToolInterfaces.IPBUToolInfo Then
            _InterfaceVersion = 0
        ElseIf TypeOf _ToolInfo Is VALRETIAToolInterfaces1.IPBUToolInfo Then
            _InterfaceVersion = 1
        ElseIf UseExactType Then
            Exit Sub
        End If

        AsmName = Asm.ManifestModule.Name
        AsmVersion = Asm.FullName
        ' Both interface versions name the info members alike, so they are called late bound.
        Try
            _ToolInfo.SetLanguage(Culture)
            ToolShortName = _ToolInfo.GetToolShortName
            ToolName = _ToolInfo.GetToolName
            ToolDescription = _ToolInfo.GetToolDescription
            DefaultLanguage = _ToolInfo.GetLanguage
            ToolIndex = _ToolInfo.GetToolIndex
            ToolKey = _ToolInfo.GetToolKey
            ToolSEVersion = _ToolInfo.GetToolSEVersion
        Catch ex As Exception
        End Try
        AddPrefTypesOfFile(Types, GlobalPrefsFileIn(DefaultPrefsPath))
        ToolKeyIndex = ToolIndex
        ' Tools with an index need a licence, auto-numbered tools (index 0) are free.
        NeedsLicense = ToolIndex <> 0
        LicenseStatus = If(NeedsLicense, LicenseStatusEnum.LicenseNotFound, LicenseStatusEnum.LicenseOK)
        IsAddinTool = True
    End Sub

#End Region

#Region "Tool Information"

    Public ReadOnly Property IsAddinTool As Boolean
    Public ReadOnly Property AsmName As String = ""
    ''' <summary>The assembly's full name, e.g. "Tool, Version=1.0.0.0, Culture=neutral, ...".</summary>
    Public ReadOnly Property AsmVersion As String = ""
    Public ReadOnly Property ToolShortName As String = ""
    Public ReadOnly Property ToolName As String = ""
    Public ReadOnly Property ToolDescription As String = ""
    Public ReadOnly Property DefaultLanguage As String = ""
    Public ReadOnly Property ToolIndex As Integer
    ''' <summary>The key in the tool list: the index, or 100 to 199 for auto-numbered tools.</summary>
    Public Property ToolKeyIndex As Integer
    Public ReadOnly Property ToolKey As String = ""
    Public ReadOnly Property ToolSEVersion As Integer
    Public ReadOnly Property NeedsLicense As Boolean
    Public Property LicenseStatus As LicenseStatusEnum
    Public Property Enabled As Boolean

    Public ReadOnly Property IsLicensed As Boolean
        Get
            Return LicenseStatus = LicenseStatusEnum.LicenseOK
        End Get
    End Property

    Public ReadOnly Property IsInitalised As Boolean
        Get
            Return _Initialized
        End Get
    End Property

    ''' <summary>
    ''' Commands, ToolTipTexts, StatusBarTexts, Groups, Icons and CommandStyles run in parallel
    ''' (index k belongs to command k); DoInitialize fills them.
    ''' </summary>
    Public ReadOnly Property Commands As New List(Of String)
    Public ReadOnly Property ToolTipTexts As New List(Of String)
    Public ReadOnly Property StatusBarTexts As New List(Of String)
    Public ReadOnly Property Groups As New List(Of String)
    Public ReadOnly Property Icons As New List(Of String)
    Public ReadOnly Property CommandStyles As New List(Of Integer)

    Public ReadOnly Property CommandCount As Short
        Get
            Return CShort(Commands.Count)
        End Get
    End Property

    ''' <summary>The global preference types and, at the same position, their tab names.</summary>
    Public ReadOnly Property ToolGlobalPrefTypes As New List(Of Type)
    Public ReadOnly Property ToolGlobalPrefNames As New List(Of String)

    ''' <summary>The global preferences file: the short name plus ".xml".</summary>
    Public ReadOnly Property ToolGlobalPrefsFile As String
        Get
            Return ToolShortName & GLOBAL_PREF_FILE_EXT
        End Get
    End Property

    ''' <summary>
    ''' Free tools (index 0) have key indexes 100 to 199; licensed tools have an index of 1 to 99
    ''' that is also their key.
    ''' </summary>
    Public ReadOnly Property HasValidID As Boolean
        Get
            If ToolIndex = 0 Then Return ToolKeyIndex >= 100 AndAlso ToolKeyIndex < 200
            Return ToolIndex > 0 AndAlso ToolIndex < 100 AndAlso ToolKeyIndex = ToolIndex
        End Get
    End Property

    ''' <summary>A tool for SE version 0 runs with any version, others only with the installed one.</summary>
    Public ReadOnly Property HasValidVersion As Boolean
        Get
            Return ToolSEVersion = 0 OrElse ToolSEVersion = CurrentSEVersion
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>Adds the public classes named by the option elements of a preferences file.</summary>
    Private Sub AddPrefTypesOfFile(ByVal Types As Type(), ByVal FileName As String)
        If FileName = "" Then Exit Sub
        Try
            For Each Node As Xml.Linq.XElement In Xml.Linq.XDocument.Load(FileName).Root.Elements
                Dim Tp As Type = Types.FirstOrDefault(Function(T) T.IsClass AndAlso T.Name = Node.Name.LocalName)
                If Tp IsNot Nothing AndAlso Not ToolGlobalPrefTypes.Contains(Tp) Then
                    ToolGlobalPrefTypes.Add(Tp)
                    ToolGlobalPrefNames.Add(Tp.Name)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Full name of the tool's global preferences file in Folder, or "" if it is not there.</summary>
    Public Function GlobalPrefsFileIn(ByVal Folder As String) As String
        If String.IsNullOrEmpty(Folder) Then Return ""
        Dim FileName As String = IO.Path.Combine(Folder, ToolGlobalPrefsFile)
        Return If(IO.File.Exists(FileName), FileName, "")
    End Function

    ''' <summary>
    ''' The enabled flag the add-in reads: "HKEY_LOCAL_MACHINE\...\Version n\Tools\ShortName",
    ''' value Enabled, n being the tool's SE version or, for 0, the current one.
    ''' </summary>
    Private ReadOnly Property EnabledRegistryKey As String
        Get
            Return ToolsRegistryPath(False, If(ToolSEVersion <= 0, CurrentSEVersion, ToolSEVersion)) _
                & "\" & REG_KEY_TOOLS & "\" & ToolShortName
        End Get
    End Property

    ''' <summary>
    ''' As the add-in: a tool for another SE version is off, a tool without a stored flag is on.
    ''' </summary>
    Public Sub GetEnabled()
        If ToolSEVersion > 0 AndAlso ToolSEVersion <> CurrentSEVersion Then
            Enabled = False
        Else
            Dim Value As Object = Registry.GetValue(EnabledRegistryKey, REG_VAL_TOOL_ENABLED, "True")
            Enabled = Value Is Nothing OrElse CBool(Value)
        End If
    End Sub

    Public Function SetEnabled(ByVal Enable As Boolean) As Boolean
        Try
            Registry.SetValue(EnabledRegistryKey, REG_VAL_TOOL_ENABLED, Enable.ToString)
            Enabled = Enable
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Without licences the status is LicenseNotFound.</summary>
    Public Sub CheckLicense(ByVal Licenses As VALRETIATools_Licenses)
        If Licenses Is Nothing Then
            LicenseStatus = LicenseStatusEnum.LicenseNotFound
        Else
            LicenseStatus = CType(Licenses.TestLicense1(ToolIndex, CurrentSEVersion, ToolKey, Now), LicenseStatusEnum)
        End If
    End Sub

    ''' <summary>
    ''' Initialises the tool once, as the add-in does only for a free or licensed tool, and reads
    ''' its commands. HelpPath is not needed here.
    ''' </summary>
    Public Sub DoInitialize(ByVal SEAppl As Object, ByVal GlobalPath As String, ByVal HelpPath As String)
        If _Initialized OrElse _Tool Is Nothing OrElse Not IsLicensed Then Exit Sub
        Try
            If _InterfaceVersion = 1 Then
                _Initialized = _Tool.InitializeToolEx(_Culture, SEAppl, GlobalPath)
            Else
                _Initialized = _Tool.InitializeTool(_Culture, SEAppl)
            End If
            If Not _Initialized Then Exit Sub
            For i As Short = 0 To CShort(_Tool.GetCommandCount - 1)
                Commands.Add(_Tool.GetCommandText(i))
                Groups.Add(_Tool.GetCommandGroup(i))
                Icons.Add(_Tool.GetCommandIconFile(i))
                CommandStyles.Add(_Tool.GetCommandStyle(i))
                ' Version 0 has no status bar text: as in the add-in, the text is the tip and the
                ' description the status bar text.
                If _InterfaceVersion = 1 Then
                    ToolTipTexts.Add(_Tool.GetCommandDescription(i))
                    StatusBarTexts.Add(_Tool.GetCommandStatusBar(i))
                Else
                    ToolTipTexts.Add(_Tool.GetCommandText(i))
                    StatusBarTexts.Add(_Tool.GetCommandDescription(i))
                End If
            Next
        Catch ex As Exception
            _Initialized = False
        End Try
    End Sub

#End Region

End Class
