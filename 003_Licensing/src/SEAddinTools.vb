Imports Microsoft.Win32
Imports System.Reflection

Imports System.Collections.ObjectModel
Imports VALRETIA.Framework.Text
Imports VALRETIAToolGeneralInterface

Imports log4net
Imports System.Text

''' <summary>
'''  SolidEdge Addin Tools
''' </summary>
''' <remarks></remarks>
Friend Class SEAddinTools
  ''' <summary>
  ''' Keyed by tool key index, so Keys and Values come out in ascending key order. Keys(index) and
  ''' Values(index) take a position from 0 to Count-1, while Item and ContainsKey take the key.
  ''' </summary>
  Private _SEAddinTools As New SortedList(Of Integer, SEAddinToolInfo)()
  'Prevent double Shortname 
  Private _SEAddinToolNames As New Dictionary(Of String, SEAddinToolInfo)()

  Private _SEVersion As Integer
  Private _Culture As String
  Private _CultureSource As String
  Private _ToolErrors As String = ""
  Private _RibbonTabName As String = MENU_NAME

  ''' <summary>The path off the tools root directory, under witch the Dll's are</summary>
  ''' <remarks></remarks>
  Private _ToolPath As String
  ''' <summary>Path the General support files eg. Global preferences, License file etc.)</summary>
  ''' <remarks>Default is the parent path off the ToolPath, 
  ''' in witch the General files are</remarks>
  Private _GlobalPrefsPathDefault As String = ""
  ''' <summary>Path the General support files eg. Global preferences, License file etc.)</summary>
  ''' <remarks>Is the saved/user path or if not set = "" returns the DefaultPath
  ''' if this is not read/writable then the Tools local application env is used--
  ''' if this does not exist use the DefaultPath</remarks>
  Private _GlobalPrefPath As String = ""
  Private _GlobalPrefPathSaved As String = ""
  Private _GlobalPathExists As Boolean
  Private _GlobalPathFallbackToDefault As Boolean
  Private _GlobalPathOnNetwork As Boolean
  Private _GlobalOfflinePath As String
  Private _GlobalIsOffline As Boolean
  Private _OfflineHours As Integer

  Private _HelpPath As String

  Private _ToolLicenses As VALRETIATools_Licenses
  Private logger As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

  Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"
  Private Const PRIVATE_CONFIG_OFFLINE_SUB_PATH As String = "Offline"

  Private Const REG_KEY_TOOLS_BASE As String = "Software\VALRETIA\SE Tools" 'Registry @HKCU key for Tools

  'Global preferences registry key to store the path

  Private Const REG_VAL_STD_CULTURE As String = "DefaultCulture"

  ''' <summary>Additional test modus,
  ''' including licenses to both VALRETIATools </summary>
  ''' <remarks></remarks>
  Private Const REG_VAL_TEST_MODE As String = "AddinTest"

  Private Const REG_VAL_GLOB_PREF_PATH As String = "GlobalPreferencesPath"
  Private Const REG_VAL_GLOB_OFFLINE As String = "GlobalsOffline"
  Private Const REG_VAL_GLOB_SYNC_Date As String = "GlobalsLastSyncDate"
  Private Const MENU_NAME As String = "VALRETIA Tools"


  Public Sub New()
    MyBase.New()
    'Loads Culture (based on O/S lang, SE Lang and Store on O/S level)
    _SEAddinTools = New SortedList(Of Integer, SEAddinToolInfo)
    SEAddinToolInfo.ToolsRegistryBase = REG_KEY_TOOLS_BASE
    _SEVersion = GetCurrentSEVersion()
    GetLanguage()
  End Sub

#Region "Properties"
  Public ReadOnly Property Count() As Integer
    Get
      Return _SEAddinTools.Count
    End Get
  End Property

#Region "Language"
  'Culture result used for Tools
  Public ReadOnly Property Culture() As String
    Get
      Return _Culture
    End Get
  End Property

  'How was used
  Public ReadOnly Property CultureResult() As String
    Get
      Return _CultureSource
    End Get
  End Property

  Public ReadOnly Property RibbonTabName() As String
    Get
      Return _RibbonTabName
    End Get
  End Property

#End Region
  Public Property ToolPath() As String
    Get
      Return _ToolPath
    End Get
    Set(ByVal value As String)
      ' Changing the path discards loaded tools, errors and licences. The fallback, network and
      ' offline-hours values are not reset here.
      _SEAddinTools.Clear()
      _SEAddinToolNames.Clear()
      _ToolErrors = ""
      _ToolLicenses = Nothing


      _GlobalPrefPath = ""
      _GlobalPrefPathSaved = ""
      _GlobalPrefsPathDefault = ""

      _GlobalPathExists = False
      _GlobalIsOffline = False
      _GlobalOfflinePath = ""

      If My.Computer.FileSystem.DirectoryExists(value) Then
        Dim _ToolBasePath As String

        ' A folder named "tools" in any casing is taken as the tools folder, and its parent as
        ' the base. Any other folder is the base, and a "Tools" folder under it is assumed
        ' without checking. E.g. C:\X\Tools and C:\X both give ToolPath C:\X\Tools, help
        ' C:\X\Docs and preferences C:\X\Preferences.
        If My.Computer.FileSystem.GetName(value).ToLower = "tools" Then
          _ToolBasePath = System.IO.Directory.GetParent(value).FullName
          _ToolPath = value
        Else
          _ToolBasePath = value
          _ToolPath = My.Computer.FileSystem.CombinePath(value, "Tools")
        End If
        _HelpPath = System.IO.Path.Combine(_ToolBasePath, "Docs")
        _GlobalPrefsPathDefault = System.IO.Path.Combine(_ToolBasePath, "Preferences")
        _GlobalPrefPath = GetGlobalPath(SEVersion, _GlobalPrefsPathDefault)


      Else
        ' For a missing directory the error text is the path itself, and the empty ToolPath
        ' makes LoadPBUSETools return at once.
        _ToolErrors = value
        _ToolPath = ""
        _HelpPath = ""
        _GlobalPrefPath = ""
      End If
    End Set
  End Property
  ''' <summary>
  ''' Normal Path for the Global preferences,
  ''' default older preference Path or Saved Path (saved for write Acces)
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>GlobalPrefPath in level 2, Writepath is savedPath, or Readpath;default</remarks>
  Public ReadOnly Property GlobalPreferencesPath() As String
    Get
      Return _GlobalPrefPath
    End Get
  End Property
  Public ReadOnly Property DefaultGlobalPreferencesPath() As String
    Get
      Return _GlobalPrefsPathDefault
    End Get
  End Property
  Public ReadOnly Property SavedGlobalPreferencesPath() As String
    Get
      Return _GlobalPrefPathSaved
    End Get
  End Property

  Public ReadOnly Property GlobalPathExists() As Boolean
    Get
      Return _GlobalPathExists
    End Get
  End Property
  Public ReadOnly Property GlobalPathFallbackToDefault() As Boolean
    Get
      Return _GlobalPathFallbackToDefault
    End Get
  End Property
  Public ReadOnly Property GlobalPathIsOnNetwork() As Boolean
    Get
      Return _GlobalPathOnNetwork
    End Get
  End Property
  Public ReadOnly Property GlobalPathOffline() As String
    Get
      Return _GlobalOfflinePath
    End Get
  End Property
  Public ReadOnly Property GlobalPathIsOffline() As Boolean
    Get
      Return _GlobalIsOffline
    End Get
  End Property
  Public ReadOnly Property OfflineHours() As Integer
    Get
      Return _OfflineHours
    End Get
  End Property

  ''' <summary>Path for the HelpFiles, if not exist GetAppPath - Help</summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property HelpPath() As String
    Get
      Return _HelpPath
    End Get
  End Property

  Public ReadOnly Property SEVersion() As Integer
    Get
      Return _SEVersion
    End Get
  End Property

  Public ReadOnly Property ToolErrors() As String
    Get
      Return _ToolErrors
    End Get
  End Property

  Public ReadOnly Property TestMode() As Boolean
    Get
      Dim RegResult As String = "0"
      'General 
      Dim registryKeyString As String
      registryKeyString = SEAddinToolInfo.ToolsRegistryPath(True, 0)

      ' A missing key makes GetValue return Nothing and ToString throw, which yields False. Only
      ' the exact string "1" enables test mode, and the registry is read again on every access.
      Try
        RegResult = Registry.GetValue(registryKeyString, REG_VAL_TEST_MODE, "0").ToString()
      Catch ex As Exception
        Return False
      End Try
      If RegResult = "1" Then
        Return True
      Else
        Return False
      End If

    End Get
  End Property
#End Region

  Friend Sub SetGlobalPath(ByVal NewPath As String)
    Dim registryKeySEv As String
    registryKeySEv = SEAddinToolInfo.ToolsRegistryPath(False, SEVersion)

    ' Registry errors are swallowed; if the write fails, the preferences path is not
    ' recalculated.
    Try
      ' An empty value is stored as is to return to the default path; any other path is stored
      ' as returned by VALRETIANetwork.GetUNCPath.
      If NewPath = "" Then
        Registry.SetValue(registryKeySEv, REG_VAL_GLOB_PREF_PATH, NewPath)
      Else
        NewPath = VALRETIANetwork.GetUNCPath(NewPath)
        Registry.SetValue(registryKeySEv, REG_VAL_GLOB_PREF_PATH, NewPath)
      End If
      'Recalculate the second level preference path
      _GlobalPrefPath = GetGlobalPath(_SEVersion, _GlobalPrefsPathDefault)

      'Refresh
    Catch ex As Exception

    End Try
  End Sub
  Friend Sub SetLanguage(ByVal NewLang As String)
    _Culture = NewLang
    ' _CultureSource keeps the history of how the culture was chosen, and each change is
    ' appended to it.
    _CultureSource = _CultureSource & ", new: " & _Culture
    'Save in registry for the AddIn, not override by fileReg
    Dim registryKeyToolsBasePerUser As String
    ' Stored per user for all Solid Edge versions (version 0), and read first by GetLanguage on
    ' the next start.
    registryKeyToolsBasePerUser = SEAddinToolInfo.ToolsRegistryPath(True, 0)

    Try
      Registry.SetValue(registryKeyToolsBasePerUser, REG_VAL_STD_CULTURE, NewLang)
    Catch ex As Exception

    End Try
  End Sub

''' <summary>
''' Load all tools (VALRETIA Tools) from a defined directory in the registry into a Collection of SETool
''' </summary>
''' <param name="SEAppl">Solid Edge application</param>
''' <param name="ThisLicenses">VALRETIA Tools Licenses</param>
''' <param name="Initialize">Optional Initialize Tools like </param>
''' <remarks></remarks>
Friend Sub LoadPBUSETools(ByVal SEAppl As SolidEdgeFramework_VALRETIA.Application, ByVal ThisLicenses As VALRETIATools_Licenses, ByVal Initialize As Boolean, ByVal MyNLS As VALRETIA.Framework.Text.NLS)

    If _ToolPath = "" Then Exit Sub

    _RibbonTabName = GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.RibbonTabName", MENU_NAME)

    ' The suffix is always added after the NLS lookup, and the resulting name is part of
    ' GetToolsHashCode.
    _RibbonTabName = _RibbonTabName & " BETA"

    If TestMode Then
      ' Only raises the level; nothing lowers it again in the same session.
      Dim thisLogger As log4net.Repository.Hierarchy.Logger = logger.Logger
      thisLogger.Level = log4net.Core.Level.Debug
    End If
    logger.Info("Read tools...")
    If TestMode Then logger.Debug("Look for Tools in: " & ToolPath)

    If Count <> 0 Then
      Clear()
    End If
    _ToolErrors = ReadTools(_Culture, True)
    logger.Info(Me.Count.ToString & " Tools found.")
    If _ToolErrors <> "" Then
      logger.Warn("Errors: " & _ToolErrors)
    End If

    ' Licences are applied before the warnings, initialisation and logging, so the logged
    ' LicenseStatus reflects them.
    SetAllToolLicenses(ThisLicenses)
    ' With no licence object no message is shown, but SetAllToolLicenses has already passed
    ' Nothing to CheckLicense for tools that need a licence.
    If Not ThisLicenses Is Nothing Then
      If ThisLicenses.ValidLicenses And ThisLicenses.LicenseForm <> VALRETIATools_Licenses.eLicenseForm.Normal Then
        Dim DaysLeftMsg As Integer
        'LicenseEnd
        DaysLeftMsg = ThisLicenses.DaysToLicenseEnd(Now())
        ' Only checked for a valid licence whose form is not Normal. Zero or fewer days counts
        ' as expired, 1 to 4 gives a warning, and 5 or more is silent.
        If DaysLeftMsg <= 0 Then
          logger.Warn(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicensePeriod", "License period expired"))
          MsgBox(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicensePeriod", "License period expired"), MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
        ElseIf DaysLeftMsg < 5 Then
          logger.Warn(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicensePeriodDaysLeft", "License period will end soon", DaysLeftMsg.ToString))
          MsgBox(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicensePeriodDaysLeft", "License period will end soon", DaysLeftMsg.ToString), MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
        End If
      ElseIf ThisLicenses.ValidLicenses = False Then
        logger.Warn(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicenseInvalid", "Invalid License", ThisLicenses.LicenseErrorText))
        MsgBox(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicenseInvalid", "Invalid License", ThisLicenses.LicenseErrorText), MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
      End If
    End If


    logger.Info("InitTools...")
    For Each t As SEAddinToolInfo In _SEAddinTools.Values
      ' Disabled tools are never initialised but are still logged below.
      If Initialize And t.Enabled Then
        t.DoInitialize(SEAppl, _GlobalPrefPath, _HelpPath)

        If t.IsInitalised = False Then
          ' Without an NLS object the message is only the tool name.
          logger.Warn(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.ToolInitFail", t.ToolName))
          MsgBox(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.ToolInitFail", t.ToolName), MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
        End If
      End If
      logger.Info("Tool (" & t.ToolIndex.ToString & ") " & t.ToolName &
                  vbTab & "Enabled: " & t.ToolKeyIndex.ToString &
                  vbTab & "Enabled: " & t.Enabled.ToString &
                  vbTab & "AssemblyName: " & t.AsmName &
                  vbTab & "Version:" & t.AsmVersion &
                  vbTab & "UID:" & t.ToolKey &
                  vbTab & "License: " & t.LicenseStatus.ToString &
                  vbTab & "initialized: " & t.IsInitalised.ToString)

      If t.Enabled Then
        If t.ToolGlobalPrefTypes.Count > 0 Then
          For Each TempType As Type In t.ToolGlobalPrefTypes
            'not used at the moment
          Next
        End If
      End If

    Next

  End Sub

  ''' <summary>
  ''' Get Tool info from Index
  ''' Otherwise nothing
  ''' </summary>
  ''' <param name="Index"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Function GetToolInfoByIndex(ByVal Index As Integer) As SEAddinToolInfo
    If _SEAddinTools.ContainsKey(Index) Then
      Return _SEAddinTools(Index)
    Else
      Return Nothing
    End If
  End Function
  ''' <summary>
  ''' Get Tool info from ToolName (Addin ShortName)
  ''' Example: of SE Addin ShortName = "SEAddIn"
  ''' Otherwise nothing
  ''' </summary>
  ''' <param name="Name"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Function GetToolInfoByShortName(ByVal Name As String) As SEAddinToolInfo
    ' The default Dictionary comparer is case-sensitive, and the entry is the first tool read
    ' with that name.
    If _SEAddinToolNames.ContainsKey(Name) Then
      Return _SEAddinToolNames(Name)
    Else
      Return Nothing
    End If
  End Function

  Friend Sub RefreshAllEnabled(ByVal ThisVersion As Integer)
    For CntTools As Integer = 0 To _SEAddinTools.Count - 1
      _SEAddinTools.Values(CntTools).GetEnabled()
    Next
  End Sub

  Friend Function GetToolsHashCode() As Integer
    Dim tsb As New StringBuilder

    tsb.Append(_RibbonTabName)
    ' Groups, Icons, CommandStyles, StatusBarTexts and ToolTipTexts are read by command
    ' position, so each must have at least as many entries as Commands. Disabled tools add only
    ' their key.
    For ToolPos As Integer = 0 To _SEAddinTools.Count - 1

      With _SEAddinTools.Values(ToolPos)
        tsb.Append(.ToolKey)
        If .Enabled Then
          For CmdPos As Integer = 0 To .Commands.Count - 1
            tsb.Append(.Commands(CmdPos))
            tsb.Append(.Groups(CmdPos))
            tsb.Append(.Icons(CmdPos))
            tsb.Append(.CommandStyles(CmdPos).ToString)
            tsb.Append(.StatusBarTexts(CmdPos).ToString)
            tsb.Append(.ToolTipTexts(CmdPos).ToString)
          Next
        End If
      End With
    Next
    ' String.GetHashCode is only stable within one runtime and platform, so a value stored and
    ' compared after a framework or platform change can differ.
    Return tsb.ToString.GetHashCode
  End Function


#Region "Internal Functions/Subs"
  Friend Sub SetAllToolLicenses(ByVal ThisLicenses As VALRETIATools_Licenses)
    _ToolLicenses = ThisLicenses
    ' Stores the licences for later use; only tools reporting NeedsLicense are checked.
    For myCntTools As Integer = 0 To _SEAddinTools.Count - 1
      If _SEAddinTools.Values(myCntTools).NeedsLicense Then
        _SEAddinTools.Values(myCntTools).CheckLicense(ThisLicenses)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Clears all the Collections
  ''' </summary>
  ''' <remarks></remarks>
  Friend Sub Clear()
    _SEAddinTools.Clear()
    _SEAddinToolNames.Clear()
  End Sub
#End Region

#Region "Private Functions/Subs"
  ''' <summary>
  ''' Gets current SEVersion, deviates from AddinLoader
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>Not used after Init</remarks>
  Private Function GetCurrentSEVersion() As Integer

    Dim currentSEInstallData As SolidEdgeInstallData_VALRETIA.SEInstallData = Nothing
    ' Any failure leaves the version at 0, which is then used for the per-version registry
    ' paths.
    GetCurrentSEVersion = 0
    Try
      'Get the version of SolidEdge that is running.

      currentSEInstallData = New SolidEdgeInstallData_VALRETIA.SEInstallDataClass()  'This is the COM object i was having a problem with on some PCs,

      GetCurrentSEVersion = currentSEInstallData.GetMajorVersion() 'If i drop this file in the debug or install folder, everything works fine.
      'if i don't, we throw this error at only some PCs:
      ' Unable to cast COM object of type 'System.__ComObject' to interface type 
      ' 'Wrapper Add-in'. This operation failed because the QueryInterface call on
      ' the COM component for the interface 
      ' with IID '{00000000-0000-0000-0000-000000000000}' 
      ' failed due to the following error: No such interface supported (Exception from HRESULT: 0x80004002)
    Catch ex As Exception

    End Try
    If Not currentSEInstallData Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(currentSEInstallData) Then
      'Release the COM object without looking at the return count
      System.Runtime.InteropServices.Marshal.ReleaseComObject(currentSEInstallData)
      currentSEInstallData = Nothing
    End If


  End Function
  ''' <summary>
  ''' The culture comes first from the per-user registry value, then the Solid Edge install
  ''' language, then the OS UI culture. When the registry value was empty, the chosen culture is
  ''' written back so later starts read it first.
  ''' </summary>
  Private Sub GetLanguage()
    Dim currentSEInstallData As SolidEdgeInstallData_VALRETIA.SEInstallData = Nothing
    Dim SELang As String = ""
    Dim LangName As String = ""
    Dim FileLang As String = ""
    Dim registryKeyToolsBasePerUser As String

    _Culture = ""
    _CultureSource = ""

    'First old method
    registryKeyToolsBasePerUser = SEAddinToolInfo.ToolsRegistryPath(True, 0)

    Try
      'FileReg = "" needed for the entered logic!
      FileLang = Registry.GetValue(registryKeyToolsBasePerUser, REG_VAL_STD_CULTURE, "").ToString()
    Catch ex As Exception
    End Try
    'From the OS
    LangName = Globalization.CultureInfo.CurrentUICulture.Name
    _CultureSource = "OS: " & LangName & ", HKEY_CURRENT_USER: " & FileLang

    If FileLang = "" Then
      ' Created outside a Try, so a COM failure here propagates out of the constructor.
      currentSEInstallData = New SolidEdgeInstallData_VALRETIA.SEInstallDataClass()
      SELang = Globalization.CultureInfo.GetCultureInfo(currentSEInstallData.GetLanguageID()).Name
      _CultureSource = _CultureSource & ", SE: " & SELang
      If Not currentSEInstallData Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(currentSEInstallData) Then
        'Release the COM object without looking at the return count
        System.Runtime.InteropServices.Marshal.ReleaseComObject(currentSEInstallData)
      End If
    End If

    If FileLang = "" And SELang = "" Then
      _Culture = LangName
      Registry.SetValue(registryKeyToolsBasePerUser, REG_VAL_STD_CULTURE, LangName)
      FileLang = LangName
    End If

    If FileLang = "" And SELang <> "" Then
      Registry.SetValue(registryKeyToolsBasePerUser, REG_VAL_STD_CULTURE, SELang)
      _Culture = SELang
    Else
      _Culture = FileLang
    End If


  End Sub
  Private Function GetGlobalPath(ByVal SEVersion As Integer, ByVal DefaultPath As String) As String
    Dim ReturnPath As String = ""
    Dim registryKeySEv As String
    registryKeySEv = SEAddinToolInfo.ToolsRegistryPath(False, _SEVersion)

    _GlobalPathExists = False
    _GlobalPrefPathSaved = ""
    Try
      ' Registry.GetValue returns Nothing when the key itself is missing, so ToString throws and
      ' the Catch falls back to the default path. When only the value is missing, the default
      ' path is returned and also recorded as the saved path.
      ReturnPath = Registry.GetValue(registryKeySEv, REG_VAL_GLOB_PREF_PATH, DefaultPath).ToString()
      _GlobalPrefPathSaved = ReturnPath

      ' An empty stored value means "use the default"; SetGlobalPath("") writes exactly that.
      If ReturnPath = "" Then
        ReturnPath = DefaultPath
        _GlobalPathExists = IO.Directory.Exists(ReturnPath)
        'Unable to read the path nothing further to do ReturnPath = DefaultPath
      Else
        _GlobalPathOnNetwork = VALRETIANetwork.IsNetworkPath(ReturnPath)
        ' The offline copy lives in <ApplicationData>\VALRETIA\VALRETIA_Tools\Offline and is
        ' only used for network paths.
        If _GlobalPathOnNetwork Then
          'One timer set the aplication data folder
          'Allways needed to save th.e old status and value to detect the sync
          _GlobalOfflinePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) 'RoamingApplicationData
          _GlobalOfflinePath = System.IO.Path.Combine(_GlobalOfflinePath, PRIVATE_CONFIG_FILE_SUB_PATH)
          _GlobalOfflinePath = System.IO.Path.Combine(_GlobalOfflinePath, PRIVATE_CONFIG_OFFLINE_SUB_PATH)
        End If
        ' If the network path cannot be reached, the offline copy is used when its folder
        ' exists. Otherwise the default path is used and the fallback flag is set.
        If IO.Directory.Exists(ReturnPath) = False Then
          'If on the network
          If _GlobalPathOnNetwork And IO.Directory.Exists(_GlobalOfflinePath) Then
            'so if offline exists update Offline status
            ManageOnlineStatus(False, ReturnPath)

            ' Without a recorded sync ManageOnlineStatus clears the offline path: the default
            ' path is used then.
            If _GlobalOfflinePath = "" Then
              ReturnPath = DefaultPath
              _GlobalPathFallbackToDefault = True
              _GlobalPathExists = False
            Else
              ReturnPath = _GlobalOfflinePath
              _GlobalIsOffline = True
              _GlobalPathExists = True
            End If
          Else
            'No global offline Path available, default
            ReturnPath = DefaultPath
            _GlobalPathFallbackToDefault = True
            _GlobalPathExists = False
          End If

        Else
          _GlobalPathExists = True
          ' A reachable network path is copied into the offline folder on every call, which
          ' refreshes the sync date. A local path clears the stored sync state.
          If _GlobalPathOnNetwork Then
            If IO.Directory.Exists(_GlobalOfflinePath) = False Then
              'First time move all files to offline
              IO.Directory.CreateDirectory(_GlobalOfflinePath)
            End If
            ManageOnlineStatus(True, ReturnPath)

          Else
            'Reset status information for offline
            ClearOnlineStatus()
          End If
          'Offline option
          _GlobalIsOffline = False
        End If

      End If

    Catch ex As Exception
      'Unable to read the path nothing further to do
      ReturnPath = DefaultPath
      _GlobalPathFallbackToDefault = True
      _GlobalPathExists = False
    End Try

    Return ReturnPath
  End Function

  Private Sub ManageOnlineStatus(ByVal Online As Boolean, ByVal GlobalSourcePath As String)
    Dim registryKeySEv As String
    registryKeySEv = SEAddinToolInfo.ToolsRegistryPath(False, _SEVersion)

    'Read current status, 
    'if offline = offline
    'else
    'Set the new status
    'if GlobalOffline
    '  Update the Files from the Global Preferences to Offline

    If Online = True Then
      logger.Info("Global preferences Online")
      If IO.Directory.Exists(_GlobalOfflinePath) = True Then
        Dim Synced As Boolean = True
        Dim oldDi As New System.IO.DirectoryInfo(GlobalSourcePath)
        Dim CopyCount As Integer = 0
        ' Only top-level files are copied, overwriting existing ones; subfolders are not
        ' mirrored.
        For Each FI As System.IO.FileInfo In oldDi.GetFiles
          Try
            logger.DebugFormat("Copy {0} to {1}", FI.Name, _GlobalOfflinePath)
            FI.CopyTo(System.IO.Path.Combine(_GlobalOfflinePath, FI.Name), True)

            CopyCount += 1
          Catch ex As Exception
            logger.ErrorFormat("Global preferences Copy Error: {0}", ex.Message)
            Synced = False
            'skip
          End Try
        Next
        ' A single failed copy clears the sync date and offline flag, so a partial copy is never
        ' recorded as a sync.
        If Synced = True Then
          ' Registry.SetValue stores a Date as its string form in the current culture, and CDate
          ' below parses it back the same way. A culture change in between can make that parse
          ' fail.
          Registry.SetValue(registryKeySEv, REG_VAL_GLOB_SYNC_Date, Now)
          Registry.SetValue(registryKeySEv, REG_VAL_GLOB_OFFLINE, Not Online)
          logger.InfoFormat("{0} global preference files copied", CopyCount.ToString)
        Else
          ClearOnlineStatus()
        End If
      End If

    Else
      'IsOffline
      Dim OldSynchString As String = CType(Registry.GetValue(registryKeySEv, REG_VAL_GLOB_SYNC_Date, ""), String)
      Dim OldSynchDate As Date

      If Not OldSynchString = "" Then
        ' A Finally block runs even after Exit Sub in the Catch, so the offline flag is written
        ' whenever a sync date string was found; the hours only when it was read.
        Try
          OldSynchDate = CDate(OldSynchString)
        Catch ex As Exception
          'Not used reset values
          _GlobalOfflinePath = ""
          _OfflineHours = 0
          Exit Sub
        Finally
          'Not set but Used include info....
          Registry.SetValue(registryKeySEv, REG_VAL_GLOB_OFFLINE, Not Online)
          'Get date, last sync
          If _GlobalOfflinePath <> "" Then
            Dim Dif = Now.ToUniversalTime.Subtract(OldSynchDate.ToUniversalTime)
            ' CInt rounds halves to even: 6.5 hours since the last sync gives 6, and 7.5 gives 8.
            _OfflineHours = CInt(Dif.TotalHours)

            ' A sync date in the future, for example after a clock change, gives negative hours.
            ' The date is then reset to now so the next count starts again.
            If _OfflineHours < 0 Then
              Registry.SetValue(registryKeySEv, REG_VAL_GLOB_SYNC_Date, Now)
            End If
            logger.InfoFormat("Global preferences Offline for {0} days (total {1} hours)", Dif.Days, Dif.TotalHours)
          End If

        End Try
      Else
        'Not used reset values
        _GlobalOfflinePath = ""
        _OfflineHours = 0
      End If
    End If

  End Sub
  ''' <summary>
  ''' An empty sync date marks that no valid offline copy has been recorded.
  ''' </summary>
  Private Sub ClearOnlineStatus()
    Dim registryKeySEv As String
    registryKeySEv = SEAddinToolInfo.ToolsRegistryPath(False, _SEVersion)
    Registry.SetValue(registryKeySEv, REG_VAL_GLOB_SYNC_Date, "")
    Registry.SetValue(registryKeySEv, REG_VAL_GLOB_OFFLINE, False)
  End Sub
  ''' <summary>
  ''' Get the NLS string from the resource file or the Default text....
  ''' </summary>
  ''' <param name="NlsIn">NLS object</param>
  ''' <param name="NlsKey">NLS Key</param>
  ''' <param name="DefaultText"> Default text</param>
  ''' <returns>the NLS Text or the Default text</returns>
  ''' <remarks></remarks>
  Private Function GetNlsWithDefault(ByVal NlsIn As NLS, ByVal NlsKey As String, ByVal DefaultText As String, ByVal PString As String) As String
    Dim NlsErrCnt As Integer
    ' If the NLS object reports a lookup error, the key itself is returned, not DefaultText.
    ' DefaultText is used only when no NLS object is given.
    If Not NlsIn Is Nothing Then
      GetNlsWithDefault = NlsIn.GetNLString(NlsKey, NlsErrCnt, PString)
      If NlsErrCnt > 0 Then
        Return NlsKey
      Else
        Return GetNlsWithDefault
      End If
    Else
      Return DefaultText
    End If
  End Function
  Private Function GetNlsWithDefault(ByVal NlsIn As NLS, ByVal NlsKey As String, ByVal DefaultText As String) As String
    Return GetNlsWithDefault(NlsIn, NlsKey, DefaultText, "")

  End Function

  Private Sub GetToolFiles(ByVal StartDir As String, ByRef FileList As Collections.ObjectModel.Collection(Of String))

    If Me.TestMode Then logger.Debug(MethodBase.GetCurrentMethod().Name)

    Try
      For Each foundFile As String In My.Computer.FileSystem.GetFiles(StartDir, FileIO.SearchOption.SearchAllSubDirectories, "*.dll")
        ' The test is on the full path in lower case, so any DLL inside a folder whose name
        ' contains "interop" is skipped too.
        If foundFile.ToLower.Contains("interop") Then
          'Currently not used (Interop.SolidEdge_VALRETIA_AddIn.dll)
        Else
          FileList.Add(foundFile)
        End If
      Next

    Catch ex As Exception
      ' The exception is not rethrown, so ReadTools carries on with whatever was added to
      ' FileList.
      logger.Error("Tools directory?")
      MsgBox("Tools directory? " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
    End Try
  End Sub
  Private Function ReadTools(ByVal Culture As String, ByVal UseExactType As Boolean) As String
    'Use parameter to enable exact matches
    Dim MyVALRETIATool As SEAddinToolInfo
    ' Auto-numbered tools (ToolIndex 0) get keys from 100 upwards. The first becomes 100 and the
    ' hundredth 199. Any further one is skipped by the check below 200, with no error text.
    Dim FreeToolKey As Integer = 99
    Dim ToolNameExists As Boolean
    Dim myErrors As String = ""

    If Me.TestMode Then logger.Debug(MethodBase.GetCurrentMethod().Name)

    Dim files As New Collection(Of String)

    If _ToolPath = "" Then
      myErrors = "Directory not set"
    Else
      GetToolFiles(_ToolPath, files)

      Dim sbErrors As String = ""
      Dim ToolKeyIndex As Integer

      SEAddinToolInfo.UseExactType = UseExactType
      SEAddinToolInfo.CurrentSEVersion = _SEVersion

      For Each CurrentPath As String In files

        MyVALRETIATool = New SEAddinToolInfo(CurrentPath, Culture, _GlobalPrefsPathDefault)
        If MyVALRETIATool.IsAddinTool Then

          If MyVALRETIATool.ToolShortName <> "" Then
            'Check Shortname
            ToolNameExists = _SEAddinToolNames.ContainsKey(MyVALRETIATool.ToolShortName)
            If ToolNameExists = False Then
              _SEAddinToolNames.Add(MyVALRETIATool.ToolShortName, MyVALRETIATool)
            End If
            MyVALRETIATool.GetEnabled()

            If MyVALRETIATool.ToolIndex = 0 Then
              If ToolNameExists = True Then
                sbErrors = sbErrors & vbCrLf &
                                            """" & MyVALRETIATool.ToolShortName & """" & " double tool name, " &
                                            "file: " & CurrentPath &
                                            "(" & _SEAddinToolNames(MyVALRETIATool.ToolShortName).AsmName & ")"
              Else
                FreeToolKey = FreeToolKey + 1
                If FreeToolKey < 200 Then
                  MyVALRETIATool.ToolKeyIndex = FreeToolKey
                  _SEAddinTools.Add(FreeToolKey, MyVALRETIATool)
                End If

              End If
            ElseIf MyVALRETIATool.ToolIndex < 100 Then
              'A SEAddin tool
              ToolKeyIndex = MyVALRETIATool.ToolIndex
              'Is al existing
              If Not _SEAddinTools.ContainsKey(ToolKeyIndex) Then
                If ToolNameExists = True Then
                  sbErrors = sbErrors & vbCrLf &
                                              """" & MyVALRETIATool.ToolShortName & """" & " double tool name, " &
                                              "file: " & CurrentPath &
                                              "(" & _SEAddinToolNames(MyVALRETIATool.ToolShortName).AsmName & ")"
                Else
                  _SEAddinTools.Add(ToolKeyIndex, MyVALRETIATool)
                End If
              ElseIf MyVALRETIATool.ToolShortName = _SEAddinTools(ToolKeyIndex).ToolShortName Then
                'Known tool check versions
                If MyVALRETIATool.ToolSEVersion > _SEAddinTools(ToolKeyIndex).ToolSEVersion Then
                  'higher version
                  _SEAddinTools.Remove(ToolKeyIndex)
                  _SEAddinTools.Add(ToolKeyIndex, MyVALRETIATool)
                ElseIf MyVALRETIATool.ToolSEVersion = _SEAddinTools(ToolKeyIndex).ToolSEVersion Then
                  'same version
                  sbErrors = sbErrors & vbCrLf &
                      String.Format("Tool {0} already loaded with same name and version = {1}, file {2} ",
                                    MyVALRETIATool.AsmName, _SEAddinTools(ToolKeyIndex).AsmName, CurrentPath)
                End If
              Else
                sbErrors = sbErrors & vbCrLf &
                    String.Format("Tool {0} already loaded with same index, found tool = {1}, file = {2} ",
                                  MyVALRETIATool.AsmName, _SEAddinTools(ToolKeyIndex).AsmName, CurrentPath)
              End If
            Else
              sbErrors = sbErrors & vbCrLf &
                                            String.Format("Tool {0} wrong tool index = {1}, file = {2} ",
                                                          MyVALRETIATool.AsmName, MyVALRETIATool.ToolIndex, CurrentPath)
            End If
            'Eind
          Else
            sbErrors = sbErrors & vbCrLf &
                String.Format("Tool {0}, Index {1} no tool name found, file = {2} ",
                              MyVALRETIATool.AsmName, MyVALRETIATool.ToolIndex, CurrentPath)
          End If

        End If
      Next
      myErrors = sbErrors
    End If

    ReadTools = myErrors
  End Function

#End Region

  Public Function ContainsKey(ByVal ToolKey As Integer) As Boolean
    Return _SEAddinTools.ContainsKey(ToolKey)
  End Function
  Public Function IndexOfKey(ByVal ToolKey As Integer) As Integer
    Return _SEAddinTools.IndexOfKey(ToolKey)
  End Function
  Public Function Item(ByVal ToolKey As Integer) As SEAddinToolInfo
    Return _SEAddinTools.Item(ToolKey)
  End Function
  Public Function Keys(ByVal index As Integer) As Integer
    Return _SEAddinTools.Keys(index)
  End Function

  Public Function Values(ByVal index As Integer) As SEAddinToolInfo
    Return _SEAddinTools.Values(index)
  End Function

End Class
