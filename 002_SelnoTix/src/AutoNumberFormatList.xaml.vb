Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports SelnoTix.SharedCode

''' <summary>
''' Lists binders with their formats. It lets the user pick a format, save it to the binders, or
''' reserve numbers in it.
''' </summary>
Class AutoNumberFormatList

    Friend Property vModel As New DC_FormatList

    ''' <summary>
    ''' Stays 0 unless a format is selected when Select or a double-click closes the window.
    ''' </summary>
    Friend Property SelectedFormatUid As Long = 0

    Public Sub New()
        'Initialize
        InitializeComponent()

        'Release mode stops.
        Log.WriteDebug("AutoNumberFormatList: Initializing")
        ' Logs only whether the connection string is set, so its value never reaches the log.
        Log.WriteDebug("DBWCust: " & If(String.IsNullOrEmpty(MyMwPdmApi.DbwCustConnStr), "not set", "set"))

        'Load form properties.
        DataContext = vModel

        'Adds hander to set UI properties when background worker completes.
        AddHandler vModel.MyBackgroundProcessor.BackgroundWorker_Completed, AddressOf OnBackgroundWorkerCompleted

        Log.WriteDebug("AutoNumberFormatList: Initialized")
    End Sub

    ''' <summary>
    ''' Window position is restored before the background load starts. The main grid appears only
    ''' when that load completes.
    ''' </summary>
    Private Sub AutoNumberFormatList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        '-> OnCreate.  DB Operations only.
        'Load window position.
        SharedCode.WinPositions.LoadWindowPosition(Me)
        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        'Start load.
        vModel.StartBackgroundLoad()
    End Sub

    Private Sub treeMain_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles treeMain.SelectedItemChanged
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        '-> UI Operation Only.

        vModel.SelectedObject = e.NewValue

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
    End Sub

    Private Property SelectedItemFound As Boolean = False

    Private Sub SelectFirstFormat()

        '-> UI Operation Only.

        'This represents binders in the xaml.
        'Therefore, this is a view item.
        For Each v As TreeViewItem In treeMain.Items

            If SelectedItemFound Then
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' In view-only mode, Select is hidden and Cancel, relabelled Close, takes both Enter and Esc.
    ''' </summary>
    Private Sub OnBackgroundWorkerCompleted(sender As Object, e As EventArgs)
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)


        'Restricted wants only to view formats

        If vModel.JustVisible Then
            'Restricted wants only to view formats
            'Remove okay button.
            btnOK.IsEnabled = False
            btnOK.IsDefault = False
            btnOK.Visibility = Windows.Visibility.Hidden

            'make close button default button
            btnCancel.IsDefault = True
            'close button will now close the form
            btnCancel.IsCancel = True
            'change 'cancel' to 'close'
            btnCancel.Content = "Close"

        End If

        ' The loading overlay sits above the main grid by ZIndex, so it must be hidden for the
        ' tree to be usable.
        gridLoad.Visibility = Windows.Visibility.Hidden
        gridMain.Visibility = Windows.Visibility.Visible

        ' idiotic to have to do this myself.  why do ITT only fire for item source change,
        '  but not when item source list changes internally??????
        Dim ixBe As BindingExpression = treeMain.GetBindingExpression(TreeView.ItemsSourceProperty)
        ' This needs ItemsSource bound in XAML. Without a binding the expression is Nothing.
        ixBe.UpdateTarget()

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

    End Sub

    Private Sub AutoNumberFormatList_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        '-> UI Operation Only.

        SharedCode.WinPositions.SaveWindowPosition(Me)

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        '-> UI Operation Only.

        Me.Close()

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        '-> UI Operation Only.

        'A listbox item was selected.
        FormatSelected()

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
    End Sub

    Private Sub FormatSelected()
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        'save users selected format uid
        If Not IsNothing(vModel.SelectedFormat) Then
            ' With no format selected nothing is saved and the uid keeps its previous value.
            SelectedFormatUid = vModel.SelectedFormat.Id

            'write the users selection to binders in vault
            vModel.SaveSelectedFormat(checkOnlyUseSelectedFormat.IsChecked.Value)
        End If

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        'close this form and pass the format id back to the calling form
        Me.Close()
    End Sub

#Region "Reserve Numbers"


    Private Sub TreeViewItem_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        '-> UI Operations Only.

        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
        ' A single click selects the item: the name's button would keep it from the tree. The
        ' event passes the outer items first, so the clicked one ends selected.
        If e.ClickCount = 1 Then CType(sender, TreeViewItem).IsSelected = True
        ' Only format items react to a double-click, and only when MySaveType is nonzero. Binder
        ' headers are ignored.
        If e.ClickCount = 2 AndAlso (vModel.MySaveType <> 0 And vModel.SelectedObject.GetType = GetType(AutoNumberFormat)) Then
            'double click on a format
            FormatSelected()
        End If
        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
    End Sub


    ''' <summary>
    ''' The view is shown in gridContent, which is drawn above the faded main grid. Handlers added
    ''' here are removed in CloseReserveNumberDialogGrid.
    ''' </summary>
    Private Sub ShowReserveNumberDialog()
        If Not IsNothing(vModel.SelectedFormat) Then
            ' The list loads its formats by name only; the dialog needs the format's numbers.
            If Not vModel.SelectedFormat.Loaded Then UtilityMethods.LoadFormat(vModel.SelectedFormat, False)
            Dim oVM As New ReserveNumbersVM(vModel.SelectedFormat)
            Dim oView As New ReserveNumbersView
            oView.DataContext = oVM

            ' capture events from view model
            AddHandler oVM.OkClicked, AddressOf ReserveNumbersOkClicked
            AddHandler oVM.CancelClicked, AddressOf ReserveNumbersCancelClicked

            ' add view to the children
            gridContent.Children.Add(oView)
            gridContent.IsEnabled = True
            gridContent.Visibility = Windows.Visibility.Visible

            ' Makes Enter and Esc act on the dialog rather than the window's Select and Cancel.
            oView.btnOk.IsDefault = True
            oView.btnCancel.IsCancel = True

        End If
    End Sub

    ''' <summary>
    ''' The overlay closes and the main grid is restored before reserving, so a failure message
    ''' appears over a usable window. The Integer e is passed as is to ReserveNumbers.
    ''' </summary>
    Private Sub ReserveNumbersOkClicked(sender As Object, e As Integer)
        ' close the dialog
        CloseReserveNumberDialogGrid()

        ' no matter what results, show the main grid again
        ShowMainGrid()

        ' user pressed ok on the reservation form so try to reserve
        If UtilityMethods.ReserveNumbers(vModel.SelectedFormat, e) Then

            ' reserve succeded
            ' refresh the context variable _SelectedFormat.ReserveCount
            vModel.SelectedFormat.ReservedNumber.LoadMe()
        Else
            MessageBox.Show("Unable to reserve numbers.  Please see the log for more information.")
        End If
    End Sub

    Private Sub ReserveNumbersCancelClicked(sender As Object, e As EventArgs)
        ' close the dialog
        CloseReserveNumberDialogGrid()

        ' show the main grid again
        ShowMainGrid()
    End Sub
    Private Sub CloseReserveNumberDialogGrid()
        ' reset the main grid to enabled and fully defined.
        gridContent.IsEnabled = False
        gridContent.Visibility = Windows.Visibility.Hidden

        ' remove events from view model
        Dim oView As ReserveNumbersView = CType(gridContent.Children(0), ReserveNumbersView)
        Dim oVM As ReserveNumbersVM = CType(oView.DataContext, ReserveNumbersVM)
        RemoveHandler oVM.OkClicked, AddressOf ReserveNumbersOkClicked
        RemoveHandler oVM.CancelClicked, AddressOf ReserveNumbersCancelClicked

        ' Hands Enter and Esc back to the window's own buttons.
        oView.btnOk.IsDefault = False
        oView.btnCancel.IsCancel = False

        ' remove the closed view so the next dialog is the only child
        gridContent.Children.Remove(oView)

    End Sub

    Private Sub ShowMainGrid()
        gridMain.Visibility = Windows.Visibility.Visible
        gridMain.IsEnabled = True
        gridMain.Opacity = 1
    End Sub
    ''' <summary>
    ''' The grid stays visible behind the overlay but takes no input.
    ''' </summary>
    Private Sub FadeMainGrid()
        gridMain.Visibility = Windows.Visibility.Visible
        gridMain.IsEnabled = False
        gridMain.Opacity = 0.5
    End Sub
    Private Sub btnReserveNumbers_Click(sender As Object, e As RoutedEventArgs)
        FadeMainGrid()
        ShowReserveNumberDialog()
    End Sub


#End Region ' Reserve Numbers
End Class
