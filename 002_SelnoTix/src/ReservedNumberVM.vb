' Holds one reserved range of numbers for a user and format as read-only values fixed by the
' constructor. It exposes a delete command that raises DeleteClicked with this instance as sender,
' so a listening list can tell which row asked to be deleted.
Imports System.ComponentModel

Public Class ReservedNumberVM
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' No member of this class raises PropertyChanged for these values, so a changed range needs a
    ''' new instance.
    ''' </summary>
    Private Property _userId As String = ""
    Public ReadOnly Property UserId As String
        Get
            Return _userId
        End Get
    End Property

    Private Property _formatId As Long
    Public ReadOnly Property FormatId As Long
        Get
            Return _formatId
        End Get
    End Property
    Private Property _formatName As String = ""
    Public ReadOnly Property FormatName As String
        Get
            Return _formatName
        End Get
    End Property

    Private Property _startNumber As Long
    Public ReadOnly Property StartNumber As Long
        Get
            Return _startNumber
        End Get
    End Property

    Private Property _endNumber As Long
    Public ReadOnly Property EndNumber As Long
        Get
            Return _endNumber
        End Get
    End Property

    Private Property _currentNumber As Long
    Public ReadOnly Property CurrentNumber As Long
        Get
            Return _currentNumber
        End Get
    End Property

    Private Property _cmdDelete As RelayCommand
    Public ReadOnly Property CmdDelete() As RelayCommand
        Get
            ' The command is built lazily on first access and reused after that.
            If IsNothing(_cmdDelete) Then _cmdDelete = New RelayCommand(AddressOf OnDeleteClicked)
            Return _cmdDelete
        End Get
    End Property
#End Region

#Region "Events"
    Public Event DeleteClicked As EventHandler
    Private Sub OnDeleteClicked()
        Try
            ' Exceptions thrown by handlers are caught here and not reported further.
            RaiseEvent DeleteClicked(Me, EventArgs.Empty)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Arguments are stored in order: format id, format name, user id, then the start, end and
    ''' current numbers.
    ''' </summary>
    Public Sub New(fId As Long, fName As String, usr As String, sNum As Long, endNum As Long, cNum As Long)
        _formatId = fId
        _formatName = fName
        _userId = usr
        _startNumber = sNum
        _endNumber = endNum
        _currentNumber = cNum
    End Sub
#End Region

#Region "Methods"

#End Region
End Class
