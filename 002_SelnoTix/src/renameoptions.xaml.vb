''' <summary>
''' Dialog for choosing how a rename applies. OK maps the radio buttons to OptionSetting (0 file
''' only, 1 file and config, 2 config only) and closes, and the caller reads the results afterwards.
''' Loaded restores the window position, reveals the config-only choice when allowed and sets
''' ILoaded. Closed saves the position.
''' </summary>
Public Class RenameOptions

    ''' <summary>
    ''' Stays -1 when the dialog is closed without OK.
    ''' </summary>
    Public Property OptionSetting As Integer = -1
    Public Property UpdateAllConfigIds As Boolean = False

    Private Property ILoaded As Boolean = False

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        If rdoFileOnly.IsChecked = True Then
            OptionSetting = 0
            ' The update-all option is recorded only when file-only is chosen.
            If checkRenameUpdateAllConfigIds.IsChecked Then
                UpdateAllConfigIds = True
            End If
        ElseIf rdoConfigOnly.IsChecked = True Then
            OptionSetting = 2
        Else
            ' Covers file-and-config, and also the case where no radio button is checked.
            OptionSetting = 1
        End If
        Close()
    End Sub

    Private Sub rdoConfigOnly_Checked(sender As Object, e As RoutedEventArgs) Handles rdoConfigOnly.Checked
        ' The handlers do nothing until Loaded sets ILoaded, so checked states set during
        ' initialization leave the checkbox untouched.
        If ILoaded Then
            checkRenameUpdateAllConfigIds.IsEnabled = False
            checkRenameUpdateAllConfigIds.IsChecked = False
        End If
    End Sub

    Private Sub rdoFileAndConfig_Checked(sender As Object, e As RoutedEventArgs) Handles rdoFileAndConfig.Checked
        If ILoaded Then
            checkRenameUpdateAllConfigIds.IsEnabled = False
            checkRenameUpdateAllConfigIds.IsChecked = False
        End If
    End Sub

    Private Sub rdoFileOnly_Checked(sender As Object, e As RoutedEventArgs) Handles rdoFileOnly.Checked
        If ILoaded Then
            checkRenameUpdateAllConfigIds.IsEnabled = True
        End If
    End Sub

    Private Sub RenameOptions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SharedCode.WinPositions.LoadWindowPosition(Me)
        If Application.RenameOnlyConfigAllowed() Then
            rdoConfigOnly.Visibility = Windows.Visibility.Visible
        End If
        ILoaded = True
    End Sub

    Private Sub RenameOptions_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        SharedCode.WinPositions.SaveWindowPosition(Me)
    End Sub
End Class
