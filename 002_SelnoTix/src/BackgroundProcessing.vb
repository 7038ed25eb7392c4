' Runs a single job on a BackgroundWorker and exposes its title, message, label and two progress
' objects for data binding. The job comes from the IBackgroundWorkerHelper passed to the
' constructor. StartProcessing sets every value, raises change notifications for them, and only
' then starts the worker, whose DoWork calls the helper. Each Update method first stores its value
' and then calls ReportProgress(0). The ProgressChanged handler then re-raises notifications for
' all properties and refreshes both progress objects. Property setters raise nothing themselves,
' so values written directly only reach the UI on the next ReportProgress or StartProcessing.
Imports System.ComponentModel

Friend Class BackgroundProcessing
    Implements INotifyPropertyChanged

#Region "Private Members - Notify Property Changed"
    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region

#Region "Private Members - Background Worker"
    ''' <summary>
    ''' One worker per instance, created with the object, so a second StartProcessing while the
    ''' first run is busy makes RunWorkerAsync throw.
    ''' </summary>
    Private Property BWorker As System.ComponentModel.BackgroundWorker = New System.ComponentModel.BackgroundWorker()
    Private Property BWorkerHelp As IBackgroundWorkerHelper
#End Region

#Region "Public Properties"
    Private _title As String = ""
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property

    Private _message As String = ""
    Public Property Message As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
        End Set
    End Property

    Private _msgVisible As Boolean = True
    Public Property MessageIsVisible As Boolean
        Get
            Return _msgVisible
        End Get
        Set(value As Boolean)
            _msgVisible = value
        End Set
    End Property

    Private _label As String = ""
    Public Property Label As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property

    Private _lblVisible As Boolean = True
    Public Property LabelIsVisible As Boolean
        Get
            Return _lblVisible
        End Get
        Set(value As Boolean)
            _lblVisible = value
        End Set
    End Property

    Private _mainProgress As New BackgroundProcessingProgress
    Public Property MainProgress As BackgroundProcessingProgress
        Get
            Return _mainProgress
        End Get
        Set(value As BackgroundProcessingProgress)
            _mainProgress = value
        End Set
    End Property

    Private _secondaryProgress As New BackgroundProcessingProgress
    Public Property SecondaryProgress As BackgroundProcessingProgress
        Get
            Return _secondaryProgress
        End Get
        Set(value As BackgroundProcessingProgress)
            _secondaryProgress = value
        End Set
    End Property
#End Region

#Region "INIT"
    Public Sub New(BackgroundWorkerHelper As IBackgroundWorkerHelper)
        MyBase.New()
        Me.BWorkerHelp = BackgroundWorkerHelper
        ' Required because every Update method calls ReportProgress, which throws
        ' InvalidOperationException when progress reporting is off.
        BWorker.WorkerReportsProgress = True
        AddHandler BWorker.DoWork, AddressOf BWorker_DoWork
        AddHandler BWorker.RunWorkerCompleted, AddressOf BWorker_RunWorkerCompleted
        AddHandler BWorker.ProgressChanged, AddressOf BWorker_ProgressChanged
    End Sub
#End Region

#Region "PUBLIC METHODS"

    Friend Sub StartProcessing(sTitle As String, sLabel As String, sMessage As String,
                               MainProcessTotal As Integer,
                               MainProcessLabel As String,
                               SecondaryProcessTotal As Integer,
                               SecondaryProcessLabel As String)

        ' Title is set only here, so it stays fixed for the whole run.
        Title = sTitle
        UpdateAll(sLabel, sMessage,
                  MainProcessTotal, MainProcessLabel,
                  SecondaryProcessTotal, SecondaryProcessLabel)
        UpdateUiAllProps()
        SharedCode.Log.WriteDebug("About to start background thread")
        ' Called last so the UI already shows the initial values before the helper's work starts
        ' on the pool thread.
        BWorker.RunWorkerAsync()
    End Sub

    Friend Sub UpdateLabel(sLabel As String)
        pUpdateLabel(sLabel)
        ' The percentage 0 is ignored by the handler. The call only hands the refresh to
        ' ProgressChanged, which runs on the thread that started the worker, so the field is
        ' written before notifications go out.
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateMessage(sMessage As String)
        pUpdateMessage(sMessage)
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateMainProgressBar(iCount As Integer)
        MainProgress.UpdateValues(iCount)
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateMainProgressBar(iCount As Integer, sMessage As String)
        MainProgress.UpdateValues(iCount, sMessage)
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateMainProgressBar(iCount As Integer, iTotal As Integer)
        MainProgress.UpdateValues(iCount, iTotal)
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateMainProgressBar(iCount As Integer, iTotal As Integer, sMessage As String)
        MainProgress.UpdateValues(iCount, iTotal, sMessage)
        BWorker.ReportProgress(0)
    End Sub


    Friend Sub UpdateSecondaryProgressBar(iCount As Integer)
        SecondaryProgress.UpdateValues(iCount)
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateSecondaryProgressBar(iCount As Integer, sMessage As String)
        SecondaryProgress.UpdateValues(iCount, sMessage)
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateSecondaryProgressBar(iCount As Integer, iTotal As Integer)
        SecondaryProgress.UpdateValues(iCount, iTotal)
        BWorker.ReportProgress(0)
    End Sub
    Friend Sub UpdateSecondaryProgressBar(iCount As Integer, iTotal As Integer, sMessage As String)
        SecondaryProgress.UpdateValues(iCount, iTotal, sMessage)
        BWorker.ReportProgress(0)
    End Sub

#End Region

#Region "UPDATE PRIVATE METHODS"

    Private Sub UpdateAll(sLabel As String, sMsg As String,
                         MainProcessTotal As Integer,
                         MainProcessLabel As String,
                         SecondaryProcessTotal As Integer,
                         SecondaryProgressMessage As String)
        pUpdateLabel(sLabel)
        pUpdateMessage(sMsg)
        ' Both counts restart at 0 with the new totals, so progress from an earlier run does not
        ' carry over.
        MainProgress.UpdateValues(0, MainProcessTotal, MainProcessLabel)
        SecondaryProgress.UpdateValues(0, SecondaryProcessTotal, SecondaryProgressMessage)

    End Sub
    Private Sub pUpdateLabel(sLabel As String)
        Me.Label = sLabel
        ' VB string equality treats Nothing as equal to "", so both an empty and a Nothing label
        ' hide it.
        If sLabel = "" Then
            LabelIsVisible = False
        Else
            LabelIsVisible = True
        End If
    End Sub
    Private Sub pUpdateMessage(sMessage As String)
        Me.Message = sMessage
        If sMessage = "" Then
            MessageIsVisible = False
        Else
            MessageIsVisible = True
        End If
    End Sub

    ''' <summary>
    ''' Raises all five notifications every time, even for values that did not change.
    ''' </summary>
    Private Sub UpdateUiAllProps()
        OnPropertyChanged("Title")
        OnPropertyChanged("Message")
        OnPropertyChanged("MessageIsVisible")
        OnPropertyChanged("Label")
        OnPropertyChanged("LabelIsVisible")
        MainProgress.UpdateInterface()
        SecondaryProgress.UpdateInterface()
    End Sub

#End Region

#Region "PRIVATE EVENTS - BACKGROUND WORKER"

    Private Sub BWorker_ProgressChanged(sender As Object, _
           e As System.ComponentModel.ProgressChangedEventArgs)
        UpdateUiAllProps()
    End Sub

    Private Sub BWorker_DoWork(ByVal sender As Object, _
           ByVal e As System.ComponentModel.DoWorkEventArgs)

        SharedCode.Log.WriteDebug("In background thread")

        ' An exception thrown here ends the run, and BackgroundWorker hands it to
        ' RunWorkerCompleted in e.Error.
        BWorkerHelp.BackgroundWorker_MainWork_BackgroundThread()

    End Sub

    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, _
            ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' Runs on the thread that started the worker, so subscribers may touch the UI. e is passed
        ' on, so a subscriber can read the result and error.
        OnBackgroundWorkerPostEventUiThread(e)

    End Sub

#End Region

#Region "WORKER COMPLETE"
    Public Event BackgroundWorker_Completed As EventHandler
    Private Sub OnBackgroundWorkerPostEventUiThread(e As EventArgs)
        ' Any exception thrown by a subscriber is caught and dropped here, so it does not leave
        ' RunWorkerCompleted.
        Try
            RaiseEvent BackgroundWorker_Completed(Me, e)
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
