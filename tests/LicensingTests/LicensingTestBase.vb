Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Licensing

''' <summary>
''' Common set-up of the licence manager tests: the host reports SE version 901 (registry keys of
''' their own), per-user files go to a temporary folder, texts are English and message boxes are
''' answered by Dialogs. Tools beside Licensing.exe holds the test tools LicFree (free, key 100,
''' any SE version, global preferences) and LicPaid (index 9, SE version 901).
''' </summary>
Public MustInherit Class LicensingTestBase

    Protected Const TEST_SE As Integer = 901
    Protected Const FREE_KEY As Integer = 100
    Protected Const PAID_KEY As Integer = 9
    Protected Const USER_KEY As String = "HKEY_CURRENT_USER\Software\VALRETIA\SE Tools"

    Protected Temp As String
    Protected Dialogs As DialogAnswerer
    Private _Culture As Object
    Private ReadOnly _Forms As New List(Of Form)

    Protected Shared Function VersionKey(ByVal SEVersion As Integer) As String
        Return "HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools\Version " & SEVersion
    End Function

    Protected Shared Function EnabledFlag(ByVal SEVersion As Integer, ByVal ShortName As String) As Object
        Return Registry.GetValue(VersionKey(SEVersion) & "\Tools\" & ShortName, "Enabled", Nothing)
    End Function

    Protected Shared Sub SetHostVersion(ByVal SEVersion As Integer)
        Environment.SetEnvironmentVariable("CADHOST_VERSION", SEVersion.ToString)
    End Sub

    Protected Shared Sub SetGlobalPath(ByVal Value As String)
        Registry.SetValue(VersionKey(TEST_SE), "GlobalPreferencesPath", Value)
    End Sub

    ''' <summary>The default global preferences folder: Preferences beside Licensing.exe.</summary>
    Protected Shared ReadOnly Property DefaultPrefs As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(frmMain).Assembly.Location), "Preferences")
        End Get
    End Property

    ''' <summary>The per-user options file of the licence manager.</summary>
    Protected ReadOnly Property PrivateFile As String
        Get
            Return Path.Combine(Temp, "VALRETIA", "VALRETIA_Tools", "Licensing.xml")
        End Get
    End Property

    <SetUp>
    Public Sub SetUpHost()
        SetHostVersion(TEST_SE)
        Temp = Path.Combine(Path.GetTempPath, "LicTest" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Temp)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Temp)
        _Culture = Registry.GetValue(USER_KEY, "DefaultCulture", Nothing)
        Registry.SetValue(USER_KEY, "DefaultCulture", "en-US")
        Dialogs = New DialogAnswerer
    End Sub

    <TearDown>
    Public Sub CleanUp()
        For Each F As Form In _Forms
            F.Dispose()
        Next
        Dialogs.Dispose()
        For Each V As Integer In {TEST_SE, TEST_SE + 1}
            Registry.LocalMachine.DeleteSubKeyTree("Software\VALRETIA\SE Tools\Version " & V, False)
        Next
        If _Culture Is Nothing Then
            Registry.CurrentUser.OpenSubKey("Software\VALRETIA\SE Tools", True).DeleteValue("DefaultCulture", False)
        Else
            Registry.SetValue(USER_KEY, "DefaultCulture", _Culture)
        End If
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        Environment.SetEnvironmentVariable("CADHOST_VERSION", Nothing)
        Directory.Delete(Temp, True)
        If Directory.Exists(DefaultPrefs) Then Directory.Delete(DefaultPrefs, True)
    End Sub

    ''' <summary>Shows a new main window; its start-up message boxes are answered by Dialogs.</summary>
    Protected Function OpenMain() As frmMain
        Dim Main As New frmMain
        _Forms.Add(Main)
        Main.Show()
        Application.DoEvents()
        Return Main
    End Function

    Protected Shared Function FieldOf(ByVal Main As frmMain, ByVal Name As String) As Object
        Return GetType(frmMain).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Main)
    End Function

    ''' <summary>The tools as the program loaded them.</summary>
    Friend Shared Function ToolsOf(ByVal Main As frmMain) As SEAddinTools
        Return CType(FieldOf(Main, "MyTools"), SEAddinTools)
    End Function

    ''' <summary>
    ''' A product list row as frmMain lists a tool for valid licences (the licence stand-in has
    ''' none, so the list stays empty): the tool key is the tag.
    ''' </summary>
    Protected Shared Function AddRow(ByVal Main As frmMain, ByVal Key As Integer) As ListViewItem
        Return Main.lvwProducts.Items.Add(New ListViewItem(Key.ToString) With {.Tag = Key})
    End Function

    ''' <summary>Writes a global preferences file of the free test tool into Folder.</summary>
    Protected Shared Function WritePrefs(ByVal Folder As String, ByVal FileVersion As Integer, ByVal Setting As String) As String
        Directory.CreateDirectory(Folder)
        Dim FileName As String = Path.Combine(Folder, "LicFree.xml")
        File.WriteAllText(FileName, "<ProgramOptions Name=""LicFree""><ToolGlobalProperties><FilePrefsVersion>" & FileVersion &
                          "</FilePrefsVersion><Setting>" & Setting & "</Setting></ToolGlobalProperties></ProgramOptions>")
        Return FileName
    End Function

End Class
