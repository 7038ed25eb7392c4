' Manages the Options window's overlay panels and its loading and closing flow. Each Show/Hide
' pair switches a panel's IsEnabled and Visibility, and most pairs also set or clear IsDefault and
' IsCancel so Enter and Esc act on whichever panel is open. HideMainGrid dims and disables the
' main grid while a panel covers it, and ShowMainGrid restores it. BackWorker loads binders and
' formats off the UI thread. Its completion handler then builds the binder lists, the format tree
' and the category tree, and swaps the loading panel for the main grid. Each category carries a
' comma-joined path string, and a format's linked categories are shown by matching those paths
' case-insensitively and ticking the matching checkboxes.
Imports System.ComponentModel
Imports System.Media
Imports System.Reflection
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports GarvarenSharedLibrary
Imports SelnoTix.SharedCode
Imports GARVAREN
Imports GARVAREN.Common

Partial Public Class Options


    ''' <summary>
    ''' Rebuilds the four binder pickers from AllBinders, and is built so it can be called more than
    ''' once. Each list is cleared first, then gets a leading "NONE" entry with an empty Tag, then
    ''' one entry per binder tagged with its ID. Index 0 is therefore always NONE when binders
    ''' exist, and binder N sits at index N+1.
    ''' </summary>
    Private Sub ResetBinderComboBoxes()
        comboBinders.Items.Clear()
        lstCopyTo.Items.Clear()
        lstMoveTo.Items.Clear()
        comboBindersMoveFormat.Items.Clear()

        ' With no binders the lists are left completely empty, without even a NONE entry.
        ' ShowNewFormatGrid and ShowMoveToGridComboGrid check Items.Count before they select
        ' anything.
        If AllBinders.Count > 0 Then
            rowBinderCombo.Height = New GridLength(30)
            stackCopyButton.Visibility = Visibility.Visible

            'make the Move Format menu item in the context menu clickable
            Dim treeContext As ContextMenu = CType(treeMain.Resources("FormatContextMenu"), ContextMenu)
            ' The Move Format item is found by comparing its Uid upper-cased, so the Uid's letter
            ' case in the markup does not matter. Separators and other entries that are not
            ' MenuItem are skipped.
            For Each item As Object In treeContext.Items
                If item.GetType Is GetType(MenuItem) Then
                    Dim mI As MenuItem = CType(item, MenuItem)
                    If mI.Uid.ToString.ToUpper = "mnuMoveFormat".ToUpper() Then
                        mI.IsEnabled = True
                        mI.Visibility = Visibility.Visible
                    End If
                End If
            Next

            ' The NONE entries are told apart from binder entries only by their empty-string Tag,
            ' since binder entries carry the binder ID.
            Dim NoBinder As String = "NONE"

            Dim unbColComboItem As New ComboBoxItem
            unbColComboItem.Content = NoBinder
            unbColComboItem.Tag = ""
            comboBinders.Items.Add(unbColComboItem)

            Dim unbColTextBox As New TextBlock
            unbColTextBox.Text = NoBinder
            unbColTextBox.Tag = ""
            ' The Copy To and Move To lists hold TextBlocks rather than selectable items, so a
            ' choice reaches the code only through the MouseLeftButtonUp handler attached to each
            ' one.
            AddHandler unbColTextBox.MouseLeftButtonUp, AddressOf DropDownCopyFormatSelected
            lstCopyTo.Items.Add(unbColTextBox)

            Dim unbColTextBox2 As New TextBlock
            unbColTextBox2.Text = NoBinder
            unbColTextBox2.Tag = ""
            AddHandler unbColTextBox2.MouseLeftButtonUp, AddressOf DropDownMoveFormatSelected
            lstMoveTo.Items.Add(unbColTextBox2)

            Dim unbMoveFormatCombo As New ComboBoxItem
            unbMoveFormatCombo.Content = NoBinder
            unbMoveFormatCombo.Tag = ""
            comboBindersMoveFormat.Items.Add(unbMoveFormatCombo)


            For Each bind As Binder In AllBinders
                'Make comboBox for choose format's binder
                Dim bindComboItem As ComboBoxItem = New ComboBoxItem
                bindComboItem.Content = bind.Name
                bindComboItem.Tag = bind.ID
                comboBinders.Items.Add(bindComboItem)

                'a TextBox for the Copy To drop down
                Dim bindTextBlock As TextBlock = New TextBlock
                bindTextBlock.Text = bind.Name
                bindTextBlock.Tag = bind.ID
                AddHandler bindTextBlock.MouseLeftButtonUp, AddressOf DropDownCopyFormatSelected
                lstCopyTo.Items.Add(bindTextBlock)

                'a TextBox for the Move To drop down
                Dim bindTextBlock2 As TextBlock = New TextBlock
                bindTextBlock2.Text = bind.Name
                bindTextBlock2.Tag = bind.ID
                AddHandler bindTextBlock2.MouseLeftButtonUp, AddressOf DropDownMoveFormatSelected
                lstMoveTo.Items.Add(bindTextBlock2)

                Dim bindMoveFormatComboItem As New ComboBoxItem
                bindMoveFormatComboItem.Content = bind.Name
                bindMoveFormatComboItem.Tag = bind.ID
                comboBindersMoveFormat.Items.Add(bindMoveFormatComboItem)
            Next
        Else 'all list are empty so don't show them (leave the first, unbinded column unpopulated)
            ' A height of 0 collapses the binder combo row, so no empty space is left where it
            ' was.
            rowBinderCombo.Height = New GridLength(0)
            stackCopyButton.Visibility = Visibility.Hidden

            'make the Move Format menu item in the context menu disabled
            Dim treeContext As ContextMenu = CType(treeMain.Resources("FormatContextMenu"), ContextMenu)
            For Each item As Object In treeContext.Items
                If item.GetType Is GetType(MenuItem) Then
                    Dim mI As MenuItem = CType(item, MenuItem)
                    If mI.Uid.ToString.ToUpper = "mnuMoveFormat".ToUpper() Then
                        mI.IsEnabled = False
                        mI.Visibility = Visibility.Hidden
                    End If
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Opens the new-format panel and preselects a binder. A given bind is matched by comparing the
    ''' item Tag and bind.ID as strings. If no item matches, the previous selection stays. Without
    ''' bind, index 0 is chosen, which is the NONE entry.
    ''' </summary>
    Private Sub ShowNewFormatGrid(Optional bind As Binder = Nothing)
        gridNewFormat.IsEnabled = True
        gridNewFormat.Visibility = Visibility.Visible
        ' IsDefault and IsCancel make Enter and Esc press OK and Cancel. HideNewFormatGrid clears
        ' them again so another panel's buttons can take those keys.
        btnOkNewFormat.IsDefault = True
        btnCancelNewFormat.IsCancel = True

        If comboBinders.Items.Count > 0 Then
            If Not IsNothing(bind) Then
                For Each item As ComboBoxItem In comboBinders.Items
                    If item.Tag.ToString() = bind.ID.ToString() Then
                        comboBinders.SelectedItem = item
                    End If
                Next
            Else
                comboBinders.SelectedIndex = 0
            End If

        End If

        lblNewFormat.Text = "Name of new format:"
        txtNewFormatName.Text = ""
        txtNewFormatName.Focus()
    End Sub

    Private Sub HideNewFormatGrid()
        gridNewFormat.IsEnabled = False
        gridNewFormat.Visibility = Visibility.Hidden
        btnOkNewFormat.IsDefault = False
        btnCancelNewFormat.IsCancel = False
    End Sub

    Private Sub ShowNewBinderGrid()
        gridNewBinder.IsEnabled = True
        gridNewBinder.Visibility = Visibility.Visible
        btnOkNewBinder.IsDefault = True
        btnCancelNewBinder.IsCancel = True

        lblNewBinder.Text = "Name of new binder:"
        txtNewBinderName.Text = ""
        txtNewBinderName.Focus()

    End Sub

    Private Sub HideNewBinderGrid()
        gridNewBinder.IsEnabled = False
        gridNewBinder.Visibility = Visibility.Hidden
        btnOkNewBinder.IsDefault = False
        btnCancelNewBinder.IsCancel = False
    End Sub

    Private Sub ShowRenameFormatGrid(form As Format)
        gridRenameFormat.IsEnabled = True
        gridRenameFormat.Visibility = Visibility.Visible
        btnOkRenameFormat.IsDefault = True
        btnCancelRenameFormat.IsCancel = True
        ' The label shows the current Description and the textbox is prefilled with it, so the
        ' user edits the old name instead of typing from scratch.
        lblRenameFormat.Text = "Rename Format " & form.Description & " - New Name:"
        txtRenameFormat.Text = form.Description
        txtRenameFormat.Focus()
    End Sub

    Private Sub HideRenameFormatGrid()
        gridRenameFormat.IsEnabled = False
        gridRenameFormat.Visibility = Visibility.Hidden
        btnOkRenameFormat.IsDefault = False
        btnCancelRenameFormat.IsCancel = False
    End Sub

    Private Sub ShowRenameBinderGrid(bind As Binder)
        gridRenameBinder.IsEnabled = True
        gridRenameBinder.Visibility = Visibility.Visible
        btnOkRenameBinder.IsDefault = True
        btnCancelRenameBinder.IsCancel = True

        lblRenameBinder.Text = "Rename Binder " & bind.Name & " - New Name:"
        txtRenameBinder.Text = bind.Name
        txtRenameBinder.Focus()


    End Sub

    Private Sub HideRenameBinderGrid()
        gridRenameBinder.IsEnabled = False
        gridRenameBinder.Visibility = Visibility.Hidden
        btnOkRenameBinder.IsDefault = False
        btnCancelRenameBinder.IsCancel = False

    End Sub

    Private Sub ShowDeleteFormatGrid(form As Format)
        gridDeleteFormat.IsEnabled = True
        gridDeleteFormat.Visibility = Visibility.Visible
        btnOkDeleteFormat.IsDefault = True
        btnCancelDeleteFormat.IsCancel = True
        txtDeleteFormat.Text = "Are you sure you want to permanently delete format " & form.Description & "?"
    End Sub

    Private Sub HideDeleteFormatGrid()
        gridDeleteFormat.IsEnabled = False
        gridDeleteFormat.Visibility = Visibility.Hidden
        btnOkDeleteFormat.IsDefault = False
        btnCancelDeleteFormat.IsCancel = False
    End Sub

    Private Sub ShowDeleteBinderGrid(bind As Binder)
        gridDeleteBinder.IsEnabled = True
        gridDeleteBinder.Visibility = Visibility.Visible
        btnOkDeleteBinder.IsDefault = True
        btnCancelDeleteBinder.IsCancel = True
        txtDeleteBinder.Text = "Are you sure you want to permanently delete binder " & bind.Name & "?"
    End Sub

    Private Sub HideDeleteBinderGrid()
        gridDeleteBinder.IsEnabled = False
        gridDeleteBinder.Visibility = Visibility.Hidden
        btnOkDeleteBinder.IsDefault = False
        btnCancelDeleteBinder.IsCancel = False
    End Sub

    ''' <summary>
    ''' Friend, so other classes can call it. The grid stays visible at half opacity and only stops
    ''' taking input; ShowMainGrid resets opacity to 1 and enables it.
    ''' </summary>
    Friend Sub HideMainGrid()
        gridMain.Opacity = 0.5
        gridMain.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Chooses the panel's buttons by whether AdvancedFilterFormatFilter holds a non-blank FFilter.
    ''' With a saved filter, Append and Overwrite are shown, Overwrite is the default and the grid
    ''' has three columns. Without one, only Apply is shown, it is the default and the grid has two
    ''' columns. The sub-grid is then refilled with a new AdvancedFilter that starts with one filter
    ''' row.
    ''' </summary>
    Private Sub ShowAdvancedFilterGrid()
        Dim hasSavedFilters As Boolean = False
        If Not IsNothing(AdvancedFilterFormatFilter) Then
            Dim strFilter As String = AdvancedFilterFormatFilter.FFilter
            ' A filter text of spaces counts as no saved filter, because IsNullOrWhiteSpace is
            ' true for null, empty and whitespace-only strings.
            Dim isNothing As Boolean = (String.IsNullOrEmpty(strFilter) Or String.IsNullOrWhiteSpace(strFilter))
            If isNothing = False Then
                hasSavedFilters = True
            End If
        End If

        If hasSavedFilters Then
            btnAppendAF.IsEnabled = True
            btnOverwriteAF.IsEnabled = True
            btnAppendAF.Visibility = Visibility.Visible
            btnOverwriteAF.Visibility = Visibility.Visible

            btnApplyAF.IsEnabled = False
            btnApplyAF.Visibility = Visibility.Hidden

            btnOverwriteAF.IsDefault = True
            uniformGridAF.Columns = 3

        Else 'no saved filters, so show the Apply button and make that the default button
            btnAppendAF.IsEnabled = False
            btnOverwriteAF.IsEnabled = False
            btnAppendAF.Visibility = Visibility.Hidden
            btnOverwriteAF.Visibility = Visibility.Hidden

            btnApplyAF.IsEnabled = True
            btnApplyAF.Visibility = Visibility.Visible

            btnApplyAF.IsDefault = True

            uniformGridAF.Columns = 2
        End If

        'clear all children of gridAFSub
        gridAFSub.Children.Clear()


        Dim newAF As New AdvancedFilter(SharedCode.Localizer.DocTable, SharedCode.Localizer.IdField)
        gridAFSub.Children.Add(newAF)
        newAF.AddNewFilter()

        btnCancelAF.IsCancel = True

        gridAdvancedFilter.IsEnabled = True
        gridAdvancedFilter.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' All three IsDefault flags are cleared, because either branch of ShowAdvancedFilterGrid may
    ''' have set one.
    ''' </summary>
    Private Sub HideAdvancedFilter()
        btnOverwriteAF.IsDefault = False
        btnAppendAF.IsDefault = False
        btnApplyAF.IsDefault = False
        btnCancelAF.IsCancel = False

        gridAdvancedFilter.IsEnabled = False
        gridAdvancedFilter.Visibility = Visibility.Hidden
    End Sub

    Private Sub ShowCancelGrid()
        gridCancelClose.IsEnabled = True
        gridCancelClose.Visibility = Visibility.Visible
    End Sub

    Private Sub HideCancelGrid()
        gridCancelClose.IsEnabled = False
        gridCancelClose.Visibility = Visibility.Hidden
    End Sub

    Private Sub ShowMainGrid()
        gridMain.Opacity = 1
        gridMain.IsEnabled = True
        gridMain.Visibility = Visibility.Visible

    End Sub

    Private Sub ShowLoadCatsGrid()
        gridLoadCategories.IsEnabled = True
        gridLoadCategories.Visibility = Visibility.Visible
    End Sub

    Private Sub HideLoadCatsGrid()
        gridLoadCategories.IsEnabled = False
        gridLoadCategories.Visibility = Visibility.Hidden
    End Sub

    Private Sub HideBeginGrid()
        gridBegin.IsEnabled = False
        gridBegin.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Index 0 is the NONE entry that ResetBinderComboBoxes adds first, so the panel opens with no
    ''' binder chosen.
    ''' </summary>
    Private Sub ShowMoveToGridComboGrid()
        gridMoveFormat.IsEnabled = True
        gridMoveFormat.Visibility = Visibility.Visible

        If comboBindersMoveFormat.Items.Count > 0 Then
            comboBindersMoveFormat.SelectedIndex = 0
        End If

    End Sub


    Private Sub HideMoveToGridComobGrid()
        gridMoveFormat.IsEnabled = False
        gridMoveFormat.Visibility = Visibility.Hidden
    End Sub

    Private Sub ShowCopyToGrid()
        gridCopyTo.IsEnabled = True
        gridCopyTo.Visibility = Visibility.Visible

    End Sub

    Private Sub HideCopyToGrid()
        gridCopyTo.IsEnabled = False
        gridCopyTo.Visibility = Visibility.Hidden
    End Sub

    Private Sub ShowMoveToGrid()
        gridMoveTo.IsEnabled = True
        gridMoveTo.Visibility = Visibility.Visible
    End Sub

    Private Sub HideMoveTogrid()
        gridMoveTo.IsEnabled = False
        gridMoveTo.Visibility = Visibility.Hidden
    End Sub


    ''' <summary>
    ''' Cancels closing in two cases. If CloseWithoutChecking is False and Save All is enabled, the
    ''' unsaved-changes panel opens. Otherwise, unless CloseWithDupFormats is set, the window stays
    ''' open when ShouldShowFormatsWithSameFormatList returns True and the duplicate-formats panel
    ''' opens. With unsaved changes the duplicate check is not reached on that attempt.
    ''' </summary>
    Private Sub Options_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If CloseWithoutChecking = False Then
            'check for unsaved changes
            If btnSaveAll.IsEnabled = True Then
                e.Cancel = True
                HideMainGrid()
                ShowCancelGrid()
            Else

                If Not CloseWithDupFormats AndAlso ShouldShowFormatsWithSameFormatList() Then
                    e.Cancel = True
                    HideMainGrid()
                    ShowDupFormatsGrid()
                End If
            End If
        Else
            If Not CloseWithDupFormats AndAlso ShouldShowFormatsWithSameFormatList() Then
                e.Cancel = True
                HideMainGrid()
                ShowDupFormatsGrid()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Cancelling the close sends the user back to the main grid, with the first unsaved item
    ''' selected so they can find it.
    ''' </summary>
    Private Sub btnCancelClose_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelClose.Click
        'highlight first grouphead or format with unsaved changes
        HighlightUnsavedChanges()
        HideCancelGrid()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' Selects the first changed item in tree order. A binder that has changed wins over its own
    ''' formats; otherwise the first changed format is picked. Every binder is still visited so each
    ''' can be expanded if it holds a changed format and collapsed if not. Unbound formats are
    ''' searched only when nothing was found under a binder. Example: binder A unchanged with
    ''' changed format A2, then binder B changed: A2 is selected and A expanded; B is not selected.
    ''' </summary>
    Private Sub HighlightUnsavedChanges()
        Dim foundFirst As Boolean = False
        For Each bind As Binder In AllBinders
            If foundFirst = False AndAlso bind.HasChanged = True Then
                bind.MyTreeITem.IsSelected = True
                foundFirst = True
            End If

            Dim anyFormatUnsaved As Boolean = False
            For Each form As Format In bind.MyFormats
                If form.HasChanged = True Then
                    anyFormatUnsaved = True
                    If foundFirst = True Then

                    Else
                        form.MyTreeItem.IsSelected = True
                        foundFirst = True
                    End If

                    ' Stopping at the first changed format is enough, because one changed format
                    ' already decides both the expansion and the selection for this binder.
                    Exit For
                End If
            Next

            If anyFormatUnsaved Then
                Log.Write("Binder " & bind.Name & " expanded because a format has changed...")
                bind.MyTreeITem.IsExpanded = True
            Else
                bind.MyTreeITem.IsExpanded = False
            End If

        Next

        If foundFirst = False Then
            For Each form As Format In FormatsWithoutBinders
                If form.HasChanged = True Then
                    form.MyTreeItem.IsSelected = True
                    Exit For
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' The flag makes Options_Closing skip the unsaved-changes check. The duplicate-format check in
    ''' the Else branch still runs and can cancel the close.
    ''' </summary>
    Private Sub btnCloseNoSave_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseNoSave.Click
        CloseWithoutChecking = True
        Me.Close()
    End Sub


    ''' <summary>
    ''' Runs on the worker thread and only loads data, binders first and then formats. Any exception
    ''' thrown here reaches RunWorkerCompleted as e.Error instead of crashing the window.
    ''' </summary>
    Private Sub BackWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles BackWorker.DoWork
        Log.TraceStart(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, "")

        'load the binder list
        Log.WriteDebug("Clearing category properties")
        Application.ClearCategoryLoadedInTreeValue()
        Log.WriteDebug("Loading Binders")
        LoadBinderCollection()

        'load the format list
        Log.WriteDebug("Loading formats")
        LoadFormatCollection()

        Log.WriteDebug("Loading categories")
        Log.WriteDebug("Top Categories Count: " & Application.TopCategories.Count)

        Log.TraceEnd(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    ''' <summary>
    ''' Raised once the background load has finished. On error it stops the spinner, reports the
    ''' message and sets both bypass flags, so Options_Closing cannot cancel the close that follows.
    ''' On success the UI is built in order: the binder lists, then the format tree, then the
    ''' category tree, then the first tree item is selected and the loading panel is replaced by the
    ''' main grid.
    ''' </summary>
    Private Sub BackWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BackWorker.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            Log.Write("Loading binders and formats failed: " & e.Error.ToString())
            mySpinner.EndStoryboard()
            MessageBox.Show("Binders and formats could not be loaded: " & e.Error.Message, "Options", MessageBoxButton.OK, MessageBoxImage.Error)
            CloseWithoutChecking = True
            CloseWithDupFormats = True
            Me.Close()
            Exit Sub
        End If

        Log.Write("Loading binder combo boxes")

        ResetBinderComboBoxes()

        Log.Write("Loading tree")

        LoadTree()

        'default category properties background, border to transparent
        Log.Write("Loading top two layers of category tree")
        CategoryTree.Background = Brushes.Transparent
        CategoryTree.BorderBrush = Brushes.Transparent


        LoadTopTwoLayersOfCategoryTree()

        'select the first format or binder in the tree
        Log.Write("Selecting first format or binder")
        If treeMain.Items.Count > 0 Then
            ' Only the first top-level item is tried. The loop exits after it whether or not
            ' selecting it throws, and any exception just leaves nothing selected.
            For Each item As TreeViewItem In treeMain.Items
                Try
                    item.IsSelected = True
                    Exit For
                Catch ex As Exception
                    Exit For
                End Try
            Next
        End If


        Log.Write("Done loading")


        'turn off spinner
        mySpinner.EndStoryboard()


        'end of loading
        HideBeginGrid()
        ShowMainGrid()

        ' Turning Topmost on and then off brings the window to the front after loading, without
        ' keeping it above other windows.
        Me.Topmost = True
        Me.Topmost = False


    End Sub

    ''' <summary>
    ''' Unticks the category tree before another format's links are shown.
    ''' </summary>
    Private Sub ClearAllLinkedCategories()
        For Each item As TreeViewItem In CategoryTree.Items
            ClearTree(item)
        Next

    End Sub

    Private Sub ClearTree(tItem As TreeViewItem)
        ' Assumes every header is the CheckBox built in LoadTopTwoLayersOfCategoryTree or
        ' LoadCatChildren. IsChecked is nullable, so "= True" is False for an indeterminate box.
        Dim cBox As CheckBox = CType(tItem.Header, CheckBox)
        If cBox.IsChecked = True Then
            cBox.IsChecked = False

            'loop through all tree itmes under this parent item
            For Each item As TreeViewItem In tItem.Items
                ClearTree(item)
            Next

        End If
    End Sub

    ''' <summary>
    ''' True only while LoadLinkedCategories runs. During that time checkboxes are changed by code,
    ''' and their Checked and Unchecked events fire all the same.
    ''' </summary>
    Private Property LoadingLinkedCategories As Boolean

    Friend Sub LoadLinkedCategories(thisFormat As Format)
        LoadingLinkedCategories = True
        'start by clearing all the linked categories in the tree
        ClearAllLinkedCategories()


        ' A format with no linked categories just leaves the tree fully cleared.
        If thisFormat.LinkedCategories.Count > 0 Then
            For Each item As TreeViewItem In CategoryTree.Items
                LoadLinkedCategories(item, thisFormat)
            Next


        End If

        LoadingLinkedCategories = False
    End Sub

    ''' <summary>
    ''' For one tree item, tries each linked string and stops at the first match. CheckIfLinkedCat
    ''' recurses into the children only of a matched item, so a path is found only if every prefix
    ''' of it is also linked. Example: with {"Music","Music,Jazz"}, Music matches and its child
    ''' "Music,Jazz" is reached and ticked. With {"Music,Jazz"} alone, Music does not match and Jazz
    ''' is never checked.
    ''' </summary>
    Private Sub LoadLinkedCategories(tItem As TreeViewItem, thisFormat As Format)
        For Each linkedCat As String In thisFormat.LinkedCategories
            If CheckIfLinkedCat(linkedCat, tItem, thisFormat) Then
                Exit Sub
            End If
        Next

    End Sub

    Private Function CheckIfLinkedCat(linkedCat As String, objTree As TreeViewItem, thisFormat As Format) As Boolean
        Dim retVal As Boolean = False

        Dim cat As Category = CType(objTree.Tag, Category)
        Dim cBox As CheckBox = CType(objTree.Header, CheckBox)

        ' Both sides are upper-cased, so "music,jazz" matches "Music,Jazz".
        If cat.MyLinkedString.ToUpper = linkedCat.ToUpper Then
            cBox.IsChecked = True
            retVal = True

            'loop through all tree itmes under this parent item
            For Each item As TreeViewItem In objTree.Items
                LoadLinkedCategories(item, thisFormat)
            Next

        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Builds one tree item per top category. Each has a checkbox holding a CategoryLabel with the
    ''' name and grandchild count, the shared style, an Expanded handler, and a context menu to
    ''' select all descendants. LoadCatChildren is called before the item is added, so the second
    ''' level is already present.
    ''' </summary>
    Private Sub LoadTopTwoLayersOfCategoryTree()

        For Each mc As Category In Application.TopCategories



            Dim cBox As New CheckBox
            cBox.HorizontalContentAlignment = HorizontalAlignment.Stretch

            Dim cLabel As New CategoryLabel
            cLabel.txtName.Text = mc.Name
            cLabel.txtGC.Text = "(" & mc.NumberOfGrandChilren & " Grandchildren)"
            cBox.Content = cLabel

            ' A top category's path is just its name. This must be set before LoadCatChildren,
            ' which builds each child's path by appending to it.
            mc.MyLinkedString = mc.Name
            cBox.Tag = mc

            AddHandler cBox.Checked, AddressOf CategoryChecked
            AddHandler cBox.Unchecked, AddressOf CategoryUnChecked

            Dim tIem As New TreeViewItem
            tIem.Style = FindResource("TreeViewItemStyle2")
            tIem.Tag = mc
            tIem.Header = cBox

            AddHandler tIem.Expanded, AddressOf TreeItemExpanded

            'add context menu and items
            Dim treeTopContext As New ContextMenu
            Dim treeTopSelectAllCats As New MenuItem
            treeTopSelectAllCats.Header = "Select this node and all descendants"
            ' The menu item's Tag holds its tree item, which is how SelectAllCats_Click finds the
            ' category it was opened on.
            treeTopSelectAllCats.Tag = tIem
            AddHandler treeTopSelectAllCats.Click, AddressOf SelectAllCats_Click

            treeTopContext.Items.Add(treeTopSelectAllCats)


            'add menu to tree item
            tIem.ContextMenu = treeTopContext


            ' Must be set before LoadCatChildren, which adds the child items to
            ' cat.MyTreeViewItem.
            mc.MyTreeViewItem = tIem

            LoadCatChildren(mc)

            CategoryTree.Items.Add(tIem)

        Next
    End Sub

    ''' <summary>
    ''' Creates the child items only once, guarded by ChildrenLoadedInTree, and builds each child's
    ''' path from its parent. Example: "Music" gives child "Music,Jazz" and grandchild
    ''' "Music,Jazz,Bebop". checkAll ticks this category and adds its path to SelectedFormat.
    ''' ExpandTreeItem expands it. ContinueDownTree repeats the call with the same options for every
    ''' descendant.
    ''' </summary>
    Private Sub LoadCatChildren(cat As Category, Optional checkAll As Boolean = False, Optional ContinueDownTree As Boolean = False, Optional ExpandTreeItem As Boolean = False)
        If cat.ChildrenLoadedInTree = False Then
            Log.WriteDebug("LoadCatChildren: " & cat.Name)

            For Each myCat As Category In cat.MyChildren
                Dim cBox As New CheckBox
                cBox.HorizontalContentAlignment = HorizontalAlignment.Stretch

                Dim cLabel As New CategoryLabel
                cLabel.txtName.Text = myCat.Name
                cLabel.txtGC.Text = "(" & myCat.NumberOfGrandChilren & " Grandchildren)"
                cBox.Content = cLabel

                myCat.MyLinkedString = cat.MyLinkedString & "," & myCat.Name
                cBox.Tag = myCat

                AddHandler cBox.Checked, AddressOf CategoryChecked
                AddHandler cBox.Unchecked, AddressOf CategoryUnChecked

                Dim tIem As New TreeViewItem
                tIem.Style = FindResource("TreeViewItemStyle2")
                tIem.Tag = myCat
                tIem.Header = cBox
                AddHandler tIem.Expanded, AddressOf TreeItemExpanded

                'add context menu and items
                Dim treeTopContext As New ContextMenu
                Dim treeTopSelectAllCats As New MenuItem
                treeTopSelectAllCats.Header = "Select this node and all descendants"
                treeTopSelectAllCats.Tag = tIem
                AddHandler treeTopSelectAllCats.Click, AddressOf SelectAllCats_Click

                treeTopContext.Items.Add(treeTopSelectAllCats)


                'add menu to tree item
                tIem.ContextMenu = treeTopContext

                myCat.MyTreeViewItem = tIem

                cat.MyTreeViewItem.Items.Add(tIem)

            Next
            ' Set only after all children have been added. Later calls skip the loop, so repeated
            ' expands or a descendant walk never add the same items twice.
            cat.ChildrenLoadedInTree = True

        End If

        If checkAll Then
            Dim cBox As CheckBox = CType(cat.MyTreeViewItem.Header, CheckBox)
            cBox.IsChecked = True
            SelectedFormat.AddToLinkedCategories(cat.MyLinkedString)
        End If

        If ExpandTreeItem Then
            cat.MyTreeViewItem.IsExpanded = True
        End If

        If ContinueDownTree Then
            For Each myCat As Category In cat.MyChildren
                LoadCatChildren(myCat, checkAll, ContinueDownTree, ExpandTreeItem)
            Next

            ' Marked only when the walk goes down through this category.
            cat.MyTreeItemExpandedAtLeastOnce = True

        End If


    End Sub

    ''' <summary>
    ''' CatToWalk and TreeItemToWalk hand the clicked category and tree item to
    ''' BackgroundSelectCategories. They are set before RunWorkerAsync starts it.
    ''' </summary>
    Private Property CatToWalk As Category

    Private Property TreeItemToWalk As TreeViewItem

    ''' <summary>
    ''' Handles "Select this node and all descendants". It resolves the category from the tree item
    ''' stored in the menu's Tag. It then dims the main grid and shows the loading panel while
    ''' BackgroundSelectCategories runs.
    ''' </summary>
    Private Sub SelectAllCats_Click(sender As Object, e As RoutedEventArgs)

        Dim treeIem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
        Dim cat As Category = GetCategoryFromTreeViewItem(treeIem)
        CatToWalk = cat
        TreeItemToWalk = treeIem
        HideMainGrid()
        ShowLoadCatsGrid()
        BackgroundSelectCategories.RunWorkerAsync()

    End Sub


    Private Property SkipTreeItemExpandingEvent As Boolean


End Class
