''' <summary>
''' Describes a revision scheme with a single level: an optional list of revision values plus two
''' flags for numeric or alphabetic counting, with the first revision inherited from RevisionSchema.
''' The two flags notify only when their value actually changes, while the list notifies on every
''' assignment. Nothing here keeps the flags exclusive, so both may be True at once.
''' </summary>
Friend Class SimpleRevisionSchema
    Inherits RevisionSchema
    Private Property _revList As List(Of String)
    Public Property RevList As List(Of String)
        Get
            Return _revList
        End Get
        Set(value As List(Of String))
            _revList = value
            OnPropertyChanged("RevList")
        End Set
    End Property
    Private Property _isNumericCounter As Boolean = False
    Public Property IsNumericCounter As Boolean
        Get
            Return _isNumericCounter
        End Get
        Set(value As Boolean)
            If _isNumericCounter <> value Then
                _isNumericCounter = value
                OnPropertyChanged("IsNumericCounter")
            End If
        End Set
    End Property
    Private Property _isAlphaCounter As Boolean = False
    Public Property IsAlphaCounter As Boolean
        Get
            Return _isAlphaCounter
        End Get
        Set(value As Boolean)
            If _isAlphaCounter <> value Then
                _isAlphaCounter = value
                OnPropertyChanged("IsAlphaCounter")
            End If
        End Set
    End Property
End Class
