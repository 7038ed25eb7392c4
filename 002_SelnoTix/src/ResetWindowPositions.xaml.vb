' Presents three window-position options: reset all positions, save the current positions to a
' .WinPos file, or load them from one. The actual work is passed to SharedCode.WinPositions. Every
' radio-button and text-box change runs one validation routine, which enables OK only when the
' chosen option has a usable path. On OK, success closes the window; failure swaps the main grid
' for a message grid whose single button closes the dialog. The ILoaded flag stops validation
' until the Loaded event has run.
Imports Microsoft.Win32



Friend Class ResetWindowPositions
    ''' <summary>
    ''' Checked and TextChanged events can fire while the XAML is still being built, so this stays
    ''' False until Loaded and validation ignores those early events.
    ''' </summary>
    Private Property ILoaded As Boolean = False


    Private Sub ResetWindowPositions_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        '-- this forces the window to the top of its parent's Z-Order
        Me.Topmost = True
        ' Clearing it straight away leaves the window in front without keeping it above other
        ' windows afterwards.
        Me.Topmost = False
        ILoaded = True
    End Sub

    ''' <summary>
    ''' Decides btnOK.IsEnabled from the selected option. Reset needs no path and stays valid. Load
    ''' needs an existing file. Save needs both a directory part and a file-name part, with no
    ''' invalid characters in either. For example, "C:\pos\a.WinPos" splits into "C:\pos" and
    ''' "a.WinPos" and passes, while a bare "a.WinPos" has an empty directory and disables OK.
    ''' </summary>
    Private Sub PossiblyEnableApplyButton()

        If Not ILoaded Then
            Exit Sub
        End If


        ' Starting True means the reset option, which reaches neither branch below, always enables
        ' OK.
        Dim IsValid As Boolean = True

        If rdoLoad.IsChecked Then
            '-- check to make sure source file was selected
            If String.IsNullOrEmpty(txtLoad.Text) Or String.IsNullOrWhiteSpace(txtLoad.Text) Then
                IsValid = False
            Else
                '-- verify file exists
                If Not System.IO.File.Exists(txtLoad.Text) Then
                    IsValid = False
                End If
            End If

        ElseIf rdoSave.IsChecked Then
            '-- check to make sure destination file was entered
            If String.IsNullOrEmpty(txtSave.Text) Or String.IsNullOrWhiteSpace(txtSave.Text) Then
                IsValid = False
            Else
                '-- verify destination path is valid
                Dim _destDir As String = ""

                ' GetDirectoryName can throw on a malformed path, so any exception is treated as
                ' an empty directory and the path is rejected.
                Try
                    _destDir = System.IO.Path.GetDirectoryName(txtSave.Text)
                Catch ex As Exception
                    _destDir = ""
                End Try
                ' VB's string "=" treats Nothing as equal to "", so a root such as "C:\", for
                ' which GetDirectoryName returns Nothing, is rejected here as well.
                If _destDir = "" Then
                    IsValid = False
                Else
                    Dim _destFile As String = ""

                    Try
                        _destFile = System.IO.Path.GetFileName(txtSave.Text)
                    Catch ex As Exception
                        _destFile = ""
                    End Try
                    ' Intersect treats each string as a sequence of characters, so any single
                    ' invalid character in the name or the directory disables OK.
                    If _destFile = "" Then
                        IsValid = False
                    ElseIf _destFile.Intersect(System.IO.Path.GetInvalidFileNameChars()).Any Or _
                        _destDir.Intersect(System.IO.Path.GetInvalidPathChars()).Any Then
                        IsValid = False
                    End If
                End If

            End If
        End If

        If IsValid Then
            btnOK.IsEnabled = True
        Else
            btnOK.IsEnabled = False
        End If

    End Sub


    ''' <summary>
    ''' All five change handlers rerun the validation, so the button state follows both the chosen
    ''' option and the typed or picked path.
    ''' </summary>
    Private Sub rdoReset_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
                                    Handles rdoReset.Checked
        PossiblyEnableApplyButton()
    End Sub

    Private Sub rdoSave_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
                                    Handles rdoSave.Checked
        PossiblyEnableApplyButton()
    End Sub

    Private Sub rdoLoad_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
                                    Handles rdoLoad.Checked
        PossiblyEnableApplyButton()
    End Sub


    Private Sub txtLoad_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) _
                                    Handles txtLoad.TextChanged
        PossiblyEnableApplyButton()
    End Sub

    Private Sub txtSave_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) _
                                    Handles txtSave.TextChanged
        PossiblyEnableApplyButton()
    End Sub


    ''' <summary>
    ''' Writing the chosen name into txtSave raises TextChanged and revalidates. If the dialog is
    ''' cancelled, the box keeps its old text.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSave.Click

        Dim _dlg As New Microsoft.Win32.SaveFileDialog
        With _dlg
            .AddExtension = True
            .DefaultExt = ".WinPos"
            .Filter = "Window Position File (*.WinPos)|*.WinPos"
            .Title = "Save Current Window Positions to File"

            '-- initially point to the user's configuration dir
            .InitialDirectory = SharedCode.MyMwPdmApi.MyUserFolder
        End With

        If _dlg.ShowDialog Then
            txtSave.Text = _dlg.FileName
        End If

    End Sub

    ''' <summary>
    ''' Same pattern as the save picker, but it fills txtLoad, whose validation also checks that the
    ''' file exists.
    ''' </summary>
    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLoad.Click

        Dim _dlg As New Microsoft.Win32.OpenFileDialog
        With _dlg
            .Filter = "Window Position File (*.WinPos)|*.WinPos"
            .Title = "Select Window Positions File"

            '-- initially point to the user's configuration dir
            .InitialDirectory = SharedCode.MyMwPdmApi.MyUserFolder
        End With

        If _dlg.ShowDialog Then
            txtLoad.Text = _dlg.FileName
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each WinPositions call reports success as a Boolean. Because _success starts True, if no
    ''' option is checked the dialog just closes.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        Dim _success As Boolean = True
        Dim _msg As String = ""

        If rdoReset.IsChecked Then
            _success = SharedCode.WinPositions.ResetAllWindowsPositions()
            If Not _success Then
                _msg = "Unable to reset Windows Positions.  " & _
                                        "Please see the log file for more information."
            End If
        ElseIf rdoSave.IsChecked Then
            _success = SharedCode.WinPositions.SaveCurrentWindowsPositions(txtSave.Text)
            If Not _success Then
                _msg = "Unable to save Windows Positions.  " & _
                                        "Please see the log file for more information."
            End If
        ElseIf rdoLoad.IsChecked Then
            _success = SharedCode.WinPositions.LoadCurrentWindowsPositions(txtLoad.Text)
            If Not _success Then
                _msg = "Unable to load Windows Positions.  " & _
                                        "Please see the log file for more information."
            End If
        End If

        ' On failure the window stays open, so the user sees which operation failed before
        ' dismissing it.
        If _success Then
            Me.Close()
        Else

            '-- something went wrong - let's display the operation status

            HideMainGrid()
            ShowMsgGrid(_msg)

        End If

    End Sub

    '*******************************************************************

#Region "Process Complete Stuff"

    ''' <summary>
    ''' Dropping IsDefault and IsCancel from the hidden buttons lets Enter and Escape reach the
    ''' message grid's button instead. ShowMsgGrid is expected to follow.
    ''' </summary>
    Private Sub HideMainGrid()

        btnOK.IsDefault = False
        btnCancel.IsCancel = False

        gridMain.IsEnabled = False
        gridMain.Visibility = Windows.Visibility.Collapsed

    End Sub

    Private Sub ShowMsgGrid(ByVal msg As String)

        txtMsg.Text = msg
        gridMsg.IsEnabled = True
        gridMsg.Visibility = Windows.Visibility.Visible

        ' Setting both flags makes Enter and Escape each close the dialog through btnOkMsg_Click.
        btnOkMsg.IsDefault = True
        btnOkMsg.IsCancel = True

    End Sub

    Private Sub btnOkMsg_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOkMsg.Click
        Me.Close()
    End Sub

#End Region


End Class
