''' <summary>
''' Answers the message boxes a job opens: while it lives, a Windows Forms timer closes every modal
''' form and records "title: text" (the text of a message box, or the form's own text).
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private WithEvents _Timer As New Windows.Forms.Timer With {.Interval = 100}

    Public Sub New()
        _Timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles _Timer.Tick
        For Each f As Form In Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
            If f.Modal Then
                Dim fi = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Texts.Add(f.Text & ": " & If(fi Is Nothing, "", CStr(fi.GetValue(f))))
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Timer.Stop()
        _Timer.Dispose()
    End Sub
End Class
