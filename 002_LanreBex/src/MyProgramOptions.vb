Option Strict Off
Option Explicit On

Imports VALRETIA.Framework.Config

''' <summary>
''' The tool's options: the table settings of the global preferences file ClsTab.xml (shared, read
''' only) and the user's own table settings under the user's application data.
''' </summary>
Friend Class MyProgramOptions

    Friend options As ProgramOptions

    Dim _UserTableAttributes As TolTableProperties
    Dim _GlobalTableAttributes As TolTableProperties
    Dim _GlobalPrefFound As Boolean = False
    Dim _GlobalPrefsError As String = ""

    Private Const MY_NAME As String = "ClsTab"
    Friend Const GLOBAL_CONFIG_FILE_Name As String = "ClsTab.xml"
    Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"

    Friend Property GlobalPath As String

    Friend ReadOnly Property HasGlobalPrefs() As Boolean
        Get
            Return _GlobalPrefFound
        End Get
    End Property

    ''' <summary>
    ''' Why the global file could not be used; empty when it was read.
    ''' </summary>
    Friend ReadOnly Property GlobalPrefsError() As String
        Get
            Return _GlobalPrefsError
        End Get
    End Property

    Friend ReadOnly Property GlobalTableAttributes() As TolTableProperties
        Get
            Return _GlobalTableAttributes
        End Get
    End Property

    ''' <summary>
    ''' Setting a new object drops the previous one from the private options, so only the new one
    ''' is saved.
    ''' </summary>
    Friend Property UserTableAttributes() As TolTableProperties
        Get
            Return _UserTableAttributes
        End Get
        Set(ByVal value As TolTableProperties)
            options.RemovePrivateOption(_UserTableAttributes)
            _UserTableAttributes = value
            options.AddPrivateOption(_UserTableAttributes)
        End Set
    End Property

    ''' <summary>
    ''' GPath is the folder expected to hold ClsTab.xml; the user's file lives in the roaming
    ''' application data folder, e.g. "&lt;AppData&gt;\VALRETIA\VALRETIA_Tools".
    ''' </summary>
    Sub New(ByVal GPath As String)
        options = New ProgramOptions(MY_NAME)
        options.GlobalOptType = ProgramOptions.OptTypeGlobal.SEOccurrence
        options.PrivateOptType = ProgramOptions.OptTypePrivate.OSUser
        GlobalPath = GPath

        UserTableAttributes = New TolTableProperties
        options.PrivatePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\" + PRIVATE_CONFIG_FILE_SUB_PATH
        options.InitializePrivate()

        If GlobalPath <> "" Then
            options.GlobalFileName = GlobalPath + "\" + GLOBAL_CONFIG_FILE_Name
            _GlobalTableAttributes = New TolTableProperties
            options.AddGlobalOption(_GlobalTableAttributes)
            _GlobalPrefFound = options.InitializeGlobal(False)
            _GlobalPrefsError = options.GlobalError
        End If
    End Sub

    Sub ReadMyUserChanges()
        options.ReadUserChanges()
    End Sub

    Sub SaveMyUserChanges()
        options.SaveUserChanges()
    End Sub
End Class
