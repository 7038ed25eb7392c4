' Code-behind for a WPF options window where the user creates, renames, moves, copies and deletes
' formats and binders, edits global format filters, and saves settings when the window closes.
' Long work such as loading, saving, copying, or expanding and collapsing categories runs through
' vModel's background processor. For that work the window fades its main grid and shows a progress
' panel, and OnBackgroundWorkerCompleted restores both; after Load it also wires the child
' controls' buttons and property-change handlers. Every confirmation or input is an overlay grid
' opened by a Show method. A Hide method followed by ShowMainGrid dismisses it, and IsDefault and
' IsCancel follow whichever buttons are visible. Closing runs an ordered chain of checks, and any
' failing check cancels the close and shows its panel: decreased linked number, unacceptable
' filters, unsaved formats, then duplicate formats. CloseOk and CloseDupOk let later closes skip
' the last two checks.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports SharedCode

Partial Class AutoNumberOptions

    ''' <summary>
    ''' The single view model for the window. It becomes the DataContext in the constructor, so
    ''' every XAML binding and every handler here reads and writes this one instance.
    ''' </summary>
    Friend Property vModel As New DC_Options
    ''' <summary>
    ''' Set by btnCloseNoSave_Click just before it calls Close again. Once True, the Closing handler
    ''' no longer stops for unsaved formats, and nothing in this class resets it.
    ''' </summary>
    Private Property CloseOk As Boolean = False
    ''' <summary>
    ''' Plays the same role as CloseOk for the duplicate-formats check in Closing; it is set only by
    ''' btnCloseNoSaveDupFormats_Click.
    ''' </summary>
    Private Property CloseDupOk As Boolean = False
    ''' <summary>
    ''' Tracks whether the ribbon row is at full height. It starts True, and btnShowHideRibbon_Click
    ''' chooses between HideRibbon and ShowRibbon based on it.
    ''' </summary>
    Private Property RibbonDisplayed As Boolean = True

    Public Sub New()
        InitializeComponent()
        Log.TraceStart(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString)

        Log.WriteDebug("DBWCust: " & MyMwPdmApi.DbwCustConnStr)

        ' Setting DataContext here, before Loaded, lets XAML bindings resolve against vModel from
        ' the first layout pass.
        DataContext = vModel

        ' The completion handler must be attached before the Load process starts in
        ' AutoNumberOptions_Loaded. Every background run ends in OnBackgroundWorkerCompleted,
        ' which is the only place the progress panel is hidden again.
        AddHandler vModel.MyBackgroundProcessor.BackgroundWorker_Completed, AddressOf OnBackgroundWorkerCompleted

        Log.TraceEnd(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Restores the saved window geometry, shows the progress panel and starts the initial Load. It
    ''' calls vModel's method directly, not the window's StartABackgroundProcess, so the main grid
    ''' is not faded here. OnBackgroundWorkerCompleted still hides the progress panel and shows the
    ''' main grid when Load finishes.
    ''' </summary>
    Private Sub AutoNumberOptions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        'Load our saved size and position
        WinPositions.LoadWindowPosition(Me)

        ' False disables and collapses the cancel button, so the initial load cannot be cancelled
        ' from this panel.
        ShowProgressGrid(False)

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        ' Started after the progress panel is already visible, so the window is covered before any
        ' loading work begins.
        vModel.StartABackgroundProcess(BackgroundProcessType.Load)
    End Sub

    ''' <summary>
    ''' Keeps the view model's selection and the ribbon tab in step with the tree.
    ''' </summary>
    Private Sub treeMain_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles treeMain.SelectedItemChanged
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        ' Assigned even when NewValue is Nothing, so clearing the tree selection also clears
        ' SelectedObject.
        vModel.SelectedObject = e.NewValue

        If Not IsNothing(vModel.SelectedObject) Then

            ' Is compares exact runtime types, so only items whose type is exactly
            ' AutoNumberFormat or AutoNumberBinder switch tabs. Any other tree item leaves the
            ' ribbon where it was.
            If e.NewValue.GetType Is GetType(AutoNumberFormat) Then
                ' Reads vModel.SelectedFormat after SelectedObject was set just above, so the
                ' categories loaded belong to the newly chosen tree item.
                UtilityMethods.LoadLinkedCategories(vModel.SelectedFormat, vModel.TopCategories)
                ' Changing SelectedIndex raises MainRibbon_SelectionChanged, which sets
                ' FormatIsSelected and clears BinderIsSelected. When tab 0 is already selected the
                ' index does not change, and that handler does not run again.
                MainRibbon.SelectedIndex = 0 'Formats
            ElseIf e.NewValue.GetType Is GetType(AutoNumberBinder) Then
                ' Tab 1 makes MainRibbon_SelectionChanged set BinderIsSelected and clear
                ' FormatIsSelected.
                MainRibbon.SelectedIndex = 1 'Binders
            End If

        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Decides whether the window may close. The checks run in a fixed order, and the first that
    ''' fails shows its panel and sets e.Cancel, so the user sees one panel per close attempt. The
    ''' buttons on those panels either call Close again or return to the window.
    ''' </summary>
    Private Sub AutoNumberOptions_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        ' Stays True only if no check below objects; any False ends in e.Cancel at the bottom.
        Dim goodToClose As Boolean = True

        'If both selected binder and selected format are nothing, then the user closed the window without doing anything, just let it close
        If Not IsNothing(vModel.SelectedBinder) Then
            ' Compares the committed value with the edited one. With LinkedNumber 5 and
            ' PendingLinkedNumber 8, the 8 is committed silently and the close continues. With
            ' PendingLinkedNumber 3, the close stops and the decreased-number panel asks. Equal
            ' values do nothing.
            If vModel.SelectedBinder.LinkedNumber < vModel.SelectedBinder.PendingLinkedNumber Then
                'User increased linked number
                'Let it save
                vModel.SelectedBinder.LinkedNumber = vModel.SelectedBinder.PendingLinkedNumber
            ElseIf vModel.SelectedBinder.LinkedNumber > vModel.SelectedBinder.PendingLinkedNumber Then
                'User decreased linked number, ask if they want to
                goodToClose = False
                FadeMainGrid()
                ShowDecreasedLinkedNumberGrid()
            End If
        End If

        ' Now lets check to see if we have any empty filters and warn the user if they try to close the window.
        Dim filterWarning = False
        ' Skipped when the linked-number panel is already up, so that panel is the only one shown.
        If goodToClose Then
            ' Every filter is checked, and one unacceptable filter is enough to block closing. No
            ' flag lets the user close past this warning.
            For Each f As FormatFilter In vModel.GlobalOptions.FormatFilters
                If Not f.IsAcceptable Then
                    filterWarning = True
                End If
            Next
        End If

        ' The branches are exclusive and ordered: the filter warning first, then unsaved formats
        ' unless CloseOk, then duplicate formats unless CloseDupOk. The later two also need
        ' goodToClose, so neither runs while the linked-number panel is showing.
        If filterWarning Then
            goodToClose = False
            FadeMainGrid()
            ShowFilterWarningGrid()
        ElseIf goodToClose And CloseOk = False And vModel.FormatsUnsaved Then
            ' If the user is wanting to cancel the dialog and they have unsaved changes
            ' Prompt the user that they have unsaved changes and ask that they save their changes
            goodToClose = False
            FadeMainGrid()
            ShowCancelCloseGrid()
        ElseIf goodToClose And CloseDupOk = False And vModel.ShouldShowFormatsWithSameFormatList() Then
            ' Next lets check for duplicate formats and warn the user that they have some formats that are identical.
            goodToClose = False
            FadeMainGrid()
            ShowDuplicateFormatsGrid()
        End If

        ' Reached only when every check passed: options are saved, the duplicate-formats table is
        ' dropped if present, and the window geometry is stored. When any check failed, nothing is
        ' saved.
        If goodToClose Then
            'Save our options
            vModel.GlobalOptions.SaveOptions()

            'Clean up dup formats table if any
            If vModel.DupFormatsTable <> "" And DBConnection.TableExists(vModel.DupFormatsTable) Then
                'Drop the temp table from the database
                Application.DropTable(vModel.DupFormatsTable)
            End If

            'Save our size and position
            WinPositions.SaveWindowPosition(Me)
        Else
            ' Keeps the window open with the main grid faded behind the panel just shown; that
            ' panel's buttons restore the window or close it again.
            e.Cancel = True
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Attached to vModel.PropertyChanged only after Load finishes. It resets all tabs of
    ''' propFormat whenever the selected format changes and ignores every other property name.
    ''' </summary>
    Private Sub ViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "SelectedFormat" Then
            propFormat.ResetAllTabsVisibilty()
        End If
    End Sub


    ''' <summary>
    ''' Attached to GlobalOptions.PropertyChanged after Load. Either of these two drawing options
    ''' affects which drawing tab propFormat shows, so that tab's visibility is recomputed.
    ''' </summary>
    Private Sub GlobalOptionsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Select Case e.PropertyName
            Case "AlwaysShowFormatsWhenSavingADrawing", "ShowFormatsForSecondDrawing"
                propFormat.ResetDrawingTabVisibility()
        End Select
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Window-side entry point for background work: it fades and disables the main grid, shows the
    ''' progress panel, then hands the process type to vModel. The vModel call comes last so the UI
    ''' is blocked before work starts, and OnBackgroundWorkerCompleted undoes both panels. Every
    ''' caller in this class passes showCancel False.
    ''' </summary>
    Private Sub StartABackgroundProcess(pType As BackgroundProcessType, showCancel As Boolean)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        FadeMainGrid()
        ShowProgressGrid(showCancel)
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        vModel.StartABackgroundProcess(pType)
    End Sub

    ''' <summary>
    ''' Runs when any background process finishes, whether it succeeded or failed.
    ''' </summary>
    Private Sub OnBackgroundWorkerCompleted(sender As Object, e As EventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        ' A run that threw is reported, and the window shows what was done before it failed.
        Dim workError As Exception = CType(e, RunWorkerCompletedEventArgs).Error
        ' A failed run is logged and shown under the process type's name. Handling then continues
        ' exactly as on success, so the window never stays blocked behind the progress panel.
        If Not IsNothing(workError) Then
            Log.WriteError(workError, "Background process failed: " & vModel.CurrentBackgroundProcess.ToString, Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
            MessageBox.Show(vModel.CurrentBackgroundProcess.ToString & " failed: " & workError.Message, "Options", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

        ' Only Load needs follow-up work; every other process type falls through to restoring the
        ' main grid.
        Select Case vModel.CurrentBackgroundProcess
            Case BackgroundProcessType.Load
                ' Tab visibility depends on the data Load has just filled in, so it is computed
                ' here rather than in the constructor.
                propFormat.ResetConfigurationsTabVisibility()
                propFormat.ResetDrawingTabVisibility()
                propFormat.ResetAllTabsVisibilty()

                ' These buttons live in the child controls propFormat and ucGlobalOptions, so
                ' their handlers are attached in code rather than with Handles. They are added
                ' every time a Load completes, including a failed one, so a second Load run would
                ' attach each handler twice.
                AddHandler propFormat.btnExpandCategories.Click, AddressOf btnExpandCategories_Click
                AddHandler propFormat.btnCollapseCategories.Click, AddressOf btnCollapseCategories_Click
                AddHandler propFormat.btnApplyChanges.Click, AddressOf btnApplyChanges_Click
                AddHandler propFormat.btnCancelChanges.Click, AddressOf btnCancelChanges_Click

                ' RemoveSelectedFormat and ShowAdvancedFilter are events raised by ucGlobalOptions
                ' itself; the other four are Click events of its buttons.
                AddHandler ucGlobalOptions.btnAddFormatFilter.Click, AddressOf btnAdwAddFormatFilter_Click
                AddHandler ucGlobalOptions.btnUpFilter.Click, AddressOf btnAdwUpFormatFilter_Click
                AddHandler ucGlobalOptions.btnDownFilter.Click, AddressOf btnAdwDownFormatFilter_Click
                AddHandler ucGlobalOptions.RemoveSelectedFormat, AddressOf btnAdwRemoveFormatFilter_Click
                AddHandler ucGlobalOptions.ShowAdvancedFilter, AddressOf btnAdwShowAddFormatAdvancedFilter_Click
                AddHandler ucGlobalOptions.btnRootFolder.Click, AddressOf btnGlobalOptsRootFolder_Click

                ' The property-change handlers are attached after the loaded data is in place, so
                ' property changes made during loading never reach them.
                AddHandler vModel.GlobalOptions.PropertyChanged, AddressOf GlobalOptionsPropertyChanged

                ' propBinder raises LinkedNumberDecreasing while the user edits. It opens the same
                ' warning panel that the Closing check uses.
                AddHandler propBinder.LinkedNumberDecreasing, AddressOf BinderLinkedNumberDecreased

                AddHandler vModel.PropertyChanged, AddressOf ViewModelPropertyChanged
        End Select

        ' Both calls run for every process type and also after an error.
        HideProgressGrid()
        ShowMainGrid()

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Shows the progress overlay at full opacity. With showCancel the cancel button becomes both
    ''' Default and Cancel, so Enter and Escape both press it. Without it, the button loses both
    ''' roles and is disabled and collapsed.
    ''' </summary>
    Private Sub ShowProgressGrid(showCancel As Boolean)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        gridLoad.IsEnabled = True
        gridLoad.Opacity = 1
        gridLoad.Visibility = Visibility.Visible
        If showCancel Then
            btnCancelBackground.IsEnabled = True
            btnCancelBackground.Visibility = Visibility.Visible
            btnCancelBackground.IsDefault = True
            btnCancelBackground.IsCancel = True
        Else
            btnCancelBackground.IsDefault = False
            btnCancelBackground.IsCancel = False
            btnCancelBackground.IsEnabled = False
            btnCancelBackground.Visibility = Visibility.Collapsed
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Clears the cancel button's keyboard roles before collapsing the panel, so Enter and Escape
    ''' stop reaching it. The next ShowProgressGrid sets opacity and visibility again.
    ''' </summary>
    Private Sub HideProgressGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        btnCancelBackground.IsDefault = False
        btnCancelBackground.IsCancel = False
        gridLoad.IsEnabled = False
        gridLoad.Visibility = Visibility.Collapsed
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Re-enables the main grid at full opacity; every overlay's dismiss path ends here.
    ''' </summary>
    Private Sub ShowMainGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        gridMain.IsEnabled = True
        gridMain.Visibility = Visibility.Visible
        gridMain.Opacity = 1
        ' Switching Topmost on and straight off brings the window in front of other windows
        ' without leaving it always on top.
        Me.Topmost = True
        Me.Topmost = False
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Keeps the main grid visible at half opacity but disabled, so it acts as a backdrop while an
    ''' overlay panel takes the input. ShowMainGrid undoes this.
    ''' </summary>
    Private Sub FadeMainGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        gridMain.IsEnabled = False
        gridMain.Visibility = Visibility.Visible
        gridMain.Opacity = 0.5
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub



    ''' <summary>
    ''' Asks for confirmation before expanding categories; Enter continues and Escape cancels.
    ''' </summary>
    Private Sub ShowConfirmExpandGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        gridConfirmExpand.IsEnabled = True
        gridConfirmExpand.Visibility = Visibility.Visible

        btnContinueExpand.IsDefault = True
        btnCancelExpand.IsCancel = True
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Like every Hide method here, it clears the keyboard roles its Show method set before it
    ''' disables and collapses the panel, leaving Enter and Escape free for the next panel shown.
    ''' </summary>
    Private Sub HideConfirmExpandGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        btnContinueExpand.IsDefault = False
        btnCancelExpand.IsCancel = False

        gridConfirmExpand.IsEnabled = False
        gridConfirmExpand.Visibility = Visibility.Collapsed
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' One panel serves both copy and move. Moving shows lstBindersMove, whose handler moves the
    ''' selected format; otherwise it shows lstBinders, whose handler copies it.
    ''' </summary>
    Private Sub ShowBinderList(Moving As Boolean)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        ' Both lists are cleared first, so picking the same binder as last time still raises
        ' SelectionChanged. Clearing itself raises SelectionChanged with no selected item, which
        ' both handlers ignore.
        lstBinders.SelectedIndex = -1
        lstBindersMove.SelectedIndex = -1

        If Moving Then
            lstBinders.IsEnabled = False
            lstBinders.Visibility = Visibility.Collapsed

            lstBindersMove.IsEnabled = True
            lstBindersMove.Visibility = Visibility.Visible
        Else
            lstBinders.IsEnabled = True
            lstBinders.Visibility = Visibility.Visible

            lstBindersMove.IsEnabled = False
            lstBindersMove.Visibility = Visibility.Collapsed
        End If
        ' Only btnCloseCopyGrid1 takes Escape. The other three close buttons run identical
        ' handlers but have no keyboard role.
        btnCloseCopyGrid1.IsCancel = True

        gridCopyTo.IsEnabled = True
        gridCopyTo.Visibility = Visibility.Visible
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Leaves the lists' own enabled state alone; ShowBinderList sets it again on the next opening.
    ''' </summary>
    Private Sub HideBinderList()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnCloseCopyGrid1.IsCancel = False

        gridCopyTo.IsEnabled = False
        gridCopyTo.Visibility = Visibility.Collapsed
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Resets the prompt because a rejected name in btnOkNewBinder_Click overwrites lblNewBinder
    ''' with the validation message.
    ''' </summary>
    Private Sub ShowNewBinderGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        lblNewBinder.Text = "Name of new binder:"
        txtNewBinderName.Text = ""

        gridNewBinder.IsEnabled = True
        gridNewBinder.Visibility = Visibility.Visible

        btnOkNewBinder.IsDefault = True
        btnCancelNewBinder.IsCancel = True

        ' Focus goes to the name box, so the user can type and press Enter, since OK is the
        ' default button.
        txtNewBinderName.Focus()

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideNewBinderGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkNewBinder.IsDefault = False
        btnCancelNewBinder.IsCancel = False

        gridNewBinder.IsEnabled = False
        gridNewBinder.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Requires vModel.SelectedBinder, whose Name fills both the label and the text box.
    ''' btnRenameBinder_Click checks it, and mnuRename_Click sets the selection first.
    ''' </summary>
    Private Sub ShowRenameBinderGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        lblRenameBinder.Text = "New name for binder " & vModel.SelectedBinder.Name
        txtRenameBinder.Text = vModel.SelectedBinder.Name

        gridRenameBinder.IsEnabled = True
        gridRenameBinder.Visibility = Visibility.Visible

        btnOkRenameBinder.IsDefault = True
        btnCancelRenameBinder.IsCancel = True

        ' Focus comes first, then the caret moves to the end of the prefilled name, ready for
        ' editing.
        txtRenameBinder.Focus()
        txtRenameBinder.CaretIndex = txtRenameBinder.Text.Length

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideRenameBinderGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkRenameBinder.IsDefault = False
        btnCancelRenameBinder.IsCancel = False

        gridRenameBinder.IsEnabled = False
        gridRenameBinder.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Needs SelectedBinder for the prompt text, and btnOkDeleteBinder_Click deletes that same
    ''' SelectedBinder.
    ''' </summary>
    Private Sub ShowDeleteBinderGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        txtDeleteBinder.Text = "Are you sure you want to permenately delete binder " & vModel.SelectedBinder.Name & "?"

        gridDeleteBinder.IsEnabled = True
        gridDeleteBinder.Visibility = Visibility.Visible

        btnOkDeleteBinder.IsDefault = True
        btnCancelDeleteBinder.IsCancel = True

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideDeleteBinderGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkDeleteBinder.IsDefault = False
        btnCancelDeleteBinder.IsCancel = False

        gridDeleteBinder.IsEnabled = False
        gridDeleteBinder.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' bind, when given, preselects that binder in comboBinders. The index is reset to -1 first, so
    ''' an earlier choice never carries over.
    ''' </summary>
    Private Sub ShowNewFormatGrid(Optional bind As AutoNumberBinder = Nothing)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        lblNewFormat.Text = "Name of new format:"
        txtNewFormatName.Text = ""

        comboBinders.SelectedIndex = -1

        gridNewFormat.IsEnabled = True
        gridNewFormat.Visibility = Visibility.Visible

        btnOkNewFormat.IsDefault = True
        btnCancelNewFormat.IsCancel = True

        If Not IsNothing(bind) Then
            comboBinders.SelectedItem = bind
        End If

        txtNewFormatName.Focus()

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideNewFormatGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkNewFormat.IsDefault = False
        btnCancelNewFormat.IsCancel = False

        gridNewFormat.IsEnabled = False
        gridNewFormat.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Reads vModel.SelectedFormat.Name, so a format must be selected before this runs;
    ''' btnOkDeleteFormat_Click deletes that same SelectedFormat.
    ''' </summary>
    Private Sub ShowDeleteFormatGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        txtDeleteFormat.Text = "Are you sure you want to permenately delete format " & vModel.SelectedFormat.Name & "?"

        gridDeleteFormat.IsEnabled = True
        gridDeleteFormat.Visibility = Visibility.Visible

        btnOkDeleteFormat.IsDefault = True
        btnCancelDeleteFormat.IsCancel = True

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideDeleteFormatGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkDeleteFormat.IsDefault = False
        btnCancelDeleteFormat.IsCancel = False

        gridDeleteFormat.IsEnabled = False
        gridDeleteFormat.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Mirrors ShowRenameBinderGrid for vModel.SelectedFormat; OkNameForNewFormat checks the new
    ''' name when OK is pressed.
    ''' </summary>
    Private Sub ShowRenameFormatGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        lblRenameFormat.Text = "New name for format " & vModel.SelectedFormat.Name
        txtRenameFormat.Text = vModel.SelectedFormat.Name

        gridRenameFormat.IsEnabled = True
        gridRenameFormat.Visibility = Visibility.Visible

        btnOkRenameFormat.IsDefault = True
        btnCancelRenameFormat.IsCancel = True

        txtRenameFormat.Focus()
        txtRenameFormat.CaretIndex = txtRenameFormat.Text.Length

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideRenameFormatGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkRenameFormat.IsDefault = False
        btnCancelRenameFormat.IsCancel = False

        gridRenameFormat.IsEnabled = False
        gridRenameFormat.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Index 0 preselects the first entry of cmbBinders, so OK starts with a target;
    ''' btnOkMoveFormat_Click reads the choice.
    ''' </summary>
    Private Sub ShowMoveFormatGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        lblMoveFormat.Text = "Move format " & vModel.SelectedFormat.Name & " to binder:"
        cmbBinders.SelectedIndex = 0

        gridMoveFormat.IsEnabled = True
        gridMoveFormat.Visibility = Visibility.Visible

        btnOkMoveFormat.IsDefault = True
        btnCancelMoveFormat.IsCancel = True
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideMoveFormatGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkMoveFormat.IsDefault = False
        btnCancelMoveFormat.IsCancel = False

        gridMoveFormat.IsEnabled = False
        gridMoveFormat.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Shown from Closing when formats are unsaved. Enter picks close-without-saving, which sets
    ''' CloseOk and closes again, while Escape returns to the window with the close already
    ''' cancelled.
    ''' </summary>
    Private Sub ShowCancelCloseGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        gridCancelClose.IsEnabled = True
        gridCancelClose.Visibility = Visibility.Visible

        btnCancelClose.IsCancel = True
        btnCloseNoSave.IsDefault = True

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideCancelCloseGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnCancelClose.IsCancel = False
        btnCloseNoSave.IsDefault = False

        gridCancelClose.IsEnabled = False
        gridCancelClose.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' One button is both Default and Cancel, so the only answer is to go back and fix the filters;
    ''' the Closing check offers no bypass.
    ''' </summary>
    Private Sub ShowFilterWarningGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        gridFilterWarning.IsEnabled = True
        gridFilterWarning.Visibility = Visibility.Visible

        btnOkFilterWarning.IsDefault = True
        btnOkFilterWarning.IsCancel = True

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideFilterWarningGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOkFilterWarning.IsDefault = False
        btnOkFilterWarning.IsCancel = False

        gridFilterWarning.IsEnabled = False
        gridFilterWarning.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Fills the grid from the database before the panel becomes visible. If that fails, the panel
    ''' still opens and shows whatever the grid last held.
    ''' </summary>
    Private Sub ShowDuplicateFormatsGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        RefreshDupFormatsDataGrid()

        gridDupFormats.IsEnabled = True
        gridDupFormats.Visibility = Visibility.Visible

        ' Enter accepts the duplicates and closes via CloseDupOk; Escape returns to editing.
        btnCloseNoSaveDupFormats.IsDefault = True
        btnCancelCloseDupFormats.IsCancel = True

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideDuplicateFormatsGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnCloseNoSaveDupFormats.IsDefault = False
        btnCancelCloseDupFormats.IsCancel = False

        gridDupFormats.IsEnabled = False
        gridDupFormats.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Fills dGridDupFormats with the rows of vModel.DupFormatsQuery. It creates late-bound ADODB
    ''' objects, opens a recordset over MyMwPdmApi.ConnStr, and copies it with an OleDbDataAdapter
    ''' into a DataTable. That table's DefaultView becomes the grid's source.
    ''' </summary>
    Private Sub RefreshDupFormatsDataGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        ' Declared As Object and created with CreateObject, so every call on these objects is
        ' resolved at run time through COM.
        Dim oConn As Object = Nothing
        Dim oRset As Object = Nothing
        Dim oAdapter As OleDb.OleDbDataAdapter = Nothing
        Dim oTable As DataTable = Nothing

        ' Each step has its own Try, so a failure releases exactly what was opened so far, logs
        ' which step failed with the exception's message, and leaves. These early exits skip
        ' TraceEnd.
        Try
            oConn = CreateObject("ADODB.Connection")
            oRset = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to create ADODB objects")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try

        Try
            oConn.Open(MyMwPdmApi.ConnStr)
        Catch ex As Exception
            oRset = Nothing
            oConn = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to open connection: " & MyMwPdmApi.ConnStr)
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try

        Try
            oRset.Open(vModel.DupFormatsQuery, oConn)
        Catch ex As Exception
            oConn.Close()
            oRset = Nothing
            oConn = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to run query: " & vModel.DupFormatsQuery)
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try

        Try
            oAdapter = New OleDb.OleDbDataAdapter
        Catch ex As Exception
            oRset.Close()
            oConn.Close()
            oRset = Nothing
            oConn = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to create new data adapter")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try

        Try
            oTable = New DataTable
        Catch ex As Exception
            oAdapter = Nothing
            oRset.Close()
            oConn.Close()
            oRset = Nothing
            oConn = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to create new data table")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try

        Try
            ' This OleDbDataAdapter overload reads the ADO recordset into oTable, so the rows are
            ' held in memory from here on.
            oAdapter.Fill(oTable, oRset)
        Catch ex As Exception
            oTable = Nothing
            oAdapter = Nothing
            oRset.Close()
            oConn.Close()
            oRset = Nothing
            oConn = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to fill data table")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try

        Try
            ' Binding the DefaultView lets the grid show the in-memory table directly.
            dGridDupFormats.ItemsSource = oTable.DefaultView
        Catch ex As Exception
            oTable = Nothing
            oAdapter = Nothing
            oRset.Close()
            oConn.Close()
            oRset = Nothing
            oConn = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to set grid data source")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try


        ' Closing happens only after the copy into oTable, so the grid keeps its rows after the
        ' recordset and connection are closed.
        oRset.Close()
        oConn.Close()
        oRset = Nothing
        oConn = Nothing

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Sets up the advanced-filter panel for one format filter. When that filter already has text,
    ''' the user picks Append or Overwrite, with Overwrite on Enter; when it is blank, only Apply is
    ''' offered.
    ''' </summary>
    Private Sub ShowAdvancedFilterGrid(AdvancedFilterFormatFilter As FormatFilter)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        Dim filledFilter = False
        ' Blank means Nothing, empty or whitespace only, and a Nothing filter object also counts
        ' as blank.
        If Not IsNothing(AdvancedFilterFormatFilter) AndAlso Not (String.IsNullOrEmpty(AdvancedFilterFormatFilter.FFilter) Or String.IsNullOrWhiteSpace(AdvancedFilterFormatFilter.FFilter)) Then
            filledFilter = True
        End If

        If filledFilter Then
            btnAppendAF.IsEnabled = True
            btnOverwriteAF.IsEnabled = True

            btnAppendAF.Visibility = Visibility.Visible
            btnOverwriteAF.Visibility = Visibility.Visible

            btnApplyAF.IsEnabled = False

            btnApplyAF.Visibility = Visibility.Collapsed

            btnOverwriteAF.IsDefault = True

            ' Three columns when two action buttons are visible, two when only Apply is.
            uniformGridAF.Columns = 3
        Else
            btnAppendAF.IsEnabled = False
            btnOverwriteAF.IsEnabled = False

            btnAppendAF.Visibility = Visibility.Collapsed
            btnOverwriteAF.Visibility = Visibility.Collapsed

            btnApplyAF.IsEnabled = True

            btnApplyAF.Visibility = Visibility.Visible

            btnApplyAF.IsDefault = True

            uniformGridAF.Columns = 2
        End If

        ' The old editor is removed and a new AdvancedFilter is added for the document table and
        ' id field. GetAdvancedFilterValue relies on this editor being the only child, at index 0.
        gridAFSub.Children.Clear()

        Dim newAF As AdvancedFilter
        newAF = New AdvancedFilter(Localizer.DocTable, Localizer.IdField)
        gridAFSub.Children.Add(newAF)
        newAF.AddNewFilter()

        btnCancelAF.IsCancel = True

        gridAdvancedFilter.IsEnabled = True
        gridAdvancedFilter.Visibility = Visibility.Visible
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Clears all three possible default buttons, because which one ShowAdvancedFilterGrid made
    ''' default depends on the filter.
    ''' </summary>
    Private Sub HideAdvancedFilter()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        btnOverwriteAF.IsDefault = False
        btnAppendAF.IsDefault = False
        btnApplyAF.IsDefault = False
        btnCancelAF.IsCancel = False

        gridAdvancedFilter.IsEnabled = False
        gridAdvancedFilter.Visibility = Visibility.Collapsed
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Full ribbon row of 130 with an up chevron; HideRibbon shrinks the row to 60 with a down
    ''' chevron. Both images are component resources of the SelnoTix assembly.
    ''' </summary>
    Private Sub ShowRibbon()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        rowRibbon.Height = New GridLength(130)
        RibbonDisplayed = True
        imgShowHideRibbon.Source = New BitmapImage(New Uri("/SelnoTix;component/Images/upChevron.png", UriKind.Relative))
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideRibbon()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        rowRibbon.Height = New GridLength(60)
        RibbonDisplayed = False
        imgShowHideRibbon.Source = New BitmapImage(New Uri("/SelnoTix;component/Images/downChevron.png", UriKind.Relative))
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Opened either from Closing or when propBinder raises LinkedNumberDecreasing. Enter accepts
    ''' the lower number and Escape keeps the committed one.
    ''' </summary>
    Private Sub ShowDecreasedLinkedNumberGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        gridWarnDecreasedLinkedNumber.IsEnabled = True
        gridWarnDecreasedLinkedNumber.Visibility = Visibility.Visible

        btnYesDecreaseLinkedNumber.IsDefault = True
        btnNoDecreaseLinkedNumber.IsCancel = True

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub HideDecreasedLinkedNumberGrid()
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        btnYesDecreaseLinkedNumber.IsDefault = False
        btnNoDecreaseLinkedNumber.IsCancel = False

        gridWarnDecreasedLinkedNumber.IsEnabled = False
        gridWarnDecreasedLinkedNumber.Visibility = Visibility.Collapsed

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Saves the selected format as a background process, with the main grid blocked until it
    ''' completes.
    ''' </summary>
    Private Sub btnApplyChanges_Click(sender As Object, e As RoutedEventArgs)
        StartABackgroundProcess(BackgroundProcessType.SaveFormat, False)
    End Sub

    ''' <summary>
    ''' Runs directly on the UI thread without the progress panel. Loaded is cleared before
    ''' LoadFormat is called on the selected format. Then the example info, drawing examples,
    ''' configuration preview and linked categories are rebuilt in that order.
    ''' </summary>
    Private Sub btnCancelChanges_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        vModel.SelectedFormat.Loaded = False
        UtilityMethods.LoadFormat(vModel.SelectedFormat, False)
        UtilityMethods.LoadExampleInfo(vModel.SelectedFormat)
        UtilityMethods.ResetDrawingExamples(vModel.SelectedFormat)
        UtilityMethods.ResetConfigPreview(vModel.SelectedFormat)
        UtilityMethods.LoadLinkedCategories(vModel.SelectedFormat, vModel.TopCategories)
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Expanding asks for confirmation first, while collapsing starts at once.
    ''' </summary>
    Private Sub btnExpandCategories_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        FadeMainGrid()
        ShowConfirmExpandGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCollapseCategories_Click(sender As Object, e As RoutedEventArgs)
        StartABackgroundProcess(BackgroundProcessType.CollapseCategories, False)
    End Sub

    Private Sub btnCancelExpand_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelExpand.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideConfirmExpandGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Closes the confirmation, then starts ExpandCategories, which fades the main grid again
    ''' behind the progress panel.
    ''' </summary>
    Private Sub btnContinueExpand_Click(sender As Object, e As RoutedEventArgs) Handles btnContinueExpand.Click
        HideConfirmExpandGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        StartABackgroundProcess(BackgroundProcessType.ExpandCategories, False)
    End Sub

    ''' <summary>
    ''' Does nothing when vModel reports no unsaved formats; otherwise SaveAll runs in the
    ''' background.
    ''' </summary>
    Private Sub btnSaveAll_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAll.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        If vModel.FormatsUnsaved Then
            Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
            ' Call the background process handler to save formats in the background
            StartABackgroundProcess(BackgroundProcessType.SaveAll, False)
        Else
            Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' With more than one binder, the user picks a destination in lstBinders, and the copy starts
    ''' from lstBinders_SelectionChanged. Otherwise NewFormatBinder is cleared and the copy starts
    ''' at once with no binder.
    ''' </summary>
    Private Sub btnCopyFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        If vModel.AllBinders.Count > 1 Then
            FadeMainGrid()
            ShowBinderList(False)
            Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
            Return
        Else
            vModel.NewFormatBinder = Nothing
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        StartABackgroundProcess(BackgroundProcessType.CopyFormat, False)
    End Sub

    ''' <summary>
    ''' Opens the shared binder list in move mode; the move happens in
    ''' lstBindersMove_SelectionChanged.
    ''' </summary>
    Private Sub btnSelectFormatForMove_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFormatForMove.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        FadeMainGrid()
        ShowBinderList(True)
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' All four close buttons hide the list and restore the main grid without copying or moving
    ''' anything.
    ''' </summary>
    Private Sub btnCloseCopyGrid1_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid1.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideBinderList()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCloseCopyGrid2_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid2.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideBinderList()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCloseCopyGrid3_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid3.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideBinderList()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCloseCopyGrid4_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid4.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideBinderList()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    Private Sub btnNewBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnNewBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        FadeMainGrid()
        ShowNewBinderGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCancelNewBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelNewBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideNewBinderGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' The trimmed name is checked first. On rejection, the message filled in by OkNameForNewBinder
    ''' replaces the prompt, and the panel stays open for another try.
    ''' </summary>
    Private Sub btnOkNewBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnOkNewBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        Dim message As String = ""
        If vModel.OkNameForNewBinder(txtNewBinderName.Text.Trim, message) Then
            vModel.CreateNewBinder(txtNewBinderName.Text.Trim)
            HideNewBinderGrid()
            ShowMainGrid()
        Else
            lblNewBinder.Text = message
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    Private Sub btnRenameBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnRenameBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        If Not IsNothing(vModel.SelectedBinder) Then
            FadeMainGrid()
            ShowRenameBinderGrid()
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCancelRenameBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelRenameBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideRenameBinderGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Renaming reuses OkNameForNewBinder, so a new name must pass the same checks as a new
    ''' binder's name; a rejection leaves the panel open showing the message.
    ''' </summary>
    Private Sub btnOkRenameBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnOkRenameBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        Dim message As String = ""
        If vModel.OkNameForNewBinder(txtRenameBinder.Text.Trim, message) Then
            vModel.RenameBinder(vModel.SelectedBinder, txtRenameBinder.Text.Trim)
            HideRenameBinderGrid()
            ShowMainGrid()
        Else
            lblRenameBinder.Text = message
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    Private Sub btnDeleteBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        If Not IsNothing(vModel.SelectedBinder) Then
            FadeMainGrid()
            ShowDeleteBinderGrid()
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCancelDeleteBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelDeleteBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideDeleteBinderGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Deletes the current SelectedBinder with no null check; the panel opens only after a binder
    ''' was selected by btnDeleteBinder_Click or mnuDelete_Click.
    ''' </summary>
    Private Sub btnOkDeleteBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnOkDeleteBinder.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        vModel.DeleteBinder(vModel.SelectedBinder)
        HideDeleteBinderGrid()
        ShowMainGrid()

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' The format goes into a binder only when there is more than one binder and comboBinders holds
    ''' a choice not named NONE, ignoring case. Otherwise Bind stays Nothing and the format is
    ''' created with no binder.
    ''' </summary>
    Private Sub btnOkNewFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkNewFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        Dim message As String = ""
        If vModel.OkNameForNewFormat(txtNewFormatName.Text.Trim, message) Then
            Dim Bind As AutoNumberBinder = Nothing

            If vModel.AllBinders.Count > 1 AndAlso Not IsNothing(comboBinders.SelectedItem) Then
                Dim selBinder As AutoNumberBinder = comboBinders.SelectedItem
                ' Example: an entry named "None" upper-cases to "NONE", so picking it leaves Bind
                ' as Nothing.
                If selBinder.Name.ToUpper <> "NONE" Then
                    Bind = selBinder
                End If
            End If

            vModel.CreateNewFormat(txtNewFormatName.Text.Trim, Bind)
            HideNewFormatGrid()
            ShowMainGrid()
        Else
            lblNewFormat.Text = message
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCancelNewFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelNewFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideNewFormatGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnNewFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnNewFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        FadeMainGrid()
        ShowNewFormatGrid()

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Copy mode of the binder list. The entry named NONE, in any case, maps to Nothing, so the
    ''' copy is made with no binder.
    ''' </summary>
    Private Sub lstBinders_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstBinders.SelectionChanged
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        ' Nothing arrives when ShowBinderList resets the index to -1. That case is ignored, so
        ' opening the list never starts a copy.
        If Not IsNothing(lstBinders.SelectedItem) Then

            Dim selBinder As AutoNumberBinder = lstBinders.SelectedItem
            If selBinder.Name.ToUpper = "NONE" Then selBinder = Nothing

            vModel.NewFormatBinder = selBinder

            HideBinderList()
            ShowMainGrid()
            Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

            ' The list is hidden and the main grid restored first; StartABackgroundProcess then
            ' fades it again behind the progress panel.
            StartABackgroundProcess(BackgroundProcessType.CopyFormat, False)
        Else
            Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
            Return
        End If

    End Sub

    ''' <summary>
    ''' A format must already be selected, since ShowDeleteFormatGrid reads SelectedFormat.Name.
    ''' </summary>
    Private Sub btnDeleteFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        FadeMainGrid()
        ShowDeleteFormatGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCancelDeleteFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelDeleteFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideDeleteFormatGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnOkDeleteFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkDeleteFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        vModel.DeleteFormat(vModel.SelectedFormat)
        HideDeleteFormatGrid()
        ShowMainGrid()

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnRenameFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnRenameFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        FadeMainGrid()
        ShowRenameFormatGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCancelRenameFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelRenameFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideRenameFormatGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' New names for formats pass the same OkNameForNewFormat checks as new formats; a rejection
    ''' leaves the panel open showing the message.
    ''' </summary>
    Private Sub btnOkRenameFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkRenameFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        Dim message As String = ""
        If vModel.OkNameForNewFormat(txtRenameFormat.Text.Trim, message) Then
            vModel.RenameFormat(vModel.SelectedFormat, txtRenameFormat.Text.Trim)
            HideRenameFormatGrid()
            ShowMainGrid()
        Else
            lblRenameFormat.Text = message
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Move mode: picking a binder moves vModel.SelectedFormat there at once, with NONE meaning no
    ''' binder. MoveFormat is called directly rather than as a background process.
    ''' </summary>
    Private Sub lstBindersMove_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstBindersMove.SelectionChanged
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        ' The Nothing raised by resetting the index in ShowBinderList is ignored here as well.
        If Not IsNothing(lstBindersMove.SelectedItem) Then
            Dim selBinder As AutoNumberBinder = lstBindersMove.SelectedItem

            If selBinder.Name.ToUpper = "NONE" Then selBinder = Nothing

            vModel.MoveFormat(vModel.SelectedFormat, selBinder)
            HideBinderList()
            ShowMainGrid()
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Keeps FormatIsSelected and BinderIsSelected matching the ribbon tab, and gives the tab a
    ''' selected object whenever one can be found.
    ''' </summary>
    Private Sub MainRibbon_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles MainRibbon.SelectionChanged
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Select Case MainRibbon.SelectedIndex
            Case 0
                Dim AFSelected As Boolean = False
                Dim Fmt As AutoNumberFormat = vModel.SelectedFormat
                ' A format whose name is Nothing, empty or whitespace only counts as no selection.
                If Not IsNothing(Fmt) AndAlso (String.IsNullOrEmpty(Fmt.Name) Or String.IsNullOrWhiteSpace(Fmt.Name)) Then Fmt = Nothing

                If Not IsNothing(Fmt) Then
                    vModel.SelectedObject = vModel.SelectedFormat
                    vModel.SelectedFormat.IsSelected = True
                    AFSelected = True
                Else
                    ' With no usable format, vModel.SelectFirstFormat tries to pick one, and its
                    ' result says whether it did. When it returns False, both flags keep their old
                    ' values.
                    AFSelected = vModel.SelectFirstFormat
                End If

                If AFSelected Then
                    vModel.FormatIsSelected = True
                    vModel.BinderIsSelected = False
                End If

            Case 1
                Dim ABSelected As Boolean = False
                Dim Bind As AutoNumberBinder = vModel.SelectedBinder
                ' Same blank-name rule as for formats.
                If Not IsNothing(Bind) AndAlso (String.IsNullOrEmpty(Bind.Name) Or String.IsNullOrWhiteSpace(Bind.Name)) Then Bind = Nothing

                If Not IsNothing(Bind) Then
                    vModel.SelectedObject = vModel.SelectedBinder
                    vModel.SelectedBinder.IsSelected = True
                    ABSelected = True
                Else
                    ' Only the first top-level object is examined: if it is a binder it is
                    ' selected, otherwise the loop exits at once. Example: when a format comes
                    ' first and binders follow, no binder is selected and the flags stay
                    ' unchanged.
                    If vModel.TopLevelObjects.Count > 0 Then
                        For Each o In vModel.TopLevelObjects
                            If o.GetType IsNot GetType(AutoNumberBinder) Then Exit For
                            Dim b As AutoNumberBinder = o
                            vModel.SelectedObject = b
                            b.IsSelected = True
                            ABSelected = True
                            Exit For
                        Next
                    End If
                End If

                If ABSelected Then
                    vModel.BinderIsSelected = True
                    vModel.FormatIsSelected = False
                End If
            ' Tab 2 belongs to neither formats nor binders, so both flags are cleared.
            Case 2
                vModel.FormatIsSelected = False
                vModel.BinderIsSelected = False
        End Select
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' vModel changes its filter list, then Items.Refresh makes dgFormatFilters re-read it so the
    ''' new contents show.
    ''' </summary>
    Private Sub btnAdwAddFormatFilter_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        vModel.AddFormatFilter()
        ucGlobalOptions.dgFormatFilters.Items.Refresh()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Up, down and remove act on the grid's selected filter and do nothing when none is selected;
    ''' each refreshes the grid afterwards to show the new order.
    ''' </summary>
    Private Sub btnAdwUpFormatFilter_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Dim SelectedFormatFilter As FormatFilter
        If Not IsNothing(ucGlobalOptions.dgFormatFilters.SelectedItem) Then
            SelectedFormatFilter = ucGlobalOptions.dgFormatFilters.SelectedItem
            vModel.MoveUp(SelectedFormatFilter)
            ucGlobalOptions.dgFormatFilters.Items.Refresh()
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnAdwDownFormatFilter_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Dim SelectedFormatFilter As FormatFilter
        If Not IsNothing(ucGlobalOptions.dgFormatFilters.SelectedItem) Then
            SelectedFormatFilter = ucGlobalOptions.dgFormatFilters.SelectedItem
            vModel.MoveDown(SelectedFormatFilter)
            ucGlobalOptions.dgFormatFilters.Items.Refresh()
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnAdwRemoveFormatFilter_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Dim SelectedFormatFilter As FormatFilter
        If Not IsNothing(ucGlobalOptions.dgFormatFilters.SelectedItem) Then
            SelectedFormatFilter = ucGlobalOptions.dgFormatFilters.SelectedItem
            vModel.RemoveFormatFilter(SelectedFormatFilter)
            ucGlobalOptions.dgFormatFilters.Items.Refresh()
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Opens the advanced-filter panel for the selected filter only. The main grid is not faded
    ''' here.
    ''' </summary>
    Private Sub btnAdwShowAddFormatAdvancedFilter_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If Not IsNothing(ucGlobalOptions.dgFormatFilters.SelectedItem) Then
            ShowAdvancedFilterGrid(ucGlobalOptions.dgFormatFilters.SelectedItem)
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Picks the chooser's start folder through a fallback chain, then stores the user's choice.
    ''' Example: a saved root that no longer exists falls back to MyMwPdmApi.GetDefaultDirectory(),
    ''' and if that is blank or missing too, the chooser starts at "C:".
    ''' </summary>
    Private Sub btnGlobalOptsRootFolder_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        Dim ChooserDirectory As String = vModel.GlobalOptions.DefaultRootFolder
        If String.IsNullOrEmpty(ChooserDirectory) Or String.IsNullOrWhiteSpace(ChooserDirectory) Then
            ChooserDirectory = MyMwPdmApi.GetDefaultDirectory()
        ElseIf Not IO.Directory.Exists(ChooserDirectory) Then
            ChooserDirectory = MyMwPdmApi.GetDefaultDirectory()
        End If

        If String.IsNullOrEmpty(ChooserDirectory) Or String.IsNullOrWhiteSpace(ChooserDirectory) Then
            ' Last resort when both the saved root and the default directory are blank or missing.
            ChooserDirectory = "C:"
        ElseIf Not IO.Directory.Exists(ChooserDirectory) Then
            ChooserDirectory = "C:"
        End If

        Dim RootFolder As String = MyMwPdmApi.SelectAFolder(ChooserDirectory, "Select a folder")

        ' An empty result leaves the setting unchanged. So does a folder that matches the current
        ' one when letter case is ignored, so a change of case alone is never stored.
        If RootFolder <> "" And RootFolder.ToUpper <> vModel.GlobalOptions.DefaultRootFolder.ToUpper Then
            vModel.GlobalOptions.DefaultRootFolder = RootFolder
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub



    ''' <summary>
    ''' Context-menu entry on a binder; it opens the new-format panel with that binder preselected.
    ''' Menu items whose DataContext is not exactly a binder do nothing.
    ''' </summary>
    Private Sub mnuNewFormat_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If sender.GetType Is GetType(MenuItem) Then
            Dim mi As MenuItem = sender
            If Not IsNothing(mi.DataContext) AndAlso mi.DataContext.GetType Is GetType(AutoNumberBinder) Then
                Dim selBinder As AutoNumberBinder = mi.DataContext
                FadeMainGrid()
                ShowNewFormatGrid(selBinder)
            End If
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub
    ''' <summary>
    ''' Copies the menu's format into the binder it already belongs to. The binder is found by
    ''' matching BinderName against the top-level binders, ignoring case. When the name is blank or
    ''' nothing matches, NewFormatBinder is set to Nothing.
    ''' </summary>
    Private Sub mnuCopyFormat_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If sender.GetType Is GetType(MenuItem) Then
            Dim mi As MenuItem = sender
            If Not IsNothing(mi.DataContext) Then
                If mi.DataContext.GetType Is GetType(AutoNumberFormat) Then
                    Dim selFormat As AutoNumberFormat = mi.DataContext
                    Dim selBinder As AutoNumberBinder = Nothing

                    If Not (String.IsNullOrEmpty(selFormat.BinderName) Or String.IsNullOrWhiteSpace(selFormat.BinderName)) Then
                        For Each o In vModel.TopLevelObjects
                            If o.GetType Is GetType(AutoNumberBinder) Then
                                Dim b As AutoNumberBinder = o
                                If b.Name.ToUpper = selFormat.BinderName.ToUpper Then
                                    selBinder = b
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' The background process receives only its type, so the format to copy has to
                    ' reach it through vModel's selection, set here.
                    vModel.SelectedObject = selFormat
                    selFormat.IsSelected = True

                    vModel.NewFormatBinder = selBinder

                    Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
                    StartABackgroundProcess(BackgroundProcessType.CopyFormat, False)
                    ' Return skips the final TraceEnd, which was already written just above.
                    Return

                End If
            End If
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub
    ''' <summary>
    ''' Selects the format first, because the move panel and btnOkMoveFormat_Click both read
    ''' vModel.SelectedFormat.
    ''' </summary>
    Private Sub mnuMoveFormat_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If sender.GetType Is GetType(MenuItem) Then
            Dim mi As MenuItem = sender
            If Not IsNothing(mi.DataContext) AndAlso mi.DataContext.GetType Is GetType(AutoNumberFormat) Then
                Dim selFormat As AutoNumberFormat = mi.DataContext
                vModel.SelectedObject = selFormat
                selFormat.IsSelected = True
                FadeMainGrid()
                ShowMoveFormatGrid()
            End If
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub
    ''' <summary>
    ''' Selects the item first, since both rename panels read the current selection. DataContext is
    ''' used late-bound, so IsSelected is resolved at run time.
    ''' </summary>
    Private Sub mnuRename_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If sender.GetType Is GetType(MenuItem) Then
            Dim mi As MenuItem = sender
            If Not IsNothing(mi.DataContext) Then
                If mi.DataContext.GetType Is GetType(AutoNumberFormat) Then
                    vModel.SelectedObject = mi.DataContext
                    mi.DataContext.IsSelected = True
                    FadeMainGrid()
                    ShowRenameFormatGrid()
                ElseIf mi.DataContext.GetType Is GetType(AutoNumberBinder) Then
                    vModel.SelectedObject = mi.DataContext
                    mi.DataContext.IsSelected = True
                    FadeMainGrid()
                    ShowRenameBinderGrid()
                End If

            End If
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub
    ''' <summary>
    ''' Selects the item before its confirmation panel opens, because the OK handlers delete the
    ''' current selection.
    ''' </summary>
    Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If sender.GetType Is GetType(MenuItem) Then
            Dim mi As MenuItem = sender
            If Not IsNothing(mi.DataContext) Then
                If mi.DataContext.GetType Is GetType(AutoNumberFormat) Then
                    vModel.SelectedObject = mi.DataContext
                    mi.DataContext.IsSelected = True
                    FadeMainGrid()
                    ShowDeleteFormatGrid()
                ElseIf mi.DataContext.GetType Is GetType(AutoNumberBinder) Then
                    vModel.SelectedObject = mi.DataContext
                    mi.DataContext.IsSelected = True
                    FadeMainGrid()
                    ShowDeleteBinderGrid()
                End If

            End If
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    Private Sub btnCancelMoveFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelMoveFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideMoveFormatGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Moves only when cmbBinders has a choice, and the NONE entry moves the format out of any
    ''' binder. With no choice, the panel stays open.
    ''' </summary>
    Private Sub btnOkMoveFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkMoveFormat.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        If Not IsNothing(cmbBinders.SelectedItem) Then
            Dim selBinder As AutoNumberBinder = CType(cmbBinders.SelectedItem, AutoNumberBinder)
            If selBinder.Name.ToUpper = "NONE" Then selBinder = Nothing

            vModel.MoveFormat(vModel.SelectedFormat, selBinder)
            HideMoveFormatGrid()
            ShowMainGrid()
        End If

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Marks the unsaved-changes question as answered, then closes again. Closing re-runs its
    ''' checks but skips the unsaved prompt, so only the duplicate-formats check can still stop this
    ''' close.
    ''' </summary>
    Private Sub btnCloseNoSave_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseNoSave.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideCancelCloseGrid()
        ShowMainGrid()
        CloseOk = True
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns to editing; Closing has already cancelled the close.
    ''' </summary>
    Private Sub btnCancelClose_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelClose.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideCancelCloseGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    Private Sub btnCancelCloseDupFormats_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelCloseDupFormats.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideDuplicateFormatsGrid()

        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub


    ''' <summary>
    ''' Counterpart of btnCloseNoSave_Click for duplicates. The unsaved-formats check had already
    ''' passed to reach this panel, and CloseDupOk now lets the next close skip the duplicate check.
    ''' </summary>
    Private Sub btnCloseNoSaveDupFormats_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseNoSaveDupFormats.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideDuplicateFormatsGrid()
        ShowMainGrid()
        CloseDupOk = True
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Me.Close()

    End Sub

    Private Sub btnCancelAF_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelAF.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        HideAdvancedFilter()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Reads the editor added by ShowAdvancedFilterGrid, which must be child 0 of gridAFSub and of
    ''' type AdvancedFilter.
    ''' </summary>
    Private Function GetAdvancedFilterValue() As String
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Dim CurrentAF As AdvancedFilter = gridAFSub.Children(0)
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Return CurrentAF.GetFullFilter
    End Function

    ''' <summary>
    ''' Joins the existing and the new conditions with AND. Example: "X = 1" and "Y = 2" become "(X
    ''' = 1) AND (Y = 2)". A blank new filter or no selected grid row leaves the text unchanged, and
    ''' the panel closes either way.
    ''' </summary>
    Private Sub btnAppendAF_Click(sender As Object, e As RoutedEventArgs) Handles btnAppendAF.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Dim FullFilterText As String = GetAdvancedFilterValue()

        If Not (String.IsNullOrEmpty(FullFilterText) Or String.IsNullOrWhiteSpace(FullFilterText)) Then
            If Not IsNothing(ucGlobalOptions.dgFormatFilters.SelectedItem) Then
                Dim SelectedFormatFilter As FormatFilter
                SelectedFormatFilter = ucGlobalOptions.dgFormatFilters.SelectedItem
                SelectedFormatFilter.FFilter = "(" & SelectedFormatFilter.FFilter & ") AND (" & FullFilterText & ")"
            End If
        End If

        HideAdvancedFilter()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub
    ''' <summary>
    ''' Offered only when the filter was blank, so it simply sets the text; the blank and
    ''' no-selection rules are the same as for Append.
    ''' </summary>
    Private Sub btnApplyAF_Click(sender As Object, e As RoutedEventArgs) Handles btnApplyAF.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Dim FullFilterText As String = GetAdvancedFilterValue()

        If Not (String.IsNullOrEmpty(FullFilterText) Or String.IsNullOrWhiteSpace(FullFilterText)) Then
            If Not IsNothing(ucGlobalOptions.dgFormatFilters.SelectedItem) Then
                Dim SelectedFormatFilter As FormatFilter
                SelectedFormatFilter = ucGlobalOptions.dgFormatFilters.SelectedItem
                SelectedFormatFilter.FFilter = FullFilterText
            End If
        End If

        HideAdvancedFilter()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub
    ''' <summary>
    ''' Replaces the existing filter text instead of joining to it.
    ''' </summary>
    Private Sub btnOverwriteAF_Click(sender As Object, e As RoutedEventArgs) Handles btnOverwriteAF.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        Dim FullFilterText As String = GetAdvancedFilterValue()

        If Not (String.IsNullOrEmpty(FullFilterText) Or String.IsNullOrWhiteSpace(FullFilterText)) Then
            If Not IsNothing(ucGlobalOptions.dgFormatFilters.SelectedItem) Then
                Dim SelectedFormatFilter As FormatFilter
                SelectedFormatFilter = ucGlobalOptions.dgFormatFilters.SelectedItem
                SelectedFormatFilter.FFilter = FullFilterText
            End If
        End If

        HideAdvancedFilter()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Toggles on RibbonDisplayed, which ShowRibbon and HideRibbon keep in step with the row
    ''' height.
    ''' </summary>
    Private Sub btnShowHideRibbon_Click(sender As Object, e As RoutedEventArgs) Handles btnShowHideRibbon.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If RibbonDisplayed Then
            HideRibbon()
        Else
            ShowRibbon()
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Handler for propBinder.LinkedNumberDecreasing, attached after Load.
    ''' </summary>
    Private Sub BinderLinkedNumberDecreased(sender As Object, e As EventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        FadeMainGrid()
        ShowDecreasedLinkedNumberGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Keeps the committed number by resetting PendingLinkedNumber to it. Example: LinkedNumber 10
    ''' with pending 7 becomes pending 10, so the next close sees two equal values.
    ''' </summary>
    Private Sub btnNoDecreaseLinkedNumber_Click(sender As Object, e As RoutedEventArgs) Handles btnNoDecreaseLinkedNumber.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If Not IsNothing(vModel.SelectedBinder) Then
            vModel.SelectedBinder.PendingLinkedNumber = vModel.SelectedBinder.LinkedNumber
        End If
        HideDecreasedLinkedNumberGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Commits the lower value. Example: pending 7 makes LinkedNumber 7, and with both equal the
    ''' Closing check no longer stops. When reached from Closing, the close was already cancelled,
    ''' so the user must close again.
    ''' </summary>
    Private Sub btnYesDecreaseLinkedNumber_Click(sender As Object, e As RoutedEventArgs) Handles btnYesDecreaseLinkedNumber.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
        If Not IsNothing(vModel.SelectedBinder) Then
            vModel.SelectedBinder.LinkedNumber = vModel.SelectedBinder.PendingLinkedNumber
        End If
        HideDecreasedLinkedNumberGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Only returns to the window; the filters must be fixed before Closing will pass.
    ''' </summary>
    Private Sub btnOkFilterWarning_Click(sender As Object, e As RoutedEventArgs) Handles btnOkFilterWarning.Click
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)

        HideFilterWarningGrid()
        ShowMainGrid()

        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString)
    End Sub

    ''' <summary>
    ''' Selects the right-clicked item when its context menu opens, so the menu commands act on it
    ''' and not on an earlier selection. sender is used late-bound, and only a DataContext of
    ''' exactly AutoNumberFormat or AutoNumberBinder has any effect.
    ''' </summary>
    Private Sub Menu_Opening(sender As Object, e As ContextMenuEventArgs)
        Log.TraceStart(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString())
        If Not IsNothing(sender.DataContext) Then
            If sender.DataContext.GetType Is GetType(AutoNumberFormat) Then
                Dim fmt As AutoNumberFormat = sender.DataContext
                vModel.SelectedObject = fmt
                fmt.IsSelected = True
            ElseIf sender.DataContext.GetType Is GetType(AutoNumberBinder) Then
                Dim bind As AutoNumberBinder = sender.DataContext
                vModel.SelectedObject = bind
                bind.IsSelected = True
            End If
        End If
        Log.TraceEnd(Me.GetType().FullName, Reflection.MethodBase.GetCurrentMethod().ToString())
    End Sub
End Class
