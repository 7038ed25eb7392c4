Imports System.ComponentModel
Imports SharedCode
''' <summary>
''' Holds one user's reserved number range for one format, read from AutoNumber_Reserve, and derives
''' from it a remaining count and a has-reservation flag.
''' </summary>
Public Class ReservedNumbers : Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Public Sub New(ByVal formatId As Long)
        ' The id must be stored before LoadMe, because the query filters on FormatId; UserId is
        ' already set by its field initializer, which runs before the constructor body.
        _formatId = formatId
        LoadMe()
    End Sub

    Private Property _userId As String = MyMwPdmApi.MyUserId
    ReadOnly Property UserId As String
        Get
            Return _userId
        End Get
    End Property

    Private Property _formatId As Long = 0
    ReadOnly Property FormatId As Long
        Get
            Return _formatId
        End Get
    End Property

    Private Property _startNumber As Long = 0
    Property StartNumber As Long
        Get
            Return _startNumber
        End Get
        Set(value As Long)
            ' The start does not enter the remaining count, so no recalculation is needed here.
            If _startNumber <> value Then
                _startNumber = value
                OnPropertyChanged("StartNumber")
            End If
        End Set
    End Property

    Private Property _endNumber As Long = 0
    Property EndNumber As Long
        Get
            Return _endNumber
        End Get
        Set(value As Long)
            If _endNumber <> value Then
                _endNumber = value
                OnPropertyChanged("EndNumber")
                ' Both EndNumber and CurrentNumber recalculate, so the order in which LoadMe meets
                ' the columns does not change the final remaining count.
                UpdateRemainingNumbers()
            End If
        End Set
    End Property

    Private Property _currentNumber As Long = 0
    Property CurrentNumber As Long
        Get
            Return _currentNumber
        End Get
        Set(value As Long)
            If _currentNumber <> value Then
                _currentNumber = value
                OnPropertyChanged("CurrentNumber")
                UpdateRemainingNumbers()
                ' The flag depends only on CurrentNumber being positive, not on numbers remaining,
                ' e.g. current 120 with end 100 reports True while remaining is 0.
                If value > 0 Then
                    HasReservedNumbers = True
                Else
                    HasReservedNumbers = False
                End If
            End If
        End Set
    End Property

    Private Property _remainingReservedNumbers As Long = 0
    Property RemainingReservedNumbers As Long
        Get
            Return _remainingReservedNumbers
        End Get
        Set(value As Long)
            If _remainingReservedNumbers <> value Then
                _remainingReservedNumbers = value
                OnPropertyChanged("RemainingReservedNumbers")
            End If
        End Set
    End Property

    Private Property _hasReservedNumbers As Boolean = False
    Property HasReservedNumbers As Boolean
        Get
            Return _hasReservedNumbers
        End Get
        Set(value As Boolean)
            If _hasReservedNumbers <> value Then
                _hasReservedNumbers = value
                OnPropertyChanged("HasReservedNumbers")
            End If
        End Set
    End Property

    Friend Sub LoadMe()
        ' FormatId is a Long and goes in directly; quotes in the user id are doubled so it stays
        ' inside its string literal.
        Dim sqlCmd As String = $"SELECT * FROM AutoNumber_Reserve WHERE FormatId = {Me.FormatId} AND UserId = '{Me.UserId.Replace("'", "''")}'"
        Dim dt As DataTable = DBConnection.GetDataTable(sqlCmd)

        If dt.Rows.Count > 0 Then

            ' If several rows match, only the first is read.
            Dim r As DataRow = dt.Rows(0)
            For i = 0 To dt.Columns.Count - 1
                Dim colName As String = dt.Columns(i).ColumnName
                Dim val As String = ""

                ' NULL becomes an empty string, which TryParse rejects, so that property keeps its
                ' previous value.
                If Not IsDBNull(r(i)) Then val = r(i).ToString

                Dim l As Long
                ' Column names are matched case-insensitively, and any other column is ignored.
                Select Case colName.ToUpper
                    Case "StartNumber".ToUpper
                        If Long.TryParse(val, l) Then
                            StartNumber = l
                        End If
                    Case "EndNumber".ToUpper
                        If Long.TryParse(val, l) Then
                            EndNumber = l
                        End If
                    Case "CurrentNumber".ToUpper
                        If Long.TryParse(val, l) Then
                            CurrentNumber = l
                        End If
                End Select
            Next

        Else
            ' Assigning zero through the setters also drives the remaining count to 0 and the flag
            ' to False when LoadMe runs again after a reservation was loaded.
            StartNumber = 0
            EndNumber = 0
            CurrentNumber = 0

        End If

    End Sub

    Private Sub UpdateRemainingNumbers()
        ' E.g. end 150 and current 120 give 30; a current of 0 or past the end gives 0.
        If CurrentNumber > 0 And EndNumber >= CurrentNumber Then
            RemainingReservedNumbers = EndNumber - CurrentNumber
        Else
            RemainingReservedNumbers = 0
        End If
    End Sub
End Class
