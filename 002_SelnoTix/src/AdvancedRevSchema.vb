''' <summary>
''' Stores the settings for a revision scheme with three levels. Pre-release, major and minor levels
''' each have an on/off switch and their own list of values, and they share a separator string and a
''' first major revision, on top of the first revision kept by RevisionSchema. Every setter stores
''' its value and calls the inherited OnPropertyChanged, so bound views refresh through the base
''' class's single PropertyChanged event. The three switches default to True and notify only on a
''' real change. The separator, lists and first major revision notify on every assignment.
''' </summary>
Friend Class AdvancedRevSchema
    Inherits RevisionSchema
    Private Property _preReleaseEnabled As Boolean = True
    Public Property PreReleaseEnabled As Boolean
        Get
            Return _preReleaseEnabled
        End Get
        Set(value As Boolean)
            ' Assigning the current value again raises no PropertyChanged, so bound controls are
            ' not refreshed needlessly; the major and minor switches use the same guard.
            If _preReleaseEnabled <> value Then
                _preReleaseEnabled = value
                OnPropertyChanged("PreReleaseEnabled")
            End If
        End Set
    End Property
    Private Property _majorReleaseEnabled As Boolean = True
    Public Property MajorReleaseEnabled As Boolean
        Get
            Return _majorReleaseEnabled
        End Get
        Set(value As Boolean)
            If _majorReleaseEnabled <> value Then
                _majorReleaseEnabled = value
                OnPropertyChanged("MajorReleaseEnabled")
            End If
        End Set
    End Property
    Private Property _minorReleaseEnabled As Boolean = True
    Public Property MinorReleaseEnabled As Boolean
        Get
            Return _minorReleaseEnabled
        End Get
        Set(value As Boolean)
            If _minorReleaseEnabled <> value Then
                _minorReleaseEnabled = value
                OnPropertyChanged("MinorReleaseEnabled")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "." and accepts any string with no check, including an empty one.
    ''' </summary>
    Private Property _separatorCharacter As String = "."
    Public Property SeparatorCharacter As String
        Get
            Return _separatorCharacter
        End Get
        Set(value As String)
            _separatorCharacter = value
            OnPropertyChanged("SeparatorCharacter")
        End Set
    End Property
    ''' <summary>
    ''' No list is created here, so all three level lists are Nothing until one is assigned and
    ''' readers must handle that case.
    ''' </summary>
    Private Property _preReleaseList As List(Of String)
    Public Property PreReleaseList As List(Of String)
        Get
            Return _preReleaseList
        End Get
        Set(value As List(Of String))
            ' The list is stored by reference, so later edits to its contents raise no
            ' notification; only assigning a new list does.
            _preReleaseList = value
            OnPropertyChanged("PreReleaseList")
        End Set
    End Property
    Private Property _majorReleaseList As List(Of String)
    Public Property MajorReleaseList As List(Of String)
        Get
            Return _majorReleaseList
        End Get
        Set(value As List(Of String))
            _majorReleaseList = value
            OnPropertyChanged("MajorReleaseList")
        End Set
    End Property
    Private Property _minorReleaseList As List(Of String)
    Public Property MinorReleaseList As List(Of String)
        Get
            Return _minorReleaseList
        End Get
        Set(value As List(Of String))
            _minorReleaseList = value
            OnPropertyChanged("MinorReleaseList")
        End Set
    End Property
    Private Property _firstMajorRevision As String = ""
    Public Property FirstMajorRevision As String
        Get
            Return _firstMajorRevision
        End Get
        Set(value As String)
            _firstMajorRevision = value
            OnPropertyChanged("FirstMajorRevision")
        End Set
    End Property
End Class
