' Backs a dialog for choosing how many numbers to reserve from one AutoNumberFormat, and shows the
' first and last part numbers the reservation would cover. The constructor stores the format,
' fills the start example from its current NumberVal, then sets NumberToReserve to the format
' minimum, which validates the count and fills the end example. Each change to NumberToReserve is
' checked against the format's minimum and maximum. ValidNumber and NumberTooltip follow that
' result, and the end example is only updated for values in range. The OK and Cancel commands
' raise OkClicked, carrying the chosen count, and CancelClicked for the owner to handle.
Imports System.ComponentModel

Friend Class ReserveNumbersVM
    Implements INotifyPropertyChanged

#Region "Properties"

    Private Property _format As AutoNumberFormat
    Public ReadOnly Property Format As AutoNumberFormat
        Get
            Return _format
        End Get
    End Property

    Private Property _numberToReserve As Integer
    Public Property NumberToReserve As Integer
        Get
            Return _numberToReserve
        End Get
        Set(value As Integer)
            If _numberToReserve <> value Then
                _numberToReserve = value
                OnPropertyChanged("NumberToReserve")

                ' Both bounds are inclusive. An out-of-range value is still stored and announced,
                ' but EndExample keeps showing the last in-range result.
                If value <= Format.MaxmimumNumberReserved And value >= Format.MinimumNumberReserved Then
                    ValidNumber = True
                    ResetEndExample()
                Else
                    ValidNumber = False
                End If
            End If
        End Set
    End Property

    Private Property _validNumber As Boolean = True
    Public Property ValidNumber As Boolean
        Get
            Return _validNumber
        End Get
        Set(value As Boolean)
            If _validNumber <> value Then
                _validNumber = value
                OnPropertyChanged("ValidNumber")

                ' The tooltip is only rewritten when validity flips, because the outer check skips
                ' values equal to the current one.
                If Not _validNumber Then
                    NumberTooltip = "Value must be between min and max allowed"
                Else
                    NumberTooltip = String.Empty
                End If
            End If
        End Set
    End Property

    Private Property _numberTooltip As String = String.Empty
    Public Property NumberTooltip As String
        Get
            Return _numberTooltip
        End Get
        Set(value As String)
            _numberTooltip = value
            OnPropertyChanged("NumberTooltip")
        End Set
    End Property

    Private Property _startExample As String
    Public Property StartExample As String
        Get
            Return _startExample
        End Get
        Set(value As String)
            _startExample = value
            OnPropertyChanged("StartExample")
        End Set
    End Property

    Private Property _endExample As String
    Public Property EndExample As String
        Get
            Return _endExample
        End Get
        Set(value As String)
            _endExample = value
            OnPropertyChanged("EndExample")
        End Set
    End Property

    Private Property _cmdOk As RelayCommand
    Public ReadOnly Property CmdOk() As RelayCommand
        Get
            ' The command is created on first read and reused afterwards, so bindings always see
            ' the same instance.
            If IsNothing(_cmdOk) Then _cmdOk = New RelayCommand(AddressOf OnOkClicked)
            Return _cmdOk
        End Get
    End Property

    Private Property _cmdCancel As RelayCommand
    Public ReadOnly Property CmdCancel() As RelayCommand
        Get
            If IsNothing(_cmdCancel) Then _cmdCancel = New RelayCommand(AddressOf OnCancelClicked)
            Return _cmdCancel
        End Get
    End Property
#End Region

#Region "Events"
#Region "INotifyPropertyChanged Implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region

    Friend Event OkClicked As EventHandler(Of Integer)
    Private Sub OnOkClicked()
        Try
            ' The current count is passed as event data. Exceptions thrown by handlers are caught
            ' here and shown in an exclamation message box.
            RaiseEvent OkClicked(Me, NumberToReserve)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Friend Event CancelClicked As EventHandler
    Private Sub OnCancelClicked()
        Try
            RaiseEvent CancelClicked(Me, EventArgs.Empty)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Constructor"
    Public Sub New(fmt As AutoNumberFormat)
        ' Format must be set before NumberToReserve below, because that setter reads the format's
        ' bounds and NumberVal.
        _format = fmt

        ResetStartExample()
        NumberToReserve = fmt.MinimumNumberReserved
    End Sub
#End Region

#Region "Methods"
    Private Sub ResetStartExample()
        ' The start example is the format's current NumberVal rendered through NumberFormat. It is
        ' set once here and is not refreshed when the count changes.
        StartExample = UtilityMethods.GetPartNumber(Format.NumberFormat, Format.NumberVal)
    End Sub

    Private Sub ResetEndExample()
        ' Example: a NumberVal of 100 with 5 to reserve builds the end example from 104.
        Dim endNum = Format.NumberVal + NumberToReserve - 1
        EndExample = UtilityMethods.GetPartNumber(Format.NumberFormat, endNum)
    End Sub
#End Region
End Class
