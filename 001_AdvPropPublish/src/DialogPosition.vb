Option Explicit On

Imports System.Drawing

''' <summary>
''' Placement of the tool's dialogs: floating on the screens (a position on no screen falls back
''' to the default) or parented to the host window.
''' </summary>
Module DialogPosition

    Private Const FORM_DEF_X As Integer = 10
    Private Const FORM_DEF_Y As Integer = 120

    ''' <summary>Change=True keeps the form's current position instead of FrmLeft/FrmTop, which return the result.</summary>
    Public Sub SetFormMode(ByRef ThisForm As Form, ByVal SEAppl As SolidEdgeFramework_VALRETIA.Application, ByVal Change As Boolean,
                           ByVal FrmFloating As Boolean, ByRef FrmLeft As Integer, ByRef FrmTop As Integer)
        If Change Then
            FrmLeft = ThisForm.Left
            FrmTop = ThisForm.Top
        End If
        If FrmFloating Then
            ToolBase.SetParent(ThisForm.Handle.ToInt32, 0)
            Dim Pos As New Point(FrmLeft, FrmTop)
            If Not Screen.AllScreens.Any(Function(s) s.WorkingArea.Contains(Pos)) Then
                FrmLeft = FORM_DEF_X
                FrmTop = FORM_DEF_Y
            End If
        Else
            If SEAppl Is Nothing Then Exit Sub
            ToolBase.SetParent(ThisForm.Handle.ToInt32, SEAppl.hWnd)
        End If
        ThisForm.Left = FrmLeft
        ThisForm.Top = FrmTop
    End Sub

    Public Sub GetCurrentLocation(ByRef ThisForm As Form, ByVal FrmFloating As Boolean, ByRef FrmLeft As Integer, ByRef FrmTop As Integer)
        FrmLeft = ThisForm.Left
        FrmTop = ThisForm.Top
    End Sub

End Module
