' Holds the state of a progress display (label, count, total, percentage, visibility and
' indeterminate mode) for data binding. The UpdateValues overloads store the new inputs and call
' Calculate, which derives the percentage and the three display flags. None of the setters raise
' change notifications, so callers must call UpdateInterface afterwards to announce every property
' to bound views at once. Each update is wrapped in trace logging of its arguments.
Option Explicit On
Imports System.ComponentModel
Imports System.Reflection
Imports SharedCode

Class BackgroundProcessingProgress
    Implements INotifyPropertyChanged
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' The setters below only assign. Bound views see new values only after UpdateInterface runs.
    ''' </summary>
    Private Property _label As String = ""
    Property Label As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property

    Private Property _count As Integer = 0
    Property Count As Integer
        Get
            Return _count
        End Get
        Set(value As Integer)
            _count = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, so count-only updates have a positive total before any total has been supplied.
    ''' </summary>
    Private Property _total As Integer = 1
    Property Total As Integer
        Get
            Return _total
        End Get
        Set(value As Integer)
            _total = value
        End Set
    End Property

    Private Property _progress As Double = 0
    Property Progress As Double
        Get
            Return _progress
        End Get
        Set(value As Double)
            _progress = value
        End Set
    End Property

    Private Property _pBarIsVisible As Boolean = True
    Property PBarIsVisible As Boolean
        Get
            Return _pBarIsVisible
        End Get
        Set(value As Boolean)
            _pBarIsVisible = value
        End Set
    End Property

    Private Property _lblIsVisible As Boolean = True
    Property LabelIsVisible As Boolean
        Get
            Return _lblIsVisible
        End Get
        Set(value As Boolean)
            _lblIsVisible = value
        End Set
    End Property

    Private Property _isIndeterminate As Boolean = False
    Property IsIndeterminate As Boolean
        Get
            Return _isIndeterminate
        End Get
        Set(value As Boolean)
            _isIndeterminate = value
        End Set
    End Property

    ''' <summary>
    ''' The overloads differ only in whether Total and Label are also replaced. Values that are left
    ''' out keep their earlier setting, and each overload ends by recomputing through Calculate.
    ''' </summary>
    Friend Sub UpdateValues(ByVal iCount As Integer)
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount)
        Count = iCount
        Calculate()
        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount)
    End Sub
    Friend Sub UpdateValues(ByVal iCount As Integer, ByVal iTotal As Integer)
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount & "|" & iTotal)
        Count = iCount
        Total = iTotal
        Calculate()
        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount & "|" & iTotal)
    End Sub
    Friend Sub UpdateValues(ByVal iCount As Integer, ByVal lbl As String)
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount & "|" & lbl)
        Count = iCount
        Label = lbl
        Calculate()
        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount & "|" & lbl)
    End Sub
    Friend Sub UpdateValues(ByVal iCount As Integer, ByVal iTotal As Integer, ByVal lbl As String)
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount & "|" & iTotal & "|" & lbl)
        Count = iCount
        Total = iTotal
        Label = lbl
        Calculate()
        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, iCount & "|" & iTotal & "|" & lbl)
    End Sub
    ''' <summary>
    ''' Checks the branches in order, and the first match sets Progress and the flags. A combination
    ''' matched by no branch, such as Count=5 with Total=0, leaves every value from the previous
    ''' call unchanged.
    ''' </summary>
    Private Sub Calculate()
        If Count > 0 And Total > 0 Then
            IsIndeterminate = False
            PBarIsVisible = True
            If Count < Total Then
                ' The / operator gives floating-point division, so Count=3 and Total=8 give 37.5.
                ' A Count at or above Total is capped at 100.
                Progress = Count * 100 / Total
            Else
                Progress = 100
            End If
        ElseIf Count = 0 And Total >= 0 Then
            IsIndeterminate = False
            PBarIsVisible = True
            Progress = 0
        ElseIf Total = -1 Or Count = -1 Then
            IsIndeterminate = True
            PBarIsVisible = True
            Progress = 0
        ElseIf Total < -1 Or Count < -1 Then
            Progress = 0
            IsIndeterminate = False
            PBarIsVisible = False
        End If
        If PBarIsVisible = True Then
            ' VB compares Nothing as equal to "", so a Nothing label is hidden like an empty one.
            If Label <> "" Then
                LabelIsVisible = True
            Else
                LabelIsVisible = False
            End If
        Else
            LabelIsVisible = False
        End If
    End Sub
    ''' <summary>
    ''' Announces all seven properties whether or not they changed.
    ''' </summary>
    Friend Sub UpdateInterface()
        OnPropertyChanged("Label")
        OnPropertyChanged("Total")
        OnPropertyChanged("Count")
        OnPropertyChanged("Progress")
        OnPropertyChanged("PBarIsVisible")
        OnPropertyChanged("LabelIsVisible")
        OnPropertyChanged("IsIndeterminate")
    End Sub
End Class
