' Code-behind for the global auto-numbering options view. Its two public grid button handlers
' re-raise the click as the RemoveSelectedFormat or ShowAdvancedFilter event, so the hosting
' document does the actual work. The root-folder button edits the GlobalOptions held by the view's
' DC_Options data context. The drawing suffix separator box strips out characters as they are
' typed.
Imports System.Windows.Controls
Imports SharedCode

Partial Friend Class AutoNumberGlobalOptions
    Public Event RemoveSelectedFormat As System.Windows.RoutedEventHandler

    Private Sub OnRemoveSelectedFormat(ByVal e As System.Windows.RoutedEventArgs)
        ' Exceptions from host handlers are caught and reported, so a grid button click never fails.
        Try
            RaiseEvent RemoveSelectedFormat(Me, e)
        Catch ex As Exception
            Log.WriteError(ex, "Unable to run the grid button's handler", Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
            System.Windows.MessageBox.Show(ex.Message)
        End Try

    End Sub

    Public Event ShowAdvancedFilter As System.Windows.RoutedEventHandler
    ''' <summary>
    ''' Same guard as OnRemoveSelectedFormat: a failing host handler is logged and shown in a
    ''' message box instead of escaping the click.
    ''' </summary>
    Private Sub OnShowAdvancedFilter(ByVal e As System.Windows.RoutedEventArgs)
        Try
            RaiseEvent ShowAdvancedFilter(Me, e)
        Catch ex As Exception
            Log.WriteError(ex, "Unable to run the grid button's handler", Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
            System.Windows.MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub BtnShowAdvancedFilter(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'When data grid button is clicked show advance filter event is raised on host document
        OnShowAdvancedFilter(e)
    End Sub

    Public Sub RemoveThisFormatFilter(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'When data grid button is clicked remove filter event is raised on host document
        OnRemoveSelectedFormat(e)
    End Sub

    Private Sub btnRootFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' DataContext must already be a DC_Options, or DirectCast throws here.
        Dim dc = DirectCast(Me.DataContext, DC_Options)

        ' The current default root folder is passed in as the dialog's starting point.
        Dim folder = MyMwPdmApi.SelectAFolder(dc.GlobalOptions.DefaultRootFolder, "Select the default root folder")
        ' An empty result is taken as a cancelled dialog, so the existing folder is kept.
        If folder <> "" Then
            dc.GlobalOptions.DefaultRootFolder = folder
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub txtDrawingSuffixSeparator_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDrawingSuffixSeparator.TextChanged
        ' Path and wildcard characters are removed, so "a/b" becomes "ab". The cleaned text then
        ' equals the box's text, so a second TextChanged pass has nothing left to remove.
        txtDrawingSuffixSeparator.Text = GeneralLibrary.RemoveCharactersInString(txtDrawingSuffixSeparator.Text, {"|", "\", "/", ":", "*", "?", "<", ">"})
    End Sub
End Class
