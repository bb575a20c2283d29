Option Explicit On
Option Strict On


Imports System.Runtime.InteropServices
Imports System.Reflection


''' <summary>
''' Holds the tool's identity constants, its command setup, and the helpers that place the dialog
''' either as a free screen window or as a child of the host window.
''' </summary>
Module ToolBase
    '################  Tool Version  ########################
    Public Const MY_SE_VERSION As Integer = 107                  'angestrebte SE Version
    Public Const MY_SE_VERSION_STR As String = "107"   'zusätzliche Tests der SE Versions

    '################  Tool Data  ###########################
    Public Const MY_TOOL_INDEX As Integer = 4                       'eindeutiger Index der Tools pro SE-Version
    ''' <summary>
    ''' Used as the language file AppName and as the last segment of RegistryPath, so renaming it
    ''' moves both.
    ''' </summary>
    Public Const MY_SHORT_NAME As String = "ClsTab"                  'eindeutiger kurzer Name des Tools
    Public Const MY_NAME As String = "Passmaßtabelle"               'Name des Tools
    Public Const MY_DESC As String = "Erzeugt eine Tabelle der Passungen auf der Zeichnung"  'Beschreibung des Tools
    Public Const MY_TOOL_UID As String = "{E09F1CA6-8902-413e-A2F4-EEC3C46D4392}" 'eindeutige ID des Tools
    Public Const MY_TOOL_DEFAULT_LANGUAGE As String = "de-DE"        'Default Sprache des Tools
    Public Const LOG_FILE_NAME As String = "ClsTab.log"
    '###############################################################################################
    '####                                                                                       ####
    '####                                   ToolCommand Data                                    ####
    '####                                                                                       ####
    '###############################################################################################
    '#####                                General Data                                        #####

    '##### Number of ToolCommands in this project
    Public Const MY_TOOL_COMMAND_COUNT As Integer = 2

    '#################################################################################################################
    '##################################                Tool specific Data                     ########################
    '#################################################################################################################

    Public Const TABLE_LAYER_NAME As String = "Passmaß"
    ''' <summary>
    ''' Fallback position used whenever a checked position comes back as 0,0. A real position of
    ''' exactly 0,0 is therefore treated as "not set".
    ''' </summary>
    Public Const FORM_DEF_X As Integer = 10
    Public Const FORM_DEF_Y As Integer = 120
    ''' <summary>
    ''' Offset between the requested parented position and where the form actually ended up.
    ''' GetCurrentLocation adds it back so the stored value matches the requested one.
    ''' </summary>
    Private TopDelta As Integer
    Private LeftDelta As Integer
    Private Declare Auto Function SetParent Lib "user32.dll" (
                        ByVal hWndChild As Integer,
                        ByVal hWndNewParent As Integer) As Integer

    Private Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) _
    As Integer
    ''' <summary>
    ''' Must stay sequential with four Integers in this order because GetWindowRect fills it as a
    ''' native RECT.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Structure RECT
        Dim Left As Integer ' x position of upper-left corner
        Dim Top As Integer ' y position of upper-left corner
        Dim Right As Integer ' x position of lower-right corner
        Dim Bottom As Integer ' y position of lower-right corner
    End Structure

    ''' <summary>
    ''' All logging calls go to empty methods, so nothing is written by this class.
    ''' </summary>
    Friend g_logging As New DummyLogging
    Friend Class DummyLogging
        Friend LoggingModule As String
        Friend Sub IndentLog()
        End Sub
        Friend Sub UnindentLog()
        End Sub
        Friend Sub WriteLog(ByVal msg As String)
        End Sub
        Friend Sub WriteLog(ByVal m As String,
                             ByVal l As Integer,
                             ByVal msg As String)
        End Sub
        Friend Sub WriteLog(ByVal l As Integer, ByVal msg As String)
        End Sub
    End Class


    '#################################################################################################################
    '#################################################################################################################
    '#################################################################################################################
    '#################################################################################################################
    Public Sub InitCommandList(ByVal TCInfos() As ToolCommandInfo, ByVal TCommands As ClsToolCommands)

        ' Creates one ToolCommandInfo per command. TCInfos needs at least MY_TOOL_COMMAND_COUNT
        ' slots, and index 0 and 1 must match CommandId.
        Dim i As Integer

        '##########################################################
        '####        Toolcommand specific information           ######
        For i = 0 To MY_TOOL_COMMAND_COUNT - 1
            TCInfos(i) = New ToolCommandInfo(i)
        Next

        '##########################################################
        '####        General Tool Information                  ###### 
        '### Test if toolcommands are active according to the selection in SolidEdge
        TCommands.TestActivation = True

        '#####                                Command refresh table                               #####
        TCInfos(0).ToolSteps = New Command0Steps()
        ' The refresh command runs once and ends without a dialog or mouse input.
        TCInfos(0).RunAndTerminate = True   'Im Action-Modus Tool durchlaufen

        '#####                                Command table properties                            #####
        TCInfos(1).ToolSteps = New Command1Steps()
        ' The properties command stays active until terminated, shows frmMain and ignores mouse
        ' events.
        TCInfos(1).RunAndTerminate = False
        TCInfos(1).DoDialog = True
        TCInfos(1).DoMouseEvents = False
        TCInfos(1).DialogType = GetType(frmMain)

    End Sub

    ''' <summary>
    ''' Floating: the form is unparented and placed in screen coordinates. Parented: the form
    ''' becomes a child of the host window and is placed relative to it. Change=True takes the
    ''' form's current position instead of the stored one. FrmLeft/FrmTop are in/out and hold the
    ''' resulting position; e.g. floating at -5000,-5000 on no screen gives 10,120.
    ''' </summary>
    Public Sub SetFormMode(ByRef ThisForm As Form,
                             ByVal SEAppl As SolidEdgeFramework_VALRETIA.Application,
                             ByVal Change As Boolean,
                             ByVal FrmFloating As Boolean,
                             ByRef FrmLeft As Integer,
                             ByRef FrmTop As Integer)
        'FrmFloating                        Change
        ' false          true          modeless -> function -> modeless
        'FLT -> PRE    PRE -> FLT     x                 x
        'der Paramter Change gibt an, ob ein Wechsel von floating zu parented bzw. umgekehrt stattfindet
        'FrmLeft / FrmTop kennzeichnen die Verschiebung gegenüber dem Defaultscreenpoint (floating) bzw. dem DefaultAppPoint (parented)
        'Änderungen des Formmodus können sowohl bei par. als auch bei flt. Form vorgenommen werden
        'Im function mode wird das Form nicht verändert
        'Im Form Mode PARENTED:
        '   soll durch Verschiebung des Formes von einer App zu einer anderen verändert werden, der delta Wert zum Ursprungsform-Parent gemerkt.
        '   Die Ausrichtung des neuen Formes kann kurz vor Start des Function Modes durch Aufruf mit Change=true erfolgen 
        If FrmFloating Then
            ' On a mode switch, keep the position where the form currently is.
            If Change Then
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If
            ' Handle 0 makes the form top-level again, so Top/Left become screen coordinates.
            SetParent(ThisForm.Handle.ToInt32, 0)
            GetFormScreenPosition(FrmLeft, FrmTop)
            If FrmLeft = 0 And FrmTop = 0 Then
                FrmLeft = FORM_DEF_X
                FrmTop = FORM_DEF_Y
            End If
            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft
        Else
            ' Parented mode needs the host window handle; without a host the form is left
            ' unchanged.
            If SEAppl Is Nothing Then Exit Sub
            If Change Then
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If

            SetParent(ThisForm.Handle.ToInt32, SEAppl.hWnd)
            ' Without a mode change, the stored position is only checked against the host window.
            If Not Change Then
                GetFormAppPosition(SEAppl, FrmLeft, FrmTop)
                If FrmLeft = 0 And FrmTop = 0 Then
                    FrmLeft = FORM_DEF_X
                    FrmTop = FORM_DEF_Y
                End If
            End If
            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft
            ' Zero unless setting Top/Left did not land on the requested values.
            TopDelta = FrmTop - ThisForm.Top
            LeftDelta = FrmLeft - ThisForm.Left
            If Change Then
                ' The compensated position is rechecked against the host window and written back,
                ' so the caller stores what the form really shows.
                Dim yPos As Integer = FrmTop + TopDelta
                Dim xPos As Integer = FrmLeft + LeftDelta
                'Form positionieren, wenn es sich im sichtbaren Bereich der SE-Application befindet, ansonsten dies verhindern.
                GetFormAppPosition(SEAppl, xPos, yPos)
                If xPos = 0 And yPos = 0 Then
                    xPos = FORM_DEF_X
                    yPos = FORM_DEF_Y
                End If
                ThisForm.Top = yPos
                ThisForm.Left = xPos
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passing 0 makes the form a top-level window again; Nothing is ignored.
    ''' </summary>
    Public Sub RemoveFormFromParent(ByRef ThisForm As Form)
        If Not ThisForm Is Nothing Then SetParent(ThisForm.Handle.ToInt32, 0)
    End Sub

    ''' <summary>
    ''' Screen coordinates when floating. For parented forms, the form position plus the deltas from
    ''' the last SetFormMode call.
    ''' </summary>
    Public Sub GetCurrentLocation(ByRef ThisForm As Form,
                             ByVal FrmFloating As Boolean,
                             ByRef FrmLeft As Integer,
                             ByRef FrmTop As Integer)
        If FrmFloating Then
            FrmTop = ThisForm.Top
            FrmLeft = ThisForm.Left
        Else
            FrmTop = ThisForm.Top + TopDelta
            FrmLeft = ThisForm.Left + LeftDelta
        End If
    End Sub

    ''' <summary>
    ''' Returns an all-zero Rectangle when GetWindowRect fails; callers treat zero width and height
    ''' as failure. Corners become origin plus size, e.g. Left 100, Right 900 gives Width 800.
    ''' </summary>
    Public Function GetWindowRectangle(ByVal WinHandle As Integer) As Rectangle
        Dim ActWinRect As RECT
        If GetWindowRect(WinHandle, ActWinRect) = 0 Then
            'Fehler aufgetreten
            Return Nothing
        End If
        Return New Rectangle(ActWinRect.Left,
                                   ActWinRect.Top,
                                   ActWinRect.Right - ActWinRect.Left,
                                   ActWinRect.Bottom - ActWinRect.Top)

    End Function
    ''' <summary>
    ''' Leaves xPos/yPos unchanged when the point lies on any attached screen; otherwise sets both
    ''' to 0 so the caller falls back to the default.
    ''' </summary>
    Private Sub GetFormScreenPosition(ByRef xPos As Integer, ByRef yPos As Integer)
        'berechnet den Defaultpopup-Screenpoint im aktuellen Pro-Screen (Wenn <> 0) und testet ihn, ob er in einem Screen liegt, 
        ',wenn nicht, wird Null übergeben
        Dim FormScreenPoint As New Point(xPos, yPos)
        Dim Screenpos As New Point()
        Dim IsOnScreen As Boolean = False

        'Suchen nach relativer Position im aktuellen Screen, dabei immer über alle Screens iterieren (Achtung Endlosschleifengefahr)
        For Each AttachedScreen As Screen In Screen.AllScreens
            If AttachedScreen.Bounds.Contains(FormScreenPoint) Then
                IsOnScreen = True 'Aktuellen Screen gefunden
            End If
        Next

        'Falls FormScreenPoint nicht mehr auf Screen liegt, Position auf Defaultwert = 0 setzen 
        If IsOnScreen = False Then
            xPos = 0
            yPos = 0
        End If

    End Sub

    ''' <summary>
    ''' The point is the host window origin plus xPos+4 and yPos+65. E.g. host at 200,100 with
    ''' 10,120 gives 214,285. Width and height both shrink by FORM_DEF_X (10), so a point in the
    ''' last 10 pixels right or bottom counts as outside.
    ''' </summary>
    Private Sub GetFormAppPosition(ByRef oApp As SolidEdgeFramework_VALRETIA.Application,
                                  ByRef xPos As Integer,
                                  ByRef yPos As Integer)
        'berechnet den Defaultpopup-Screenpoint im aktuellen Pro-Screen (Wenn <> 0) und testet ihn, ob er in einem Screen liegt, 
        ',wenn nicht, wird Null übergeben
        Dim AppScreenRectangle As Rectangle
        Dim FormScreenPoint As Point
        AppScreenRectangle = GetWindowRectangle(oApp.hWnd)
        FormScreenPoint = New Point(xPos + 4 + AppScreenRectangle.Left,
                                    yPos + 65 + AppScreenRectangle.Top)
        'Testen, ob das Fenster auf dem sichtbaren Bildschirm erzeugt wurde. Ist das nicht der Fall, werden die Fenster Position auf null gesetzt
        If AppScreenRectangle.Width = 0 And AppScreenRectangle.Height = 0 Then
            xPos = 0
            yPos = 0
        Else
            If AppScreenRectangle.Width > FORM_DEF_X Then AppScreenRectangle.Width -= FORM_DEF_X
            If AppScreenRectangle.Height > FORM_DEF_X Then AppScreenRectangle.Height -= FORM_DEF_X
            If Not AppScreenRectangle.Contains(FormScreenPoint) Then
                xPos = 0
                yPos = 0
            End If
        End If

        AppScreenRectangle = Nothing
        FormScreenPoint = Nothing
    End Sub

    ''' <summary>
    ''' "107.00.01" gives 1 from the third part. Returns -1 when there are fewer than three parts or
    ''' the third part is not a number.
    ''' </summary>
    Friend Function GetSEMPVersion(ByVal Appl As SolidEdgeFramework_VALRETIA.Application) As Integer
        Dim AppVersion As String = Appl.Version               'Lieferung 107.00.01 bzw. 106.00 zzgl. CumPack
        Dim AppParts() As String = AppVersion.Split(CChar("."))
        If AppParts.Length >= 3 Then
            Try
                GetSEMPVersion = CInt(AppParts(2))                          'Lieferung 1 bzw. 0
            Catch ex As Exception
                GetSEMPVersion = -1                                         'Error parsing SolidEdge Version Info
            End Try
        Else
            Return -1                                                       'Error accessing SolidEdge Version Info
        End If
    End Function

    ''' <summary>
    ''' Any exception from the host is ignored, so status text is best effort.
    ''' </summary>
    Friend Sub SetStatusBar(ByRef SEAppl As SolidEdgeFramework_VALRETIA.Application,
                            ByVal text As String)
        Try
            SEAppl.StatusBar = text
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the host's status bar cannot be read.
    ''' </summary>
    Friend Function GetStatusBar(ByRef SEAppl As SolidEdgeFramework_VALRETIA.Application) As String
        Dim StatusText As String = ""
        Try
            StatusText = SEAppl.StatusBar
        Catch ex As Exception

        End Try
        Return StatusText
    End Function

    ''' <summary>
    ''' Uses the folder beside a folder named "tools" (any case), otherwise a subfolder of
    ''' Startpath. E.g. C:\X\Tools gives C:\X\Languages, and C:\X\bin gives C:\X\bin\Languages.
    ''' </summary>
    Friend Function GetLanguageSource(ByVal Startpath As String) As String
        'Sucht den Pfad zum Language-Ordner => Endung Tools entfernen und dafür Language anhängen
        Dim InfoDir As New IO.DirectoryInfo(Startpath)          'Starten im bin-Ordner
        Dim Parentpath As String
        If InfoDir.Name.ToLower = "tools" Then
            Parentpath = InfoDir.Parent.FullName
        Else
            Parentpath = InfoDir.FullName
        End If
        Parentpath &= "\Languages"
        InfoDir = Nothing
        Return Parentpath
    End Function
    ''' <summary>
    ''' E.g. "VALRETIA\SE Tools\Version 107\Tools\ClsTab".
    ''' </summary>
    Friend Function RegistryPath() As String
        RegistryPath = "VALRETIA\SE Tools\Version " & CStr(MY_SE_VERSION) & "\Tools\" & MY_SHORT_NAME
    End Function


    ''' <summary>
    ''' Values must match the TCInfos indices set in InitCommandList.
    ''' </summary>
    Enum CommandId As Integer
        RefreshTable = 0
        TableProperties
    End Enum

    ''' <summary>
    ''' Reads the late-bound "Type" property by reflection. Returns 0 when the object has no such
    ''' property or the call fails.
    ''' </summary>
    Friend Function GetSEObjectCOMType(ByRef SEObject As Object) As Integer
        Try
            Return CInt(SEObject.GetType().InvokeMember("Type",
                                        BindingFlags.GetProperty,
                                        Nothing,
                                        SEObject, Nothing))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Nothing and objects that are not COM objects are ignored.
    ''' </summary>
    Friend Sub ReleaseCOM(ByVal this As Object)
        If this IsNot Nothing AndAlso Marshal.IsComObject(this) Then
            Marshal.ReleaseComObject(this)
            this = Nothing
        End If
    End Sub

End Module
