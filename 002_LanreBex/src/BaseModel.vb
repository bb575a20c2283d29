Imports System.ComponentModel

''' <summary>
''' Change notification base of the table settings: OnPropertyChanged raises PropertyChanged for a
''' property name, so bound views refresh.
''' </summary>
Public Class BaseModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
End Class
