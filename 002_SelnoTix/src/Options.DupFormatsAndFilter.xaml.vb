' Runs the Options window's overlay grids: the duplicate format list, the prompt to expand every
' category, and the advanced filter editor. Each Show/Hide pair switches a grid's visibility and
' enabled state, and sets or clears which of its buttons answers Enter and Escape; handlers that
' hide an overlay then call ShowMainGrid. The duplicate list is read through late-bound ADODB
' objects, copied into a DataTable by an OleDbDataAdapter and bound to the grid, which bands its
' rows by format name. Category work walks the tree on a BackgroundWorker and builds the tree
' items in the completion handler. The advanced filter buttons write into the FormatFilter that
' ShowAdvancedFilter stored.
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports SharedCode

Partial Public Class Options
    Inherits System.Windows.Window

    ''' <summary>
    ''' Each step has its own Try, and its Catch closes and releases only what earlier steps opened,
    ''' logs the error and exits. The grid's ItemsSource is therefore replaced only when every step
    ''' succeeds; any failure leaves the old rows in place. The ADODB objects are typed as Object
    ''' and created by ProgID, so all their calls are late-bound.
    ''' </summary>
    Private Sub RefreshDupFormatsDataGrid()
        'refresh the data grid to get the new list of duplicate formats
        Dim DupFormatsCon As Object, DupFormatsRec As Object, DupFormatsDa As System.Data.OleDb.OleDbDataAdapter, _
            DupFormatsDt As DataTable
        Try
            DupFormatsCon = CreateObject("ADODB.Connection")
            DupFormatsRec = CreateObject("ADODB.Recordset")
        Catch ex As Exception
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to create ADODB objects")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try
        Try
            ' The connection string comes from MyMwPdmApi, so this list reads the same database
            ' that object uses.
            DupFormatsCon.Open(MyMwPdmApi.ConnStr)
        Catch ex As Exception
            DupFormatsRec = Nothing
            DupFormatsCon = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to open connection")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try
        Try
            DupFormatsRec.Open(DupFormatsQuery, DupFormatsCon)
        Catch ex As Exception
            DupFormatsCon.Close()
            DupFormatsRec = Nothing
            DupFormatsCon = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to run query: " & DupFormatsQuery)
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try
        Try
            DupFormatsDa = New System.Data.OleDb.OleDbDataAdapter
        Catch ex As Exception
            DupFormatsRec.Close()
            DupFormatsCon.Close()
            DupFormatsRec = Nothing
            DupFormatsCon = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to create new data adapter")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try
        Try
            DupFormatsDt = New System.Data.DataTable
        Catch ex As Exception
            DupFormatsDa = Nothing
            DupFormatsRec.Close()
            DupFormatsCon.Close()
            DupFormatsRec = Nothing
            DupFormatsCon = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to create new data table")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try
        Try
            ' This Fill overload takes an ADO Recordset and copies its rows into the DataTable.
            ' The grid then holds only the DataTable's view and no longer needs the recordset or
            ' connection, which are closed at the end.
            DupFormatsDa.Fill(DupFormatsDt, DupFormatsRec)
        Catch ex As Exception
            DupFormatsDt = Nothing
            DupFormatsDa = Nothing
            DupFormatsRec.Close()
            DupFormatsCon.Close()
            DupFormatsRec = Nothing
            DupFormatsCon = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to fill data table")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try
        Try
            dGridDupFormats.ItemsSource = DupFormatsDt.DefaultView
        Catch ex As Exception
            DupFormatsDt = Nothing
            DupFormatsDa = Nothing
            DupFormatsRec.Close()
            DupFormatsCon.Close()
            DupFormatsRec = Nothing
            DupFormatsCon = Nothing
            Log.Write("ERROR: RefreshDupFormatsDataGrid: Unable to set grid data source")
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try
        DupFormatsRec.Close()
        DupFormatsCon.Close()
        DupFormatsRec = Nothing
        DupFormatsCon = Nothing
    End Sub

    ''' <summary>
    ''' The refresh runs before the grid appears, so its rows are current when it is shown. If the
    ''' refresh fails, the grid still opens with whatever rows it held before. While it is shown,
    ''' Escape triggers the cancel button and Enter triggers close-without-save.
    ''' </summary>
    Private Sub ShowDupFormatsGrid()
        'show the datagrid that shows the duplicate format names
        RefreshDupFormatsDataGrid()
        Me.gridDupFormats.Visibility = Visibility.Visible
        Me.gridDupFormats.IsEnabled = True
        Me.btnCancelCloseDupFormats.IsCancel = True
        Me.btnCloseNoSaveDupFormats.IsDefault = True
    End Sub

    ''' <summary>
    ''' Clearing IsCancel and IsDefault keeps the collapsed grid's buttons from taking Enter or
    ''' Escape away from other grids.
    ''' </summary>
    Private Sub HideDupFormatsGrid()
        'hide the datagrid that shows the duplicate format names
        Me.gridDupFormats.Visibility = Visibility.Collapsed
        Me.gridDupFormats.IsEnabled = False
        Me.btnCancelCloseDupFormats.IsCancel = False
        Me.btnCloseNoSaveDupFormats.IsDefault = False
    End Sub

    ''' <summary>
    ''' The temporary duplicate-formats table is dropped if it exists. The flag is set before Close,
    ''' so it is already in place when the window's closing events run.
    ''' </summary>
    Private Sub btnCloseNoSaveDupFormats_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCloseNoSaveDupFormats.Click
        'We are done with options and are closing.
        If DBConnection.TableExists(DupFormatsTable) Then Application.DropTable(DupFormatsTable)
        CloseWithDupFormats = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Drops the same temporary table, but returns to the main options grid instead of closing the
    ''' window.
    ''' </summary>
    Private Sub btnCancelCloseDupFormats_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancelCloseDupFormats.Click
        'Cancel out of closing the options dlg because of possible Dup formats.
        If DBConnection.TableExists(DupFormatsTable) Then Application.DropTable(DupFormatsTable)
        HideDupFormatsGrid()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' Finds the text of row number LoadingRowNumber (counted from 1) by walking every item, and
    ''' reads its third column (index 2). After the loop, RowCount is the item count plus one.
    ''' Compared case-insensitively with the previous row, a change flips the band colour. Example:
    ''' with IsWhite True and formats "A", "a", "B", the rows come out gray, gray, white. Rows with
    ''' the same name therefore share a colour.
    ''' </summary>
    Private Sub dGridDupFormats_LoadingRow(sender As Object, e As System.Windows.Controls.DataGridRowEventArgs) Handles dGridDupFormats.LoadingRow
        Dim Changed As Boolean, RowCount As Long, RowVal As String
        Changed = False
        RowCount = 1
        RowVal = ""
        For Each dataRow As DataRowView In Me.dGridDupFormats.Items
            If RowCount = LoadingRowNumber Then
                RowVal = dataRow(2).ToString
            End If
            RowCount = RowCount + 1
        Next
        Log.Write("Loading Row (" & LoadingRowNumber & "): Format: " & RowVal & vbTab & "Last Format: " & LastRowVal)
        If RowVal.ToUpper <> LastRowVal.ToUpper Then Changed = True

        If IsWhite Then
            If Changed Then
                e.Row.Background = New SolidColorBrush(Colors.LightGray)
                IsWhite = False
            Else
                e.Row.Background = New SolidColorBrush(Colors.White)
            End If
        Else
            If Changed Then
                e.Row.Background = New SolidColorBrush(Colors.White)
                IsWhite = True
            Else
                e.Row.Background = New SolidColorBrush(Colors.LightGray)
            End If
        End If
        ' When the counter reaches RowCount, the last item has loaded. Every header's underscores
        ' are then doubled so WPF shows them as text instead of treating them as access-key
        ' markers.
        LoadingRowNumber = LoadingRowNumber + 1
        If LoadingRowNumber = RowCount Then
            For Each col As DataGridColumn In Me.dGridDupFormats.Columns
                Dim DGColHeader As String = col.Header.ToString
                col.Header = Replace(DGColHeader, "_", "__")
            Next
        End If

        ' Kept for the next LoadingRow call, which compares its own format against it.
        LastRowVal = RowVal
    End Sub

    Private Sub dGridDupFormats_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles dGridDupFormats.Loaded

    End Sub

    ''' <summary>
    ''' Runs on every close, whichever button caused it, saving the global options and this window's
    ''' position.
    ''' </summary>
    Private Sub Options_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Application.MyGlobalOpts.SaveOptions()
        WinPositions.SaveWindowPosition(Me)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after the background walk has finished, so tree items can be created
    ''' and checked here. LoadingLinkedCategories is True only while the tree is loaded and its
    ''' parents are checked. The selected format is then marked as changed.
    ''' </summary>
    Private Sub BackgroundSelectCategories_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundSelectCategories.RunWorkerCompleted
        Log.TraceStart(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString, "")
        LoadingLinkedCategories = True
        LoadAllCatsIntoTreeAndCheck(CatToWalk, TreeItemToWalk)
        CheckParents(CatToWalk, True, True)
        LoadingLinkedCategories = False
        SelectedFormat.HasChanged = True
        HideLoadCatsGrid()
        ShowMainGrid()
        Log.TraceEnd(Me.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString, "")
    End Sub

    ''' <summary>
    ''' Recursively checks this item and every descendant item, adding each category's linked string
    ''' to the selected format. Each header must be a CheckBox whose Tag is a Category, or the CType
    ''' casts throw.
    ''' </summary>
    Private Sub CheckAll(ByVal tItem As TreeViewItem)
        Dim cb As CheckBox = CType(tItem.Header, CheckBox)
        Dim Cat As Category = CType(cb.Tag, Category)
        cb.IsChecked = True
        SelectedFormat.AddToLinkedCategories(Cat.MyLinkedString)
        For Each myItem As TreeViewItem In tItem.Items
            CheckAll(myItem)
        Next
    End Sub

    ''' <summary>
    ''' Loads the children of each direct subcategory and marks each subcategory, and this category,
    ''' as expanded at least once. It then checks this category's own box and adds its link.
    ''' </summary>
    Private Sub LoadAllCatsIntoTreeAndCheck(ByVal cat As Category, ByVal tItem As TreeViewItem)
        For Each subCat As Category In cat.MyChildren
            LoadCatChildren(subCat, True, True, False)
            subCat.MyTreeItemExpandedAtLeastOnce = True
        Next
        Dim cb As CheckBox = CType(tItem.Header, CheckBox)
        cb.IsChecked = True
        SelectedFormat.AddToLinkedCategories(cat.MyLinkedString)
        cat.MyTreeItemExpandedAtLeastOnce = True
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; it touches only Category objects and no controls.
    ''' </summary>
    Private Sub BackgroundSelectCategories_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundSelectCategories.DoWork
        WalkDownCategoryTree(CatToWalk)
    End Sub

    ''' <summary>
    ''' Visits every descendant through MyChildren, depth-first. The recursion depth equals the
    ''' depth of the category tree.
    ''' </summary>
    Private Sub WalkDownCategoryTree(ByVal cat As Category)
        For Each subCat As Category In cat.MyChildren
            WalkDownCategoryTree(subCat)
        Next
    End Sub

    Private Sub HideConfirmWalkTreeGrid()
        'hide the grid that asks to expand all categories
        Me.btnYesExpandCategories.IsDefault = False
        Me.btnNoExpandCategories.IsCancel = False
        Me.gridConfirmExpandCategories.IsEnabled = False
        Me.gridConfirmExpandCategories.Visibility = Visibility.Collapsed
    End Sub

    Friend Sub ShowConfirmWalkTreeGrid()
        'show the grid that asks to expand all categories
        Me.gridConfirmExpandCategories.IsEnabled = True
        Me.gridConfirmExpandCategories.Visibility = Visibility.Visible
        Me.btnYesExpandCategories.IsDefault = True
        Me.btnNoExpandCategories.IsCancel = True
    End Sub

    Private Sub btnNoExpandCategories_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnNoExpandCategories.Click
        HideConfirmWalkTreeGrid()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' The loading grid is shown before the worker starts, so it covers the window while the walk
    ''' runs. RunWorkerAsync throws if the worker is already busy.
    ''' </summary>
    Private Sub btnYesExpandCategories_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnYesExpandCategories.Click
        HideConfirmWalkTreeGrid()
        ShowLoadCatsGrid()
        BackgroundExpandCategories.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Only top-level items are collapsed; nested items keep their own IsExpanded value.
    ''' </summary>
    Friend Sub CollapseCategories()
        For Each myItem As TreeViewItem In CategoryTree.Items
            myItem.IsExpanded = False
        Next
    End Sub

    Private Sub BackgroundExpandCategories_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundExpandCategories.DoWork
        For Each TopCat As Category In Application.TopCategories
            WalkDownCategoryTree(TopCat)
        Next
    End Sub

    ''' <summary>
    ''' The expanding handler is skipped while LoadCatChildren builds the items for every top
    ''' category. The flag is cleared afterwards so user expansions are handled again.
    ''' </summary>
    Private Sub BackgroundExpandCategories_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundExpandCategories.RunWorkerCompleted
        SkipTreeItemExpandingEvent = True
        For Each TopCat As Category In Application.TopCategories
            LoadCatChildren(TopCat, False, True, True)
        Next
        SkipTreeItemExpandingEvent = False
        'the deeper items were built with TreeItemExpanded skipped, so tick their links here
        LoadLinkedCategories(SelectedFormat)
        HideLoadCatsGrid()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' The target filter must be stored before the grid appears, because the Append, Apply and
    ''' Overwrite handlers write into it.
    ''' </summary>
    Friend Sub ShowAdvancedFilter(ByVal ff As FormatFilter)
        AdvancedFilterFormatFilter = ff
        HideMainGrid()
        ShowAdvancedFilterGrid()
    End Sub

    Private Sub btnCancelAF_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancelAF.Click
        HideAdvancedFilter()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' Expects the first child of gridAFSub to be the AdvancedFilter control; any other child makes
    ''' the cast throw.
    ''' </summary>
    Private Function GetAdvancedFilterValue() As String
        Dim myAF As AdvancedFilter = CType(gridAFSub.Children(0), AdvancedFilter)
        Return myAF.GetFullFilter()
    End Function

    ''' <summary>
    ''' A blank or whitespace-only result leaves the filter unchanged. Otherwise both parts are
    ''' wrapped and joined: an existing "Size &gt; 1" plus "Name LIKE 'A%'" becomes "(Size &gt; 1)
    ''' AND (Name LIKE 'A%')".
    ''' </summary>
    Private Sub btnAppendAF_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAppendAF.Click
        Dim FilterToAdd As String
        FilterToAdd = GetAdvancedFilterValue()
        If Not String.IsNullOrEmpty(FilterToAdd) And Not String.IsNullOrWhiteSpace(FilterToAdd) Then
            AdvancedFilterFormatFilter.FFilter = "(" & AdvancedFilterFormatFilter.FFilter & ") AND (" & FilterToAdd & ")"
        End If
        HideAdvancedFilter()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' A non-blank result replaces the whole filter; a blank one keeps the current filter.
    ''' </summary>
    Private Sub btnApplyAF_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnApplyAF.Click
        Dim FilterToAdd As String
        FilterToAdd = GetAdvancedFilterValue()
        If Not String.IsNullOrEmpty(FilterToAdd) And Not String.IsNullOrWhiteSpace(FilterToAdd) Then
            AdvancedFilterFormatFilter.FFilter = FilterToAdd
        End If
        HideAdvancedFilter()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' Replaces the filter in the same way as Apply, and also leaves it unchanged when the result
    ''' is blank.
    ''' </summary>
    Private Sub btnOverwriteAF_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOverwriteAF.Click
        Dim FilterToAdd As String
        FilterToAdd = GetAdvancedFilterValue()
        If Not String.IsNullOrEmpty(FilterToAdd) And Not String.IsNullOrWhiteSpace(FilterToAdd) Then
            AdvancedFilterFormatFilter.FFilter = FilterToAdd
        End If
        HideAdvancedFilter()
        ShowMainGrid()
    End Sub

End Class
