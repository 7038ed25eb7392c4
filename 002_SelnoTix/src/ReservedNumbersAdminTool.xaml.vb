' Admin window for reserved numbers that binds to a ReservedNumbersAdminVM and shows an in-window
' confirmation overlay before deleting. The view model's DeleteClicked event opens the overlay; OK
' deletes and then hides it, Cancel only hides it.
Imports System.Windows

Public Class ReservedNumbersAdminTool

    Public Property ViewModel As ReservedNumbersAdminVM

    Public Sub New()
        InitializeComponent()
        ViewModel = New ReservedNumbersAdminVM
        AddHandler ViewModel.DeleteClicked, AddressOf DeleteClicked
        ViewModel.Load()
        Me.DataContext = ViewModel
    End Sub

    Sub DeleteClicked(sender As Object, e As EventArgs)
        ShowConfirmationDialog()
    End Sub

    Private Sub ShowConfirmationDialog()
        ' The main grid is disabled and dimmed to half opacity so only the overlay takes input;
        ' HideConfirmationDialog reverses each of these steps.
        gridMain.IsEnabled = False
        gridMain.Opacity = 0.5
        gridConfirm.IsEnabled = True
        gridConfirm.Visibility = Visibility.Visible
        btnOkConfirm.IsDefault = 1
        btnCancelConfirm.IsCancel = 1
    End Sub

    Private Sub HideConfirmationDialog()
        btnOkConfirm.IsDefault = 0
        btnCancelConfirm.IsCancel = 0
        gridConfirm.IsEnabled = False
        gridConfirm.Visibility = Visibility.Collapsed
        gridMain.IsEnabled = True
        gridMain.Opacity = 1
    End Sub

    Private Sub btnOkConfirm_Click(sender As Object, e As RoutedEventArgs) Handles btnOkConfirm.Click
        ViewModel.DeleteReservedNumbers()
        HideConfirmationDialog()
    End Sub

    Private Sub btnCancelConfirm_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelConfirm.Click
        HideConfirmationDialog()
    End Sub
End Class
