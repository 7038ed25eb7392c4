' Asks whether to replace a drawing, driving a ReplaceDwg view model through up to two background
' runs. Loading starts on the Loaded event; when the view model's background processor signals
' completion, OnBackgroundWorkerCompleted reads CurrentBackgroundProcess to pick the next step:
' the out-of-sync or replace grid after Load, the error grid or closing after Process. Each Show
' method hands Enter and Esc to that grid's buttons, and the caller reads ReturnValue once the
' dialog closes.
Imports System.Windows
Imports SharedCode

Friend Class ReplaceDwgDialog

    ''' <summary>
    ''' What the host is told to do with the drawing.
    ''' </summary>
    Friend Enum ValueToReturn
        NoValue = 0
        ReplaceDwg = 1
        KeepDwg = 2
    End Enum

    Friend Property vModel As New ReplaceDwg
    ''' <summary>
    ''' Held as a Short taken from ValueToReturn; it stays NoValue when the user cancels or
    ''' dismisses the error grid.
    ''' </summary>
    Friend Property ReturnValue As Short = ValueToReturn.NoValue

    Public Sub New(modelUid As Long, dwgUid As Long)

        ' This call is required by the designer.
        InitializeComponent()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")

        ' Add any initialization after the InitializeComponent() call.

        Me.DataContext = vModel
        vModel.ModelUid = modelUid
        vModel.DwgUid = dwgUid

        ' Subscribed in the constructor, before Loaded fires, so the completion of the Load run
        ' started there is received.
        AddHandler vModel.MyBackgroundProcessor.BackgroundWorker_Completed, AddressOf OnBackgroundWorkerCompleted

    End Sub

    Private Sub OnBackgroundWorkerCompleted(sender As Object, e As EventArgs)

        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Hidden first on every completion, whichever process finished.
        HideProgressGrid()
        Select Case vModel.CurrentBackgroundProcess
            Case ReplaceDwg.BackgroundProcessType.Load
                If vModel.CannotReplace Then
                    ShowGridOutOfSync()
                Else
                    ShowGridReplaceDwg()
                End If
                ' Raised so the result grid is in front; btnReplace_Click lowers it while
                ' processing runs.
                Topmost = True

            Case ReplaceDwg.BackgroundProcessType.Process
                If Not vModel.ProcessOk Then
                    ShowErrorGrid()
                    Topmost = True
                Else

                    ReturnValue = ValueToReturn.ReplaceDwg
                    Close()

                End If
        End Select
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")

    End Sub

    Private Sub ReplaceDwgDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        vModel.StartABackgroundProcess(ReplaceDwg.BackgroundProcessType.Load)
    End Sub

    Private Sub ShowGridReplaceDwg()
        gridRepaceDwg.IsEnabled = True
        gridRepaceDwg.Visibility = Visibility.Visible
        ' Assigning 1 and 0 converts to True and False; IsDefault lets Enter press replace and
        ' IsCancel lets Esc press cancel.
        btnReplace.IsDefault = 1
        btnCancel1.IsCancel = 1
    End Sub
    Private Sub HideGridReplaceDwg()
        btnReplace.IsDefault = 0
        btnCancel1.IsCancel = 0
        gridRepaceDwg.IsEnabled = False
        gridRepaceDwg.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowGridOutOfSync()
        gridOutOfSync.IsEnabled = True
        gridOutOfSync.Visibility = Visibility.Visible
        btnContinue3.IsDefault = 1
        btnCancel3.IsCancel = 1
    End Sub
    Private Sub HideGridOutOfSync()
        btnContinue3.IsDefault = 0
        btnCancel3.IsCancel = 0
        gridOutOfSync.IsEnabled = False
        gridOutOfSync.Visibility = Visibility.Collapsed
    End Sub
    Private Sub ShowProgressGrid()
        gridLoad.IsEnabled = True
        gridLoad.Visibility = Visibility.Visible
    End Sub
    Private Sub HideProgressGrid()
        gridLoad.IsEnabled = False
        gridLoad.Visibility = Visibility.Collapsed
    End Sub
    Private Sub ShowErrorGrid()
        gridError.IsEnabled = True
        gridError.Visibility = Visibility.Visible
        ' Both flags on the single OK button make Enter and Esc each close the dialog with
        ' ReturnValue still NoValue.
        btnOkError.IsDefault = 1
        btnOkError.IsCancel = 1
    End Sub

    Private Sub btnCancel1_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel1.Click
        Close()
    End Sub
    Private Sub btnCancel3_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel3.Click
        Close()
    End Sub

    ''' <summary>
    ''' Either continue button reports that the existing drawing is kept.
    ''' </summary>
    Private Sub btnContinue1_Click(sender As Object, e As RoutedEventArgs) Handles btnContinue1.Click
        ReturnValue = ValueToReturn.KeepDwg
        Close()
    End Sub

    Private Sub btnContinue3_Click(sender As Object, e As RoutedEventArgs) Handles btnContinue3.Click
        ReturnValue = ValueToReturn.KeepDwg
        Close()
    End Sub

    Private Sub btnReplace_Click(sender As Object, e As RoutedEventArgs) Handles btnReplace.Click

        ' When the view model needs no work, the replacement is reported at once without a Process
        ' run; otherwise the replace grid gives up its Enter/Esc buttons before the progress grid
        ' shows, and the outcome arrives through OnBackgroundWorkerCompleted.
        If vModel.NeedsProcessing Then
            HideGridReplaceDwg()
            ShowProgressGrid()
            Topmost = False
            vModel.StartABackgroundProcess(ReplaceDwg.BackgroundProcessType.Process)
        Else
            ReturnValue = ValueToReturn.ReplaceDwg
            Close()
        End If


    End Sub

    Private Sub btnOkError_Click(sender As Object, e As RoutedEventArgs) Handles btnOkError.Click
        Close()
    End Sub


End Class
