' Lets the user choose logging levels and a log retention period, and applies them to the shared
' Log object. On load the window restores its position, fills the controls from Log's current
' state, and then sets ILoaded so that later checkbox and selection changes enable Apply and OK.
' SaveSettings pushes the choices to Log, saves them, runs RemoveOldLogs and disables both buttons
' until the next change. Closing the window saves its position whichever button was used.
Imports System
Imports System.Windows
Imports SharedCode

Public Class LoggerOptions
    ''' <summary>
    ''' This is true only after the first Loaded pass, so the change handlers ignore events raised
    ''' while the controls are being filled in.
    ''' </summary>
    Private Property ILoaded As Boolean = False

    Private Sub LoggerOptions_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' WPF can raise Loaded more than once, so setup runs only the first time.
        If Not ILoaded Then
            Call SharedCode.WinPositions.LoadWindowPosition(Me) ' Pick up the last location/size
            LoadOptions()

            ' This is set after LoadOptions so that its programmatic IsChecked and SelectedItem
            ' changes do not enable Apply.
            ILoaded = True
            ' Toggling Topmost on and off brings the window to the front without leaving it pinned
            ' on top.
            Me.Topmost = True
            Me.Topmost = False
            Me.Focus()
        End If
    End Sub

    Private Sub LoadOptions()
        ' Debug implies info, so both boxes are ticked; trace can be chosen only while info is
        ' ticked.
        If Log.IsDebugEnabled Then
            checkInfo.IsChecked = True
            checkTrace.IsChecked = True
            checkTrace.IsEnabled = True
        ElseIf Log.IsInfoEnabled Then
            checkInfo.IsChecked = True
            checkTrace.IsChecked = False
            checkTrace.IsEnabled = True
        Else
            checkInfo.IsChecked = False
            checkTrace.IsChecked = False
            checkTrace.IsEnabled = False
        End If

        intDays.Items.Add(1)
        intDays.Items.Add(2)
        intDays.Items.Add(3)
        intDays.Items.Add(4)
        intDays.Items.Add(5)
        intDays.Items.Add(6)
        intDays.Items.Add(7)
        intDays.Items.Add(14)
        intDays.Items.Add(21)
        intDays.Items.Add(30)
        ' A stored value that is not in the list, such as 10, falls back to 7 days.
        If intDays.Items.Contains(Log.LogDays) Then
            intDays.SelectedItem = Log.LogDays
        Else
            intDays.SelectedItem = 7
        End If
    End Sub

    Private Sub SaveSettings()
        ' An enabled Apply button marks unsaved changes; when there are none, nothing is written.
        If btnApply.IsEnabled Then
            ' If trace is ticked, both levels are turned on. If info is unticked, both are turned
            ' off. Otherwise only info and warning are on.
            If checkTrace.IsChecked = True Then
                Call Log.EnableInfoAndWarningLogging()
                Call Log.EnableDebugAndTraceLogging()
            ElseIf checkInfo.IsChecked = False Then
                Call Log.DisableInfoAndWarningLogging()
                Call Log.DisableDebugAndTraceLogging()
            Else
                Call Log.EnableInfoAndWarningLogging()
                Call Log.DisableDebugAndTraceLogging()
            End If

            Call Log.SetLogDays(CInt(intDays.SelectedItem))

            ' Options are saved after both the levels and the days are set on Log, and
            ' RemoveOldLogs runs only once the new day count is in place.
            Call Log.SaveLogOptionsToFile()
            Call Log.RemoveOldLogs()

            btnOk.IsEnabled = False
            btnApply.IsEnabled = False
        End If
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnApply.Click
        Call SaveSettings()
        btnApply.IsEnabled = False
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' OK with no pending changes just closes the window.
        If btnApply.IsEnabled Then
            Call SaveSettings()
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub EnableApply()
        btnApply.IsEnabled = True
        btnOk.IsEnabled = True
    End Sub

    Private Sub checkInfo_Checked(sender As Object, e As RoutedEventArgs) Handles checkInfo.Checked
        If ILoaded Then
            checkTrace.IsEnabled = True
            Call EnableApply()
        End If
    End Sub

    Private Sub checkInfo_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkInfo.Unchecked
        ' Unticking info also clears and locks trace, which keeps the rule that trace needs info.
        If ILoaded Then
            checkTrace.IsChecked = False
            checkTrace.IsEnabled = False
            Call EnableApply()
        End If
    End Sub

    Private Sub checkTrace_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkTrace.Unchecked
        If ILoaded Then
            Call EnableApply()
        End If
    End Sub

    Private Sub checkTrace_Checked(sender As Object, e As RoutedEventArgs) Handles checkTrace.Checked
        If ILoaded Then
            Call EnableApply()
        End If
    End Sub

    Private Sub LoggerOptions_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Call SharedCode.WinPositions.SaveWindowPosition(Me)
    End Sub

    Private Sub intDays_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles intDays.SelectionChanged
        If ILoaded Then
            Call EnableApply()
        End If
    End Sub

End Class
