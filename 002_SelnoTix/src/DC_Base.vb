Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Base of the view models of the format list and the format options: the tree of binders and
''' formats without a binder, and the entry selected in it.
''' </summary>
Friend MustInherit Class DC_Base
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private Property _topLevelObjects As New ObservableCollection(Of Object)
    ''' <summary>
    ''' Binders first, then formats without a binder. A load replaces the whole collection.
    ''' </summary>
    Public Property TopLevelObjects As ObservableCollection(Of Object)
        Get
            Return _topLevelObjects
        End Get
        Set(value As ObservableCollection(Of Object))
            _topLevelObjects = value
            OnPropertyChanged("TopLevelObjects")
        End Set
    End Property

    Private Property _selectedObject As Object = Nothing
    ''' <summary>
    ''' The selected binder or format. A format also becomes SelectedFormat.
    ''' </summary>
    Public Overridable Property SelectedObject As Object
        Get
            Return _selectedObject
        End Get
        Set(value As Object)
            _selectedObject = value
            OnPropertyChanged("SelectedObject")
            If TypeOf value Is AutoNumberFormat Then
                SelectedFormat = value
            End If
        End Set
    End Property

    Private Property _selectedFormat As AutoNumberFormat = Nothing
    Public Property SelectedFormat As AutoNumberFormat
        Get
            Return _selectedFormat
        End Get
        Set(value As AutoNumberFormat)
            _selectedFormat = value
            OnPropertyChanged("SelectedFormat")
        End Set
    End Property

    Private Property _fileExt As String = ""
    ''' <summary>
    ''' Extension of the file the format is picked for.
    ''' </summary>
    Public Property FileExt As String
        Get
            Return _fileExt
        End Get
        Set(value As String)
            _fileExt = value
            OnPropertyChanged("FileExt")
        End Set
    End Property

    Private Property _formatInCollection As Boolean = False
    Public Property FormatInCollection As Boolean
        Get
            Return _formatInCollection
        End Get
        Set(value As Boolean)
            _formatInCollection = value
            OnPropertyChanged("FormatInCollection")
        End Set
    End Property

    ''' <summary>
    ''' The formats of the tree, top level and in binders, in tree order.
    ''' </summary>
    Friend Function AllFormats() As List(Of AutoNumberFormat)
        Dim res As New List(Of AutoNumberFormat)
        For Each obj As Object In TopLevelObjects
            If TypeOf obj Is AutoNumberBinder Then
                res.AddRange(CType(obj, AutoNumberBinder).Formats)
            ElseIf TypeOf obj Is AutoNumberFormat Then
                res.Add(obj)
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' True when the tree holds at least one format.
    ''' </summary>
    Friend Function IsFormatInCollection() As Boolean
        Return AllFormats().Count > 0
    End Function

    ''' <summary>
    ''' Selects the first format of the tree and expands its binder. False when there is none.
    ''' </summary>
    Friend Function SelectFirstFormat() As Boolean
        For Each obj As Object In TopLevelObjects
            Dim first As Object = obj
            If TypeOf obj Is AutoNumberBinder Then
                Dim bind As AutoNumberBinder = obj
                If bind.Formats.Count = 0 Then Continue For
                bind.IsExpanded = True
                first = bind.Formats(0)
            End If
            SelectedObject = first
            CType(first, AutoNumberFormat).IsSelected = True
            Return True
        Next
        Return False
    End Function
End Class
