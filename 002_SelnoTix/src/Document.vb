Imports System.ComponentModel

''' <summary>
''' Abstract base for every document type; it holds the id, state and text attributes and raises
''' PropertyChanged so that bound views refresh when any of them is set.
''' </summary>
MustInherit Class Document
    Implements IDocument, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public, so code outside the setters can also raise a change notification for a named
    ''' property.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private Property _unique_id As Long = 0
    Property Unique_Id As Long Implements IDocument.Unique_Id
        Get
            Return _unique_id
        End Get
        Set(value As Long)
            ' Raises PropertyChanged only when the id actually changes; assigning the same id is
            ' silent. State follows the same rule.
            If _unique_id <> value Then
                _unique_id = value
                OnPropertyChanged("Unique_Id")
            End If
        End Set
    End Property

    Private Property _state As DocState = DocState.Unknown
    Property State As DocState Implements IDocument.State
        Get
            Return _state
        End Get
        Set(value As DocState)
            If _state <> value Then
                _state = value
                OnPropertyChanged("State")
            End If
        End Set
    End Property

    Private Property _revision As String = ""
    Property Revision As String Implements IDocument.Revision
        Get
            Return _revision
        End Get
        Set(value As String)
            ' Unlike Unique_Id and State, this setter notifies on every assignment, even an
            ' unchanged value; FileName, CheckedOutBy and SState behave the same way.
            _revision = value
            OnPropertyChanged("Revision")
        End Set
    End Property

    Private Property _fileName As String = ""
    Property FileName As String Implements IDocument.FileName
        Get
            Return _fileName
        End Get
        Set(value As String)
            _fileName = value
            OnPropertyChanged("FileName")
        End Set
    End Property

    Private Property _checkedOutBy As String = ""
    Property CheckedOutBy As String Implements IDocument.CheckedOutBy
        Get
            Return _checkedOutBy
        End Get
        Set(value As String)
            _checkedOutBy = value
            OnPropertyChanged("CheckedOutBy")
        End Set
    End Property

    Private Property _sState As String = ""
    Property SState As String Implements IDocument.SState
        Get
            Return _sState
        End Get
        Set(value As String)
            _sState = value
            OnPropertyChanged("SState")
        End Set
    End Property

    Sub New(ByVal dUid As Long)
        ' Writes the backing value directly, so construction raises no PropertyChanged.
        _unique_id = dUid
    End Sub
End Class

''' <summary>
''' Concrete assembly document; its id is forwarded through ModelDoc to Document's constructor.
''' </summary>
Class AssemblyDoc
    Inherits ModelDoc

    Sub New(ByVal dUid As Long)
        MyBase.New(dUid)
    End Sub
End Class
