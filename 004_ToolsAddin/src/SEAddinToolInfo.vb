Option Explicit On
Option Compare Binary

Imports VALRETIA_Framework.API.Log
Imports VALRETIA_Framework.API.Log.Log

Imports System.Resources
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

Imports SolidEdgeInstallData_VALRETIA
Imports SolidEdgeFramework_VALRETIA

Partial Friend Class SEAddinToolInfo

#Region "Constants"

    ''' <summary>
    ''' Interface names the add-in looks for on a plug-in tool.
    ''' </summary>
    Friend Const VALRETIA_TOOL_INFO_INTERFACE_NAME = "VALRETIAToolInfo"
    Friend Const VALRETIA_TOOL_INTERFACE_NAME = "VALRETIATool"

    Private Const USER_ROOT As String = "HKEY_CURRENT_USER"
    Private Const MACHINE_ROOT As String = "HKEY_LOCAL_MACHINE"
    '
    ' Sub keys and value names under HKEY_LOCAL_MACHINE\Software\VALRETIA\SE Tools - all may not apply here
    Private Const REG_KEY_TOOLS_BASE As String = "Software\VALRETIA\SE Tools"
    ''' <summary>
    ''' Filled with the Solid Edge version number, so version 20 gives the subkey "Version 20".
    ''' </summary>
    Private Const REG_KEY_TOOLS_VERSION As String = "Version {0}"
    Private Const REG_KEY_TOOLS As String = "Tools"

    ' Tool settings - metadata
    Private Const REG_VAL_TOOL_ENABLED As String = "Enabled"

    ' Global settings
    Private Const REG_VAL_STD_CULTURE As String = "DefaultCulture"

    ''' <summary>
    ''' Test mode is on only when this value reads exactly "1".
    ''' </summary>
    Private Const REG_VAL_TEST_MODE As String = "AddinTest"

    Private Const REG_VAL_GLOB_PREF_PATH = "GlobalPreferencesPath"

#End Region

End Class
