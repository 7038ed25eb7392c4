' Lets the user edit the program-wide options held in MyGlobalOpts from a child window of an
' Options window. It covers how drawings are saved and named, the drawing part-number source, the
' root folder, a chain of assembly duplication choices and an ordered list of format filters. On
' Loaded the controls are filled from MyGlobalOpts and ILoaded is set last, so the change handlers
' write back only for user changes. ResetAsmVisibility keeps the four assembly combos consistent,
' and InAsmReset shields it from the SelectionChanged events it raises itself. Filter rows are
' found through GetSelectedFormatFilter and GetFormatFilterIndex, whose one-based position drives
' removal and reordering.
Imports System.ComponentModel
Imports System.Windows
Imports SelnoTix.Application
Imports SharedCode

Public Class GlobalOptions
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Stays False until GlobalOptions_Loaded has filled every control, so the Checked, TextChanged
    ''' and SelectionChanged events raised while loading don't write back to MyGlobalOpts or redo
    ''' the resets.
    ''' </summary>
    Private Property ILoaded As Boolean = False
    ''' <summary>
    ''' True only while ResetAsmVisibility runs; that method changes combo SelectedIndex values, and
    ''' the combo handlers check this flag so those changes don't start a nested reset.
    ''' </summary>
    Private Property InAsmReset As Boolean = False
    'This window is opened as a child window to the main options window
    'The constructor was called by an already-open options window
    Private Property MainOptionsWindow As Options = Nothing
    ''' <summary>
    ''' Binding works against MyGlobalOpts through DataContext, and the parent window is kept so a
    ''' selected filter can later be handed to its ShowAdvancedFilter.
    ''' </summary>
    Public Sub New(optWindow As Options)
        ' This call is required by the designer.
        InitializeComponent()
        MainOptionsWindow = optWindow
        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = MyGlobalOpts
    End Sub

    ''' <summary>
    ''' Radios are set one way only, from the options; DrawingPartNumberOption values other than 0,
    ''' 1 or 2 leave all three part-number radios unchecked.
    ''' </summary>
    Private Sub LoadRadiosFromOpts()
        If MyGlobalOpts.AlwaysShowFormatsWhenSavingADrawing Then
            radioAlwaysShowFormatsForDrawings.IsChecked = True
        Else
            radioAlwaysGetDrawingFromComponent.IsChecked = True
        End If
        If MyGlobalOpts.AddSuffixToFirstDrawing Then
            radioDrawingAddSuffixToFirst.IsChecked = True
        Else
            radioDrawingAddSuffixToSecond.IsChecked = True
        End If
        Select Case MyGlobalOpts.DrawingPartNumberOption
            Case 0
                radioDrawingPnFromID.IsChecked = True
            Case 1
                radioDrawingPnFromFN.IsChecked = True
            Case 2
                radioDrawingPnFromPrompt.IsChecked = True
        End Select
    End Sub
    ''' <summary>
    ''' When formats are always shown, the with-component settings don't apply, so that grid is
    ''' disabled; Hidden keeps the examples' layout space instead of collapsing it.
    ''' </summary>
    Private Sub ResetDrawingGridDisabledEnabled()
        If MyGlobalOpts.AlwaysShowFormatsWhenSavingADrawing Then
            gridDrawingWithComponent.IsEnabled = False
            gridDrawingExamples.Visibility = Visibility.Hidden
        Else
            gridDrawingWithComponent.IsEnabled = True
            gridDrawingExamples.Visibility = Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Builds two sample file names from IdOfLastPart, reading the separator from MyGlobalOpts
    ''' rather than from the text box. With separator "_", suffix-on-first gives ID_01 and ID_02
    ''' (each followed by DrawingExt), while suffix-on-second gives a bare ID and then ID_01.
    ''' </summary>
    Private Sub ResetDrawingNameExamples()
        If MyGlobalOpts.AddSuffixToFirstDrawing Then
            lblFirstDraw.Text = IdOfLastPart & MyGlobalOpts.DrawingSuffixSeparator & "01" & DrawingExt
            lblSecondDraw.Text = IdOfLastPart & MyGlobalOpts.DrawingSuffixSeparator & "02" & DrawingExt
        Else
            lblFirstDraw.Text = IdOfLastPart & DrawingExt
            lblSecondDraw.Text = IdOfLastPart & MyGlobalOpts.DrawingSuffixSeparator & "01" & DrawingExt
        End If
    End Sub

    ''' <summary>
    ''' Order matters: the radios are loaded before the grid and example text that depend on the
    ''' same options, and the combos are loaded before ResetAsmVisibility reads their indexes.
    ''' ILoaded is set last because the reset's write-back and every user handler are gated on it.
    ''' </summary>
    Private Sub GlobalOptions_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        LoadRadiosFromOpts()
        ResetDrawingGridDisabledEnabled()
        ResetDrawingNameExamples()
        LoadAsmDupOptions()
        ResetAsmVisibility()
        ILoaded = True
    End Sub

    ''' <summary>
    ''' Each stored value is used as a combo index, Prompt, Original, Current, Categories for 0 to
    ''' 3. A negative value is skipped, leaving that combo at whatever selection it already has.
    ''' </summary>
    Private Sub LoadAsmDupOptions()
        If CInt(MyGlobalOpts.AsmDupDefaultOption) >= 0 Then
            comboAsmDefault.SelectedIndex = CInt(MyGlobalOpts.AsmDupDefaultOption)
        End If
        If CInt(MyGlobalOpts.AsmDupOpt1) >= 0 Then
            comboAsmOpt1.SelectedIndex = CInt(MyGlobalOpts.AsmDupOpt1)
        End If
        If CInt(MyGlobalOpts.AsmDupOpt2) >= 0 Then
            comboAsmOpt2.SelectedIndex = CInt(MyGlobalOpts.AsmDupOpt2)
        End If
        If CInt(MyGlobalOpts.AsmDupOpt3) >= 0 Then
            comboAsmOpt3.SelectedIndex = CInt(MyGlobalOpts.AsmDupOpt3)
        End If
    End Sub

    ''' <summary>
    ''' Only Checked is handled: checking one radio of a group unchecks the other, so each pair of
    ''' handlers covers both states.
    ''' </summary>
    Private Sub radioAlwaysShowFormatsForDrawings_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles radioAlwaysShowFormatsForDrawings.Checked
        If ILoaded Then MyGlobalOpts.AlwaysShowFormatsWhenSavingADrawing = True : ResetDrawingGridDisabledEnabled()
    End Sub
    Private Sub radioAlwaysGetDrawingFromComponent_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles radioAlwaysGetDrawingFromComponent.Checked
        If ILoaded Then MyGlobalOpts.AlwaysShowFormatsWhenSavingADrawing = False : ResetDrawingGridDisabledEnabled()
    End Sub
    Private Sub radioDrawingAddSuffixToFirst_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles radioDrawingAddSuffixToFirst.Checked
        If ILoaded Then MyGlobalOpts.AddSuffixToFirstDrawing = True : ResetDrawingNameExamples()
    End Sub
    Private Sub radioDrawingAddSuffixToSecond_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles radioDrawingAddSuffixToSecond.Checked
        If ILoaded Then MyGlobalOpts.AddSuffixToFirstDrawing = False : ResetDrawingNameExamples()
    End Sub
    ''' <summary>
    ''' Only refreshes the examples; the new separator shows once
    ''' MyGlobalOpts.DrawingSuffixSeparator holds it.
    ''' </summary>
    Private Sub txtDrawingSuffixSeparator_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtDrawingSuffixSeparator.TextChanged
        If ILoaded Then ResetDrawingNameExamples()
    End Sub

    ''' <summary>
    ''' Gives visual feedback only, a red border for an empty or nonexistent path; nothing is stored
    ''' or blocked here.
    ''' </summary>
    Private Sub txtRootFolder_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtRootFolder.TextChanged
        If ILoaded Then
            Dim RootFolder As String = txtRootFolder.Text
            If RootFolder = "" Or Not My.Computer.FileSystem.DirectoryExists(RootFolder) Then
                txtRootFolder.BorderBrush = Windows.Media.Brushes.Red
            Else
                txtRootFolder.BorderBrush = Windows.Media.Brushes.LightGray
            End If
        End If
    End Sub

    Private Sub btnRootFolder_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnRootFolder.Click
        ' An empty result means no folder was chosen and the option is left unchanged; otherwise a
        ' trailing backslash is appended so the stored root always ends in one.
        Dim SelectedFolder As String = MyMwPdmApi.SelectAFolder(MyGlobalOpts.DefaultRootFolder, "Select the base path")
        If SelectedFolder <> "" Then
            If Right$(SelectedFolder, 1) <> "\" Then SelectedFolder &= "\"
            MyGlobalOpts.DefaultRootFolder = SelectedFolder
        End If
    End Sub
    Private Sub radioDrawingPnFromID_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles radioDrawingPnFromID.Checked
        If ILoaded Then MyGlobalOpts.DrawingPartNumberOption = GlobalOpts.eDrawingPartNumberOption.FromID
    End Sub
    Private Sub radioDrawingPnFromFN_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles radioDrawingPnFromFN.Checked
        If ILoaded Then MyGlobalOpts.DrawingPartNumberOption = GlobalOpts.eDrawingPartNumberOption.FromFileName
    End Sub
    Private Sub radioDrawingPnFromPrompt_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles radioDrawingPnFromPrompt.Checked
        If ILoaded Then MyGlobalOpts.DrawingPartNumberOption = GlobalOpts.eDrawingPartNumberOption.FromPrompt
    End Sub
    '
    ''' <summary>
    ''' Sets the asm dup options combo boxes and the asm duplication default enum
    ''' </summary>
    Private Sub ResetAsmVisibility()
        'Reset the visibilities to Visible, the set false as needed
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Raised before any SelectedIndex is changed below, so the combo handlers ignore the
        ' changes this method makes.
        InAsmReset = True
        cbiAsmOpt1Prompt.Visibility = Visibility.Visible
        cbiAsmOpt1Orig.Visibility = Visibility.Visible
        cbiAsmOpt1Current.Visibility = Visibility.Visible
        cbiAsmOpt1Cats.Visibility = Visibility.Visible

        cbiAsmOpt2Prompt.Visibility = Visibility.Visible
        cbiAsmOpt2Orig.Visibility = Visibility.Visible
        cbiAsmOpt2Current.Visibility = Visibility.Visible
        cbiAsmOpt2Cats.Visibility = Visibility.Visible

        cbiAsmOpt3Prompt.Visibility = Visibility.Visible
        cbiAsmOpt3Orig.Visibility = Visibility.Visible
        cbiAsmOpt3Current.Visibility = Visibility.Visible
        cbiAsmOpt3Cats.Visibility = Visibility.Visible

        stackAsmOpt1.Visibility = Visibility.Visible
        stackAsmOpt2.Visibility = Visibility.Visible
        stackAsmOpt3.Visibility = Visibility.Visible

        ' Each -1 stays in place for a level the cascade never reaches. KeepGoing turns False as
        ' soon as a level is Prompt, hiding every later level.
        Dim KeepGoing As Boolean = True
        Dim AsmDefault As Integer = -1
        Dim AsmOpt1 As Integer = -1
        Dim AsmOpt2 As Integer = -1
        Dim AsmOpt3 As Integer = -1

        ' A choice made at one level is removed from the later levels: their matching item is
        ' hidden, and a later combo already set to it is moved to another value. Example: default
        ' Original, opt1 Original, opt2 Current, opt3 Categories. The default step moves opt1 to
        ' Current; the opt1 step then moves opt2 to Prompt. The opt2 step hides opt3 and stops, so
        ' (1, 2, 0, -1) is stored.
        Select Case comboAsmDefault.SelectedIndex
            Case 0 'Prompt always
                stackAsmOpt1.Visibility = Visibility.Hidden
                stackAsmOpt2.Visibility = Visibility.Hidden
                stackAsmOpt3.Visibility = Visibility.Hidden
                KeepGoing = False
                AsmDefault = 0
            Case 1 'always to original
                ' Only under the default are clashes moved to Current, or to Original in the next
                ' case; every later clash falls back to Prompt (index 0).
                If comboAsmOpt1.SelectedIndex = 1 Then comboAsmOpt1.SelectedIndex = 2
                If comboAsmOpt2.SelectedIndex = 1 Then comboAsmOpt2.SelectedIndex = 2
                If comboAsmOpt3.SelectedIndex = 1 Then comboAsmOpt3.SelectedIndex = 2
                cbiAsmOpt1Orig.Visibility = Visibility.Hidden
                cbiAsmOpt2Orig.Visibility = Visibility.Hidden
                cbiAsmOpt3Orig.Visibility = Visibility.Hidden
                AsmDefault = 1
            Case 2 'always to current
                If comboAsmOpt1.SelectedIndex = 2 Then comboAsmOpt1.SelectedIndex = 1
                If comboAsmOpt2.SelectedIndex = 2 Then comboAsmOpt2.SelectedIndex = 1
                If comboAsmOpt3.SelectedIndex = 2 Then comboAsmOpt3.SelectedIndex = 1
                cbiAsmOpt1Current.Visibility = Visibility.Hidden
                cbiAsmOpt2Current.Visibility = Visibility.Hidden
                cbiAsmOpt3Current.Visibility = Visibility.Hidden
                AsmDefault = 2
            Case 3 'always to categories
                If comboAsmOpt1.SelectedIndex = 3 Then comboAsmOpt1.SelectedIndex = 0
                If comboAsmOpt2.SelectedIndex = 3 Then comboAsmOpt2.SelectedIndex = 0
                If comboAsmOpt3.SelectedIndex = 3 Then comboAsmOpt3.SelectedIndex = 0
                cbiAsmOpt1Cats.Visibility = Visibility.Hidden
                cbiAsmOpt2Cats.Visibility = Visibility.Hidden
                cbiAsmOpt3Cats.Visibility = Visibility.Hidden
                AsmDefault = 3
        End Select
        '
        If KeepGoing Then
            ' At this level a clash in opt2 or opt3 is reset to Prompt, which then ends the
            ' cascade when opt2 is reached.
            Select Case comboAsmOpt1.SelectedIndex
                Case 0 'Prompt always
                    stackAsmOpt2.Visibility = Visibility.Hidden
                    stackAsmOpt3.Visibility = Visibility.Hidden
                    KeepGoing = False
                    AsmOpt1 = 0
                Case 1 'always original
                    If comboAsmOpt2.SelectedIndex = 1 Then comboAsmOpt2.SelectedIndex = 0
                    If comboAsmOpt3.SelectedIndex = 1 Then comboAsmOpt3.SelectedIndex = 0
                    cbiAsmOpt2Orig.Visibility = Visibility.Hidden
                    cbiAsmOpt3Orig.Visibility = Visibility.Hidden
                    AsmOpt1 = 1
                Case 2 'always current
                    If comboAsmOpt2.SelectedIndex = 2 Then comboAsmOpt2.SelectedIndex = 0
                    If comboAsmOpt3.SelectedIndex = 2 Then comboAsmOpt3.SelectedIndex = 0
                    cbiAsmOpt2Current.Visibility = Visibility.Hidden
                    cbiAsmOpt3Current.Visibility = Visibility.Hidden
                    AsmOpt1 = 2
                Case 3 'always categories
                    If comboAsmOpt2.SelectedIndex = 3 Then comboAsmOpt2.SelectedIndex = 0
                    If comboAsmOpt3.SelectedIndex = 3 Then comboAsmOpt3.SelectedIndex = 0
                    cbiAsmOpt2Cats.Visibility = Visibility.Hidden
                    cbiAsmOpt3Cats.Visibility = Visibility.Hidden
                    AsmOpt1 = 3
            End Select
        End If
        '
        If KeepGoing Then
            Select Case comboAsmOpt2.SelectedIndex
                Case 0 'Prompt always
                    stackAsmOpt3.Visibility = Visibility.Hidden
                    KeepGoing = False
                    AsmOpt2 = 0
                Case 1 'always original
                    If comboAsmOpt3.SelectedIndex = 1 Then comboAsmOpt3.SelectedIndex = 0
                    cbiAsmOpt3Orig.Visibility = Visibility.Hidden
                    ' AsmOpt3 is read from comboAsmOpt3 once a clash with the secondary action is
                    ' reset, and stays -1 when the secondary action is Prompt.
                    AsmOpt2 = 1 : AsmOpt3 = comboAsmOpt3.SelectedIndex
                Case 2 'always current
                    If comboAsmOpt3.SelectedIndex = 2 Then comboAsmOpt3.SelectedIndex = 0
                    cbiAsmOpt3Current.Visibility = Visibility.Hidden
                    AsmOpt2 = 2 : AsmOpt3 = comboAsmOpt3.SelectedIndex
                Case 3 'always categories
                    If comboAsmOpt3.SelectedIndex = 3 Then comboAsmOpt3.SelectedIndex = 0
                    cbiAsmOpt3Cats.Visibility = Visibility.Hidden
                    AsmOpt2 = 3 : AsmOpt3 = comboAsmOpt3.SelectedIndex
            End Select
        End If
        '
        If ILoaded Then MyGlobalOpts.SetAsmDupOptions(AsmDefault, AsmOpt1, AsmOpt2, AsmOpt3)
        InAsmReset = False
        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub comboAsmDefault_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles comboAsmDefault.SelectionChanged
        ' One handler shape serves all four combos: any user change reruns the whole cascade from
        ' the default downward.
        If ILoaded And Not InAsmReset Then ResetAsmVisibility()
    End Sub

    Private Sub comboAsmOpt1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles comboAsmOpt1.SelectionChanged
        If ILoaded And Not InAsmReset Then ResetAsmVisibility()
    End Sub

    Private Sub comboAsmOpt2_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles comboAsmOpt2.SelectionChanged
        If ILoaded And Not InAsmReset Then ResetAsmVisibility()
    End Sub

    Private Sub comboAsmOpt3_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles comboAsmOpt3.SelectionChanged
        If ILoaded And Not InAsmReset Then ResetAsmVisibility()
    End Sub

    Private Sub btnAddFormatFilter_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnAddFormatFilter.Click
        ' The grid is refreshed by hand after each change to FormatFilters so new or moved rows
        ' appear.
        MyGlobalOpts.FormatFilters.Add(New FormatFilter)
        dgFormatFilters.Items.Refresh()
    End Sub

    Private Sub btnUpFilter_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnUpFilter.Click
        If MyGlobalOpts.FormatFilters.Count = 0 Then Exit Sub
        'Move the selected filter up in the list, always replace this one with the filter one higher
        Dim ff As FormatFilter = GetSelectedFormatFilter()
        If IsNothing(ff) Then Exit Sub
        ' Positions here are one-based, matching GetFormatFilterIndex and the Remove and Add calls
        ' on FormatFilters.
        Dim idx As Integer = GetFormatFilterIndex(ff)
        If idx = 0 OrElse idx = 1 Then Exit Sub 'This filter is either not in the list, or it's already the top of the list
        MyGlobalOpts.FormatFilters.Remove(idx)
        ' After removing position idx, inserting before position idx-1 swaps ff with the row
        ' above. Example: ff at 3 is removed, then inserted before the row now at 2, leaving ff at
        ' 2.
        MyGlobalOpts.FormatFilters.Add(ff, Nothing, idx - 1)
        dgFormatFilters.Items.Refresh()
        'This will move the selection back to the first of the list
    End Sub

    Private Sub btnDownFilter_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnDownFilter.Click
        If MyGlobalOpts.FormatFilters.Count = 0 Then Exit Sub
        'Move the selected filter down in the list, always replace this one with the filter one lower
        Dim ff As FormatFilter = GetSelectedFormatFilter()
        If IsNothing(ff) Then Exit Sub
        Dim idx As Integer = GetFormatFilterIndex(ff)
        If idx = 0 OrElse idx = MyGlobalOpts.FormatFilters.Count Then Exit Sub 'This filter is either not in the list or is already the bottom of the list
        MyGlobalOpts.FormatFilters.Remove(idx)
        ' After removing position idx, the row that was below now sits at idx, and inserting after
        ' it puts ff at idx+1. A filter at the last position, idx = Count, is rejected above.
        MyGlobalOpts.FormatFilters.Add(ff, Nothing, Nothing, idx)
        dgFormatFilters.Items.Refresh()
        'This will move the selection back to the first of the list
    End Sub

    ''' <summary>
    ''' Returns the selected format filter if it is selected, else returns nothing
    ''' </summary>
    ''' <returns></returns>
    Private Function GetSelectedFormatFilter() As FormatFilter
        Dim ff As FormatFilter = Nothing
        If Not IsNothing(dgFormatFilters.SelectedItem) Then
            Try
                ' A selected item that isn't a FormatFilter makes DirectCast throw; the Catch
                ' turns that into Nothing, so callers see no selection.
                ff = DirectCast(dgFormatFilters.SelectedItem, FormatFilter)
                If ff Is Nothing Then Return Nothing Else Return ff
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the one-based index of the incoming filter, returns 0 if not found
    ''' </summary>
    ''' <param name="ff"></param>
    ''' <returns></returns>
    Private Function GetFormatFilterIndex(ff As FormatFilter) As Integer
        ' Matches on FormatName and FFilter compared upper-cased rather than by reference. Two
        ' filters with equal name and filter text therefore both resolve to the first, and an
        ' empty list or no match returns 0.
        Dim ix As Integer = 0
        If MyGlobalOpts.FormatFilters.Count > 0 Then
            Dim i As Integer = 1
            Dim FoundIt As Boolean = False
            For Each cff As FormatFilter In MyGlobalOpts.FormatFilters
                If cff.FormatName.ToUpper = ff.FormatName.ToUpper And cff.FFilter.ToUpper = ff.FFilter.ToUpper Then
                    FoundIt = True : Exit For
                Else
                    i += 1
                End If
            Next
            If FoundIt Then ix = i
        End If
        Return ix
    End Function

    ''' <summary>
    ''' Has no Handles clause and acts on the grid's selected row rather than on sender; a selection
    ''' that can't be located (index 0) is ignored.
    ''' </summary>
    Private Sub RemoveThisFormatFilter(sender As Object, e As Windows.RoutedEventArgs)
        Dim sff As FormatFilter = GetSelectedFormatFilter()
        If Not IsNothing(sff) Then
            Dim i As Integer = GetFormatFilterIndex(sff)
            If i <> 0 Then
                MyGlobalOpts.FormatFilters.Remove(i)
                dgFormatFilters.Items.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hands the selected filter to the parent Options window, so this relies on MainOptionsWindow
    ''' having been set by the constructor; with no selection nothing happens.
    ''' </summary>
    Private Sub BtnShowAdvancedFilter(sender As Object, e As Windows.RoutedEventArgs)
        Dim FilterAllButton As FormatFilter = GetSelectedFormatFilter()
        If Not IsNothing(FilterAllButton) Then
            MainOptionsWindow.ShowAdvancedFilter(FilterAllButton)
        End If
    End Sub


End Class
