' Abstract base for revision schemas: it holds the first revision string and supplies the
' PropertyChanged event and the OnPropertyChanged helper that subclasses call from their setters.
Imports System.ComponentModel

Friend MustInherit Class RevisionSchema
    Implements IRevisionSchema, ComponentModel.INotifyPropertyChanged 'Allow live updates in the windows
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal PropertyName As String) 'Property was changed somewhere; update automatically
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    Private Property _firstRevision As String = ""
    Public Property FirstRevision As String
        Get
            Return _firstRevision
        End Get
        Set(value As String)
            ' No equality check here, so assigning the same value still raises PropertyChanged.
            _firstRevision = value
            OnPropertyChanged("FirstRevision")
        End Set
    End Property
End Class
