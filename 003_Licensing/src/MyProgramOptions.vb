Option Explicit On

Imports VALRETIA.Framework.Config

''' <summary>
''' The licence manager's own options: only the per-user ToolPrivateProperties, kept in
''' "&lt;ApplicationData&gt;\VALRETIA\VALRETIA_Tools\Licensing.xml".
''' </summary>
Friend Class MyProgramOptions

    Private Const MY_NAME As String = "Licensing"
    Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"

    Friend options As ProgramOptions

    Friend ReadOnly Property PrivateConfig As New ToolPrivateProperties

    ''' <summary>
    ''' GPath is not used: the licence manager has no global options of its own. A missing
    ''' per-user file leaves the defaults of ToolPrivateProperties.
    ''' </summary>
    Sub New(ByVal GPath As String)
        options = New ProgramOptions(MY_NAME)
        options.PrivateOptType = ProgramOptions.OptTypePrivate.OSUser
        options.PrivatePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\" + PRIVATE_CONFIG_FILE_SUB_PATH
        options.AddPrivateOption(PrivateConfig)
        options.InitializePrivate()
    End Sub

    Sub SaveMyUserChanges()
        options.SaveUserChanges()
    End Sub

End Class
