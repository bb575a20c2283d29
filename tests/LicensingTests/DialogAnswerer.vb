Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the modal windows the licence manager opens while a test runs (Mono's message boxes and
''' common dialogs): a message box gets Reply and its text is kept in Texts, an open-file dialog
''' opens FileName, a folder dialog takes FolderName, any other modal form goes to OnForm once.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Public Property Reply As DialogResult = DialogResult.OK
    Public Property FileName As String = ""
    Public Property FolderName As String = ""
    Public Property OnForm As Action(Of Form)
    ''' <summary>True: each message box text is also written to the console.</summary>
    Public Property Echo As Boolean

    Private ReadOnly _Handled As New HashSet(Of Form)
    Private WithEvents Ticker As New Timer With {.Interval = 50, .Enabled = True}

    Private Shared Function Field(ByVal Obj As Object, ByVal Name As String, Optional ByVal OfType As Type = Nothing) As Object
        Return If(OfType, Obj.GetType).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Obj)
    End Function

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each Dlg As Form In Application.OpenForms.Cast(Of Form).ToList
            If Not Dlg.Modal OrElse Not _Handled.Add(Dlg) Then Continue For
            Select Case Dlg.GetType.Name
                Case "MessageBoxForm"
                    Texts.Add(CStr(Field(Dlg, "msgbox_text")))
                    If Echo Then Console.WriteLine(Texts.Last)
                    Dlg.DialogResult = Reply
                Case "DialogForm"
                    Dim Owner As Object = Field(Dlg, "owner")
                    If TypeOf Owner Is FolderBrowserDialog Then
                        CType(Owner, FolderBrowserDialog).SelectedPath = FolderName
                        Dlg.DialogResult = DialogResult.OK
                    Else
                        CType(Field(Owner, "fileNameComboBox", GetType(FileDialog)), ComboBox).Text = FileName
                        CType(Field(Owner, "openSaveButton", GetType(FileDialog)), Button).PerformClick()
                    End If
                Case Else
                    ' Run after this tick, so that message boxes the form opens are answered too.
                    If OnForm IsNot Nothing Then Dlg.BeginInvoke(OnForm, Dlg)
            End Select
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub

End Class
