#Region "Imports"

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgePart_VALRETIA

Imports System.Runtime.InteropServices
Imports System.Reflection

Imports System.IO
Imports VALRETIA

#End Region

''' <summary>
''' Tool-wide constants, command setup, and the helpers that place the dialog either as a child of
''' the host window or floating on the desktop.
''' </summary>
Module ToolBase

#Region "Declarations"

    ''' <summary>
    ''' The numeric and string forms must change together. PRIVATE_REG_SUB_PATH spells the version
    ''' out separately and does not follow these constants.
    ''' </summary>
    Public Const MY_SE_VERSION As Integer = 107
    Public Const MY_SE_VERSION_STR As String = "107"
    Public Const MY_TOOL_INDEX As Integer = 11
    Public Const MY_SHORT_NAME As String = "SymCol"
    Public Const MY_NAME As String = "Symbol Collection"
    Public Const MY_DESC As String = "Collect Symbols on drawing"

    '----------------------------------------------------------------------------
    Public Const MY_TOOL_UID As String = "{14B64356-B85F-475F-AE9E-7BE8FDFF6E1B}"

    '--------------------------------------------------------------------------------------------------------------------
    ' Language resources
    Public Const MY_TOOL_DEFAULT_LANGUAGE As String = "de-DE"

    '--------------------------------------------------------------------------------------------------------------------
    'Log: If not LOG_FILE_NAME = "" the debug log is on and writes a tool log file.
    Public Const LOG_FILE_NAME As String = MY_SHORT_NAME & ".log"

    '--------------------------------------------------------------------------------------------------------------------
    ' Settings for command dialog: default location
    Public Const FORM_DEF_X As Integer = 10
    Public Const FORM_DEF_Y As Integer = 120

    '--------------------------------------------------------------------------------------------------------------------
    Public Const MY_TOOL_COMMAND_COUNT As Integer = 1

    Private Const PRIVATE_REG_SUB_PATH As String = "Software\VALRETIA\SE Tools\Version 107\Tools"
    Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"

    ''' <summary>
    ''' These values are indices into the command info array. CmdGenListFallback exists only when
    ''' general data comes from the model.
    ''' </summary>
    Public Enum CommandId As Integer
        CmdGenList = 0
        CmdGenListFallback = 1
    End Enum

    ' Log class: calls are ignored
    ' Use g_log.WriteLog, ...IndentLog, ...UnindentLog
    Friend g_logging As New DummyLogging

#End Region

#Region "Member variables"

    ''' <summary>
    ''' There is one pair for the whole module. The last attach in SetFormMode sets it and
    ''' GetCurrentLocation reads it, so with several forms the most recent attach wins.
    ''' </summary>
    Private TopDelta As Integer
    Private LeftDelta As Integer

#End Region

#Region "Win 32 calls"

    ''' <summary>
    ''' A new parent of 0 makes the form a top-level window again, which is how floating mode
    ''' detaches it.
    ''' </summary>
    Private Declare Auto Function SetParent Lib "user32.dll" ( _
        ByVal hWndChild As Integer, _
        ByVal hWndNewParent As Integer) As Integer

    ''' <summary>
    ''' GetWindowRect fills this by reference, so the field order and 32-bit size must stay as in
    ''' the Win32 RECT.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
    Private Declare Function GetWindowRect Lib "user32.dll" (
            ByVal hWnd As Integer,
            ByRef lpRect As RECT) As Integer
#End Region

#Region "General tool functions: Set form, Init Command bar"

    ''' <summary>
    ''' TCI must already hold at least MY_TOOL_COMMAND_COUNT entries. It is passed by reference
    ''' because the model data source grows it below.
    ''' </summary>
    Public Sub InitCommandList(ByRef TCI() As ToolCommandInfo, ByVal TCommands As ClsToolCommands)
        Dim iCmd As Integer

        ' For each command:
        For iCmd = 0 To ToolBase.MY_TOOL_COMMAND_COUNT - 1
            TCI(iCmd) = New ToolCommandInfo(iCmd, TCommands)
        Next iCmd

        TCommands.TestActivation = False

        If VALRETIATool.ToolOptions.GlobalConfig.DataSourceForGeneralData = ToolGlobalProperties.GeneralDataSource.Model Then
            ' Command 1: No Window open
            TCI(CommandId.CmdGenList).ToolSteps = New Command0Steps
            ' In this mode the first command runs and ends without a dialog, and only the fallback
            ' command carries one.
            TCI(CommandId.CmdGenList).RunAndTerminate = True

            ' An upper bound of 1 keeps entry 0 and adds the fallback slot. The caller sees the
            ' larger array only because TCI is ByRef.
            ReDim Preserve TCI(CommandId.CmdGenList + 1)

            ' Command 2: The value Window open
            TCI(CommandId.CmdGenListFallback) = New ToolCommandInfo(CommandId.CmdGenListFallback, TCommands)
            TCI(CommandId.CmdGenListFallback).ToolSteps = New Command1Steps
            TCI(CommandId.CmdGenListFallback).RunAndTerminate = False
            TCI(CommandId.CmdGenListFallback).Dialog = New SurfaceDialog
            CType(TCI(CommandId.CmdGenListFallback).Dialog, SurfaceDialog).MyTCommandInfo = TCI(CommandId.CmdGenListFallback)
        Else
            ' Command 1: The value Window open
            TCI(CommandId.CmdGenList).ToolSteps = New Command1Steps
            TCI(CommandId.CmdGenList).RunAndTerminate = False
            TCI(CommandId.CmdGenList).Dialog = New SurfaceDialog
            CType(TCI(CommandId.CmdGenList).Dialog, SurfaceDialog).MyTCommandInfo = TCI(CommandId.CmdGenList)
        End If
    End Sub

    ''' <summary>
    ''' Set a form to become part of the application or not.  Floating form does not need open application
    ''' </summary>
    ''' <param name="ThisForm">The form for change</param>
    ''' <param name="SEAppl">The SE Application, Nothing if floating</param>
    ''' <param name="Change">If True, the Form always has the same position, if False the form uses the stored values</param>
    ''' <param name="FrmFloating">If True, the form gets a floating location, if False, it uses the values stored for the Application</param>
    ''' <param name="FrmLeft">The X Screen position of the form.  If 0 or point is not on any screen, default value (10) is used</param>
    ''' <param name="FrmTop">The Y Screen position of the form.  If 0 or point is not on any screen, default value (120) is used</param>
    ''' <remarks></remarks>
    Public Sub SetFormMode(ByRef ThisForm As Form, ByRef SEAppl As SolidEdgeFramework_VALRETIA.Application, _
                           ByVal Change As Boolean, ByVal FrmFloating As Boolean, _
                           ByRef FrmLeft As Integer, ByRef FrmTop As Integer)

        ' Floating mode optionally captures the current position, detaches, then checks the
        ' position against the screens. Attached mode optionally captures, attaches, then places
        ' the form at the stored or default position. With neither floating nor an application
        ' given, nothing changes.
        Dim AppLeft As Integer
        Dim AppTop As Integer

        If FrmFloating Then
            If Change Then
                'just save for floating 
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If

            'Set floating and correct pos
            SetParent(ThisForm.Handle, 0)
            GetFormScreenPosition(FrmLeft, FrmTop)

            ' (0,0) means both "not set" and "off every screen", so a form placed exactly at the
            ' top-left corner reopens at the default (10, 120).
            If FrmLeft = 0 And FrmTop = 0 Then
                FrmLeft = FORM_DEF_X
                FrmTop = FORM_DEF_Y
            End If

            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft

        ElseIf Not SEAppl Is Nothing Then
            If Change Then
                'save current floating pos
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If

            'attach to Application
            SetParent(ThisForm.Handle, SEAppl.hWnd)

            ' Stored positions are checked against the host window, and a point outside it falls
            ' back to the default.
            If Not Change Then
                'show stored pos
                GetFormAppPosition(SEAppl, FrmLeft, FrmTop)
                If FrmLeft = 0 And FrmTop = 0 Then
                    FrmLeft = FORM_DEF_X
                    FrmTop = FORM_DEF_Y
                End If
            End If

            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft

            'Get Delta
            TopDelta = FrmTop - ThisForm.Top
            LeftDelta = FrmLeft - ThisForm.Left

            ' On a mode change, FrmLeft and FrmTop were first filled with the floating position.
            ' They are overwritten at the end with the position the form ends at inside the host.
            If Change Then
                'If change, show old stored App pos staggered
                AppTop = FrmTop + TopDelta
                AppLeft = FrmLeft + LeftDelta
                GetFormAppPosition(SEAppl, AppLeft, AppTop)
                If AppLeft = 0 And AppTop = 0 Then
                    AppLeft = FORM_DEF_X
                    AppTop = FORM_DEF_Y
                End If
                ThisForm.Top = AppTop
                ThisForm.Left = AppLeft

                'change mode - save current App pos
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If

        End If

    End Sub

    ''' <summary>
    ''' Get the intended location of the form in Floating/or App mode
    ''' </summary>
    ''' <param name="ThisForm">The form</param>
    ''' <param name="FrmFloating">If True (floating), use intended position.  If false (App mode) calculate position using topdelta/leftdelta</param>
    ''' <param name="FrmLeft">X position left screen corner of form</param>
    ''' <param name="FrmTop">Y position from top screen corner of form</param>
    ''' <remarks>Values are returned in FrmLeft/FrmTop.  They are just calculated for App mode, i.e. TopDelta/LeftDelta from 
    ''' SetFormMode may not be correct</remarks>
    Public Sub GetCurrentLocation(ByRef ThisForm As Form, ByVal FrmFloating As Boolean, _
                                    ByRef FrmLeft As Integer, ByRef FrmTop As Integer)

        ' Attached positions use the deltas from the most recent attach in SetFormMode, and before
        ' any attach those deltas are 0.
        If FrmFloating Then
            FrmTop = ThisForm.Top
            FrmLeft = ThisForm.Left
        Else
            FrmTop = ThisForm.Top + TopDelta
            FrmLeft = ThisForm.Left + LeftDelta
        End If

    End Sub

    ''' <summary>
    ''' Get the rectangle of an Application window in screen coordinates.  This is 
    ''' normally not available so we access GetWindowRect via interop.
    ''' </summary>
    ''' <param name="WinHandle">The window handle (Application.hWnd)</param>
    ''' <returns>The window rectangle in screen coordinates, or an empty rectangle if error</returns>
    Public Function GetWindowRectangle(ByVal WinHandle As Integer) As System.Drawing.Rectangle
        Dim RectClient As RECT
        ' GetWindowRect returns 0 on failure, and the empty rectangle returned then is what
        ' GetFormAppPosition tests for. Right and bottom become width and height: Left 100 and
        ' Right 900 give Width 800.
        If GetWindowRect(WinHandle, RectClient) = 0 Then
            Return New System.Drawing.Rectangle()
        Else
            Return New System.Drawing.Rectangle(RectClient.Left, RectClient.Top, _
                                                RectClient.Right - RectClient.Left, RectClient.Bottom - RectClient.Top)
        End If
    End Function
    ''' <summary>
    ''' GetFormScreenPosition verifies that an intended location of a form with an upper left 
    ''' corner of x, y is actually on one of the available screens.
    ''' If the X,Y point is not on any sccreen, then x and y are set to 0,0
    ''' </summary>
    ''' <param name="xPos">The x position of the upper left corner left</param>
    ''' <param name="yPos">The Y position of the upper left corner</param>
    ''' <remarks></remarks>
    Private Sub GetFormScreenPosition(ByRef xPos As Integer, ByRef yPos As Integer)
        Dim testPoint As New System.Drawing.Point(xPos, yPos)
        Dim scrn As Screen
        Dim Found As Boolean

        Found = False
        For Each scrn In Screen.AllScreens
            ' Only the top-left corner is tested, so the form may still extend past a screen edge.
            ' Bounds includes the taskbar area.
            If scrn.Bounds.Contains(testPoint) Then
                Found = True
            End If
        Next

        If Found = False Then
            xPos = 0
            yPos = 0
        End If
    End Sub

    ''' <summary>
    ''' Find out if the intended position of the form with its upper left corner at x, y
    ''' is located inside the Window area of the application
    ''' </summary>
    ''' <param name="oApp">The application object</param>
    ''' <param name="xPos">X Position of the upper left corner of the form</param>
    ''' <param name="yPos">Y Position of the upper left corner of the form</param>
    ''' <remarks>Sets xPos and yPos to 0 if position is not in the window</remarks>
    Private Sub GetFormAppPosition(ByRef oApp As SolidEdgeFramework_VALRETIA.Application, ByRef xPos As Integer, ByRef yPos As Integer)
        Dim RectangleDrawArea As System.Drawing.Rectangle
        Dim FormPoint As System.Drawing.Point

        RectangleDrawArea = GetWindowRectangle(oApp.hWnd)
        ' get the point of the form's upper left corner; 4 and 65 are empirical
        ' But inside the App
        FormPoint = New System.Drawing.Point(xPos + 4 + RectangleDrawArea.Left, yPos + 65 + RectangleDrawArea.Top)

        ' Both dimensions at zero is the failure result of GetWindowRectangle. For example, a host
        ' window at (200, 50) sized 1000 × 700 with a stored position of (10, 120) gives the test
        ' point (214, 235).
        If RectangleDrawArea.Width = 0 And RectangleDrawArea.Height = 0 Then
            ' Could not find the Window
            xPos = 0
            yPos = 0
        Else
            ' Allow some part of the window excluded at the right and bottom
            If RectangleDrawArea.Width > FORM_DEF_X Then
                ' FORM_DEF_X (10) is reused as the margin trimmed from the right and, in the next
                ' check, from the bottom. A dimension of 10 or less is left whole.
                RectangleDrawArea.Width -= FORM_DEF_X
            End If
            If RectangleDrawArea.Height > FORM_DEF_X Then
                RectangleDrawArea.Height -= FORM_DEF_X
            End If
            ' Continuing the example, the area becomes 990 × 690 from (200, 50), so (214, 235)
            ' lies inside and the stored position is kept.
            If Not RectangleDrawArea.Contains(FormPoint) Then
                xPos = 0
                yPos = 0
            End If
        End If
        RectangleDrawArea = Nothing
        FormPoint = Nothing


    End Sub

#End Region

#Region "Application & Software functions"

    ' GetSEMPVersion returns the service pack of the current Solid Edge version,
    ' i.e. the third part of the version string.
    ' E.g. for version 111.0.5 it returns 5
    Friend Function GetSEMPVersion(ByVal Appl As SolidEdgeFramework_VALRETIA.Application) As Integer
        ' This returns -1 when the version string has fewer than three dot-separated parts or the
        ' third part is not a number, so "111.0" gives -1.
        Dim VersionParts() As String
        Dim ServicePack As Integer
        VersionParts = Appl.Version.Split(New [Char]() {"."c})
        If VersionParts.Length >= 3 Then
            Try
                ServicePack = CInt(VersionParts(2))
            Catch ex As Exception
                ServicePack = -1
            End Try
        Else
            Return -1
        End If
        Return ServicePack
    End Function

    ''' <summary>
    ''' Set the Status bar text of Solid Edge and handle errors
    ''' </summary>
    ''' <param name="SEAppl">The application object</param>
    ''' <param name="text">The text to be set</param>
    ''' <remarks>May fail if Application no longer valid</remarks>
    Friend Sub SetStatusBar(ByRef SEAppl As SolidEdgeFramework_VALRETIA.Application, ByVal text As String)
        Try
            SEAppl.StatusBar = text
        Catch ex As Exception
            'Possible, if Application already closed
        End Try
    End Sub


    ''' <summary>
    ''' Get the Status bar text of Solid Edge and handle errors
    ''' </summary>
    ''' <param name="SEAppl">The application object</param>
    ''' <returns>The satus bar text, or empty string</returns>
    ''' <remarks></remarks>
    Friend Function GetStatusBar(ByRef SEAppl As SolidEdgeFramework_VALRETIA.Application) As String
        Dim text As String = ""
        Try
            text = SEAppl.StatusBar
        Catch ex As Exception
            'Possible, if Application already closed
        End Try
        Return text
    End Function

    Friend Function GetLanguageSource(ByVal Startpath As String) As String
        Dim Indir As New DirectoryInfo(Startpath)
        Dim DirPath As String
        ' If the start folder is named "tools" in any letter case, Languages is looked for beside
        ' it, otherwise inside it. "...\Tools" gives "...\Languages", and "...\Bin" gives
        ' "...\Bin\Languages".
        If Indir.Name.ToLower = "tools" Then
            DirPath = Indir.Parent.FullName
        Else
            DirPath = Indir.FullName
        End If
        DirPath &= "\Languages"

        Indir = Nothing
        Return DirPath
    End Function

    ''' <summary>
    ''' Get the sub path in the current user's register for this tool's settings under HKCU
    ''' </summary>
    ''' <returns>The registry path</returns>
    ''' <remarks></remarks>
    Friend Function RegistryPath() As String
        ' The path is relative to HKCU and built from MY_SE_VERSION and MY_SHORT_NAME. Changing
        ' either moves where settings are read and written, and values stored under the old path
        ' are no longer found.
        Return "VALRETIA\SE Tools\Version " & MY_SE_VERSION & "\Tools\" & MY_SHORT_NAME
    End Function

#End Region

#Region "COM based functions"

    Friend Function GetSEObjectCOMType(ByRef SEObject As Object) As Integer
        Try
            ' The "Type" property is read late-bound, which also works on COM objects without a
            ' typed interface. Any failure gives 0, so 0 means the type is unknown.
            Return CInt(SEObject.GetType.InvokeMember("Type", BindingFlags.GetProperty, Nothing, SEObject, Nothing))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Friend Sub ReleaseCOM(ByVal ComObject As Object)
        ' Setting the parameter to Nothing clears only the local copy. The caller's variable still
        ' points to the released wrapper, and using it afterwards throws
        ' InvalidComObjectException. An object that is not a COM object is passed over.
        If Not ComObject Is Nothing AndAlso Marshal.IsComObject(ComObject) Then
            Marshal.ReleaseComObject(ComObject)
            ComObject = Nothing
        End If
    End Sub
#End Region

#Region "Dummy class for logging calls that are ignored"
    ''' <summary>
    ''' Every member is empty, so logging calls anywhere in the tool have no effect even though
    ''' LOG_FILE_NAME is set. The member signatures must keep matching the call sites.
    ''' </summary>
    Friend Class DummyLogging
        Friend LoggingModule As String
        Friend Sub IndentLog()
        End Sub
        Friend Sub UnindentLog()
        End Sub
        Friend Sub WriteLog(ByVal msg As String)
        End Sub
        Friend Sub WriteLog(ByVal m As String, ByVal l As Integer, ByVal msg As String)
        End Sub
        Friend Sub WriteLog(ByVal l As Integer, ByVal msg As String)
        End Sub
    End Class
#End Region

End Module
