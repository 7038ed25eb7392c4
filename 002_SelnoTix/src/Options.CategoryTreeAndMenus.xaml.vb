' Lazily loads the category tree in the options window and handles the binder and format context
' menus. The first time a category item is expanded, the category and its item are parked in
' CatToExpand and TreeItemToExpand, and the main grid is swapped for a loading grid. A
' BackgroundWorker then runs, and its completion handler fills in the next level and re-applies
' linked categories with LoadingLinkedCategories raised, so the check handlers leave
' SelectedFormat alone. Menu handlers mostly go through the Start* methods, which hide the main
' grid and show a confirmation grid, parking the target in UsingFormat or UsingBinder. Copying a
' format is done directly and then rebuilds the tree.
Imports GarvarenToolsConfig
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Imaging
Imports SelnoTix.SharedCode

Partial Public Class Options
    Inherits System.Windows.Window

#Region "Categories Treeview"
    'Here we handle all things for the Treeview that holds categories - expanding tree items and checked/unchecked items.
    Private Sub TreeItemExpanded(sender As Object, e As RoutedEventArgs)
        ' SkipTreeItemExpandingEvent lets other code expand items without triggering the lazy load
        ' below.
        If SkipTreeItemExpandingEvent = False Then
            Log.WriteDebug("In TreeItemExpanded")
            Dim TreeItem As TreeViewItem = Nothing
            Try
                ' A failed cast is logged and leaves TreeItem as Nothing, so the rest of the
                ' handler is skipped instead of throwing out of the routed event.
                TreeItem = CType(sender, TreeViewItem)
            Catch ex As Exception
                TreeItem = Nothing
                Log.WriteError(ex, "Unable to get tree item from sender")
            End Try
            If Not IsNothing(TreeItem) Then
                ' The Category object is carried in the TreeViewItem's Tag; the same
                ' item-to-category link is used by the check handlers and CheckParents.
                Dim cat As Category = GetCategoryFromTreeViewItem(TreeItem)
                'Load category children in background worker if the category has never been expanded.
                Log.Write("Expanded: " & cat.Name & " Has expanded before: " & cat.MyTreeItemExpandedAtLeastOnce)
                ' The flag is only set in RunWorkerCompleted, so a category goes through the
                ' loader once and later expansions just show what is already there.
                If Not cat.MyTreeItemExpandedAtLeastOnce Then
                    ' The worker handlers take no arguments from here; they read these two
                    ' properties, so only one pending expansion can be held at a time.
                    CatToExpand = cat
                    TreeItemToExpand = TreeItem
                    ' The loading grid covers the tree until RunWorkerCompleted swaps the grids
                    ' back.
                    HideMainGrid()
                    ShowLoadCatsGrid()
                    BackgroundCategories.RunWorkerAsync()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' DoWork runs off the UI thread and only logs direct child counts. WPF controls can only be
    ''' changed on their own thread, which is why the real loading is left for RunWorkerCompleted.
    ''' </summary>
    Private Sub BackgroundCategories_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundCategories.DoWork
        'Nothing to target here since we are going to load the categories and children based on number of direct children,
        'Not all the descendants
        For Each cat As Category In CatToExpand.MyChildren
            Log.Write(String.Format("Category: {0} Child Count: {1}", cat.Name, cat.MyChildren.Count))
        Next
    End Sub

    Private Sub BackgroundCategories_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundCategories.RunWorkerCompleted
        ' RunWorkerCompleted is raised back on the starting (UI) thread, so tree items can be
        ' built here; each direct child gets its own children loaded, one level below the expanded
        ' item.
        For Each cat As Category In CatToExpand.MyChildren
            LoadCatChildren(cat, False, False, False)
        Next
        ' Set only after the children are loaded, so TreeItemExpanded will not queue this category
        ' again.
        CatToExpand.MyTreeItemExpandedAtLeastOnce = True

        ' While this flag is True, CategoryChecked and CategoryUnChecked ignore any IsChecked
        ' changes, so applying the format's linked categories does not edit the format or mark it
        ' HasChanged.
        LoadingLinkedCategories = True
        ' Only the expanded item's direct child items are matched against SelectedFormat.
        For Each TreeItem As TreeViewItem In TreeItemToExpand.Items
            LoadLinkedCategories(TreeItem, SelectedFormat)
        Next
        LoadingLinkedCategories = False

        ' Undoes the grid swap done in TreeItemExpanded.
        HideLoadCatsGrid()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' Written by TreeItemExpanded and read by both BackgroundCategories handlers.
    ''' </summary>
    Private Property CatToExpand As Category
        Get
            Return _CatToExpand
        End Get
        Set(value As Category)
            _CatToExpand = value
        End Set
    End Property

    ''' <summary>
    ''' Paired with CatToExpand; its Items are the child TreeViewItems walked in RunWorkerCompleted.
    ''' </summary>
    Private Property TreeItemToExpand As TreeViewItem
        Get
            Return _TreeItemToExpand
        End Get
        Set(value As TreeViewItem)
            _TreeItemToExpand = value
        End Set
    End Property

    Private Function GetCategoryFromTreeViewItem(tItem As TreeViewItem) As Category
        Dim cat As Category = Nothing
        Try
            ' A Tag that is not a Category throws here and is logged, and Nothing is returned; a
            ' Tag of Nothing converts to Nothing without an exception.
            cat = CType(tItem.Tag, Category)
        Catch ex As Exception
            Log.WriteError(ex, "Unable to get category from tree view item")
        End Try
        Return cat
    End Function

    Private Sub CategoryUnChecked(sender As Object, e As RoutedEventArgs)
        ' Guarded so changes made during linked-category loading do not remove strings from the
        ' format.
        If LoadingLinkedCategories = False Then
            Dim checkBox As CheckBox = CType(sender, CheckBox)
            Dim cat As Category = CType(checkBox.Tag, Category)
            ' Only this category's linked string is removed here; its direct children's boxes are
            ' then cleared in the tree.
            SelectedFormat.RemoveFromLinkedCategories(cat.MyLinkedString)
            UncheckChildren(cat)
            SelectedFormat.HasChanged = True
        End If
    End Sub

    Private Sub CategoryChecked(sender As Object, e As RoutedEventArgs)
        ' Same guard as the uncheck handler, for programmatic checks during loading.
        If LoadingLinkedCategories = False Then
            Dim checkBox As CheckBox = CType(sender, CheckBox)
            Dim cat As Category = CType(checkBox.Tag, Category)
            SelectedFormat.AddToLinkedCategories(cat.MyLinkedString)
            ' CheckParents is called with its defaults here, so only the direct parent's box is
            ' ticked and no linked string is added for the parent by this call.
            CheckParents(cat)
            SelectedFormat.HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Ticks the parent's box; KeepWalking repeats this up the chain and AddToLinkedCategories also
    ''' records each ancestor's linked string. Example with KeepWalking True for C under B under A:
    ''' B is ticked, then A is ticked, then A's parent is the TreeView, the cast fails and the walk
    ''' stops.
    ''' </summary>
    Private Sub CheckParents(cat As Category, Optional KeepWalking As Boolean = False, Optional AddToLinkedCategories As Boolean = False)
        If Not IsNothing(cat.MyTreeViewItem) AndAlso Not IsNothing(cat.MyTreeViewItem.Parent) Then
            Dim t As TreeViewItem = Nothing
            'If the parent is not a treeviewitem the cast with throw an exception, so we need to capture it.
            '(When loading a linked format, we ignore an exception for an item that does not exist.)
            Try
                ' A top-level item's Parent is the TreeView itself, not a TreeViewItem, so this
                ' cast throws there and ends the climb.
                t = CType(cat.MyTreeViewItem.Parent, TreeViewItem)
            Catch ex As Exception
                Exit Sub 'Cannot find parent so bail out.
            End Try
            If Not IsNothing(t) Then
                ' Each item's Header is expected to be a CheckBox whose Tag is the Category, the
                ' same layout the check handlers rely on.
                Dim cb As CheckBox = CType(t.Header, CheckBox)
                cb.IsChecked = True
                If AddToLinkedCategories = True Then
                    Dim p As Category = CType(cb.Tag, Category)
                    SelectedFormat.AddToLinkedCategories(p.MyLinkedString)
                End If
                If KeepWalking = True Then
                    Dim nextCat As Category = CType(cb.Tag, Category)
                    CheckParents(nextCat, KeepWalking, AddToLinkedCategories)
                End If
            End If
        End If
    End Sub
    Private Sub UncheckChildren(cat As Category)
        ' Only the direct child items are unticked by this loop; deeper levels are not walked
        ' here.
        If Not IsNothing(cat.MyTreeViewItem) Then
            For Each ti As TreeViewItem In cat.MyTreeViewItem.Items
                Dim cb As CheckBox = CType(ti.Header, CheckBox)
                cb.IsChecked = False
            Next
        End If
    End Sub
    Private Sub Options_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Keeps the tree column 500 narrower than the window, for example a 1200-wide window gives
        ' a MaxWidth of 700.
        colTree.MaxWidth = Me.Width - 500
    End Sub
#End Region

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click
        MsgBox("Help coming soon!")
    End Sub

    Private Sub btnShowHideRibbon_Click(sender As Object, e As RoutedEventArgs) Handles btnShowHideRibbon.Click
        Dim myBitmapImage As New BitmapImage()
        myBitmapImage.BeginInit()
        ' Toggles the ribbon row between heights 60 and 130; other heights match no case. At 60
        ' the row grows to 130 and shows the up chevron, which points the way the next click will
        ' go.
        Select Case rowRibbon.Height.Value
            Case 60
                myBitmapImage.UriSource = New Uri("/SelnoTix;component/Images/upChevron.png", UriKind.Relative)
                rowRibbon.Height = New GridLength(130)
            Case 130
                myBitmapImage.UriSource = New Uri("/SelnoTix;component/Images/downChevron.png", UriKind.Relative)
                rowRibbon.Height = New GridLength(60)
        End Select
        myBitmapImage.EndInit()
        imgShowHideRibbon.Source = myBitmapImage
    End Sub

#Region "Menu"
    Private Sub MenuNewBinderSelected(sender As Object, e As RoutedEventArgs)
        StartCreateNewBinder()
    End Sub

    Private Sub MenuDeleteBinderSelected(sender As Object, e As RoutedEventArgs)
        ' ClickedOnBinder is set elsewhere; the binder menu items do nothing while it is Nothing.
        If Not IsNothing(ClickedOnBinder) Then
            StartDeleteBinder(ClickedOnBinder)
        End If
    End Sub

    Private Sub MenuNewFormatBinderSelected(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(ClickedOnBinder) Then
            StartCreateNewFormat(ClickedOnBinder)
        End If
    End Sub

    Private Sub MenuRenameBinderSelected(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(ClickedOnBinder) Then
            StartRenameBinder(ClickedOnBinder)
        End If
    End Sub

    Private Sub MenuNewFormatSelected(sender As Object, e As RoutedEventArgs)
        StartCreateNewFormat()
    End Sub

    'Used when a format is added to a binder, just to fully load the current binder
    Private Function GetBinder(bindId As String) As Binder
        ' Matches binders by the text of their ID; an empty or non-numeric bindId returns Nothing
        ' without searching.
        Dim bind As Binder = Nothing
        If bindId <> "" And IsNumeric(bindId) Then
            For Each b As Binder In AllBinders
                If b.ID.ToString = bindId Then
                    bind = b
                    Exit For
                End If
            Next
        End If
        Return bind
    End Function

    Private Function GetFormat(formId As String) As Format
        Log.Write(Now.ToString & " GetFormat(" & formId & ")")
        Dim form As Format = Nothing
        ' Searches every binder's formats first, then the formats that have no binder.
        If formId <> "" And IsNumeric(formId) Then
            For Each b As Binder In AllBinders
                For Each f As Format In b.MyFormats
                    Log.Write("GetFormat(" & formId & "): Checking format(" & f.Id & ", " & f.Description & ") in binder " & b.Name)
                    If f.Id.ToString = formId Then
                        form = f
                        ' Exit For leaves only the inner loop, so the remaining binders are still
                        ' scanned.
                        Exit For
                    End If
                Next
            Next

            ' The formats without a binder are checked only when no binder held a matching ID.
            If IsNothing(form) Then
                'Did not find the format in any of the binders, so check Formats without binders (Given a binder)
                For Each f As Format In FormatsWithoutBinders
                    Log.Write("GetFormat(" & formId & "): Checking format(" & f.Id & ", " & f.Description & ")")
                    If f.Id.ToString = formId Then
                        form = f
                        Exit For
                    End If
                Next
            End If
        End If
        If IsNothing(form) Then
            Log.Write(Now.ToString & " END GetFormat(" & formId & "): Nothing")
        Else
            Log.Write(Now.ToString & " END GetFormat(" & formId & "): " & form.Description)
        End If
        Return form
    End Function

    Private Sub MenuDeleteFormatSelected(sender As Object, e As RoutedEventArgs)
        ' Nothing happens in the UI when no format was clicked; only the log records it.
        If Not IsNothing(ClickedOnFormat) Then
            StartDeleteFormat(ClickedOnFormat)
        Else
            Log.Write("ERROR MenuDeleteFormatSelected - ClickedOnFormat is nothing")
        End If
    End Sub

    Private Sub MenuRenameFormatSelected(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(ClickedOnFormat) Then
            StartRenameFormat(ClickedOnFormat)
        End If
    End Sub

    ''' <summary>
    ''' The dropdown TextBlock's Tag holds the target binder's ID as text; an empty Tag means the
    ''' format is moved out of any binder.
    ''' </summary>
    Private Sub DropDownMoveFormatSelected(sender As Object, e As RoutedEventArgs)
        HideMoveTogrid()
        If Not IsNothing(SelectedFormat) Then
            ' Only TextBlock senders are handled; for anything else the dropdown is just hidden.
            If sender.GetType Is GetType(TextBlock) Then
                Dim TxtLbl As TextBlock = CType(sender, TextBlock)
                If TxtLbl.Tag.ToString <> "" Then
                    Dim bind As Binder = Nothing
                    For Each b As Binder In AllBinders
                        If b.ID.ToString = TxtLbl.Tag.ToString Then
                            bind = b
                            Exit For
                        End If
                    Next
                    If Not IsNothing(bind) Then
                        ' A linked binder whose LinkedNumber is below the format's number would
                        ' renumber it, so the user is asked first, but only when the binder has
                        ' formats to list.
                        If LinkedBinderHasLowerNumberThanFormat(SelectedFormat, bind) = True Then
                            'Ask the user if they want the format to take on the next available number for the linked binder
                            If bind.MyFormats.Count > 0 Then
                                ConfirmMoveFormatWithHigherNumberToBinderWithLowerNumber(SelectedFormat, bind)
                            Else
                                'Binder has no formats in it yet, so do not show confirmation dialog...just move format.
                                StartMoveFormat(SelectedFormat, bind)
                            End If
                        Else
                            StartMoveFormat(SelectedFormat, bind)
                        End If
                    End If
                Else
                    'Move format to no binder
                    StartMoveFormat(SelectedFormat, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when both are set, the binder links numbers, and LinkedNumber is strictly below
    ''' NumberVal. For example, LinkedNumber 100 and NumberVal 250 gives True, while equal values
    ''' give False.
    ''' </summary>
    Private Function LinkedBinderHasLowerNumberThanFormat(form As Format, bind As Binder) As Boolean
        LinkedBinderHasLowerNumberThanFormat = False
        If Not IsNothing(form) And Not IsNothing(bind) AndAlso
            bind.LinkFormatNumbers = True AndAlso
            bind.LinkedNumber < form.NumberVal Then
            LinkedBinderHasLowerNumberThanFormat = True
        End If
    End Function

    ''' <summary>
    ''' Holds the format waiting on the linked-binder confirmation, alongside
    ''' LinkedBinderToMoveFormatInto.
    ''' </summary>
    Private Property FormatToMoveToLinkedBinder As Format
        Get
            Return _FormatToMoveToLinkedBinder
        End Get
        Set(value As Format)
            _FormatToMoveToLinkedBinder = value
        End Set
    End Property

    Private Property LinkedBinderToMoveFormatInto As Binder
        Get
            Return _LinkedBinderToMoveFormatInto
        End Get
        Set(value As Binder)
            _LinkedBinderToMoveFormatInto = value
        End Set
    End Property

    Private Sub ConfirmMoveFormatWithHigherNumberToBinderWithLowerNumber(form As Format, bind As Binder)
        ' Both pending values are stored before the grid is built, because the loop below reads
        ' them through these properties.
        FormatToMoveToLinkedBinder = form
        LinkedBinderToMoveFormatInto = bind

        ' The grid is cleared first so that showing the dialog again does not stack old rows.
        gridFormatsToConfirmLinkNumbers.Children.Clear()
        gridFormatsToConfirmLinkNumbers.RowDefinitions.Clear()

        Dim rowctr As Long = 0
        ' One 20-high row per format already in the binder: its description, its number, and the
        ' moving format's number. With formats at 101 and 102 and a moving format at 250, both
        ' rows end in "--> 250".
        For Each loopform As Format In LinkedBinderToMoveFormatInto.MyFormats
            'Add a row
            Dim column1 As New RowDefinition
            column1.Height = New GridLength(20)
            gridFormatsToConfirmLinkNumbers.RowDefinitions.Add(column1)

            Dim BinderNAme As New TextBlock
            BinderNAme.Text = loopform.Description
            gridFormatsToConfirmLinkNumbers.Children.Add(BinderNAme)
            Grid.SetRow(BinderNAme, rowctr)
            Grid.SetColumn(BinderNAme, 0)
            Dim BinderNAme2 As New TextBlock
            BinderNAme2.Text = "     " & loopform.NumberVal
            gridFormatsToConfirmLinkNumbers.Children.Add(BinderNAme2)
            Grid.SetRow(BinderNAme2, rowctr)
            Grid.SetColumn(BinderNAme2, 1)
            Dim BinderNAme3 As New TextBlock
            BinderNAme3.Text = "     -->     " & FormatToMoveToLinkedBinder.NumberVal
            gridFormatsToConfirmLinkNumbers.Children.Add(BinderNAme3)
            Grid.SetRow(BinderNAme3, rowctr)
            Grid.SetColumn(BinderNAme3, 2)
            rowctr += 1
        Next
        'add a last row for margin purposes, so the last formats fall in the center properly.
        Dim lastRow As New RowDefinition
        ' The star row takes up the leftover height under the fixed rows.
        lastRow.Height = New GridLength(1, GridUnitType.Star)
        gridFormatsToConfirmLinkNumbers.RowDefinitions.Add(lastRow)
        ' The binder and format names appear in two places each in the dialog text, so both runs
        ' are filled.
        runBinderName.Text = LinkedBinderToMoveFormatInto.Name
        runBinderName2.Text = LinkedBinderToMoveFormatInto.Name
        runFormatName.Text = FormatToMoveToLinkedBinder.Description
        runFormatName2.Text = FormatToMoveToLinkedBinder.Description
        HideMainGrid()
        gridConfirmMoveToLinkedBinder.IsEnabled = True
        gridConfirmMoveToLinkedBinder.Visibility = Windows.Visibility.Visible
        ' While the dialog is open, Enter triggers Yes and Escape triggers No;
        ' HideConfirmMoveToLinkedBinderGrid clears both so they stop firing once it is closed.
        btnYesMoveToLinkedBinder.IsDefault = True
        btnNoMoveToLinkedBinder.IsCancel = True
    End Sub

    ''' <summary>
    ''' Does not show the main grid again.
    ''' </summary>
    Private Sub HideConfirmMoveToLinkedBinderGrid()
        btnYesMoveToLinkedBinder.IsDefault = False
        btnNoMoveToLinkedBinder.IsCancel = False
        gridConfirmMoveToLinkedBinder.IsEnabled = False
        gridConfirmMoveToLinkedBinder.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub DropDownCopyFormatSelected(sender As Object, e As RoutedEventArgs)
        ' Same Tag convention as the move dropdown, but there is no confirmation step, because
        ' StartCopyFormat itself applies a linked binder's number.
        HideCopyToGrid()
        If Not IsNothing(SelectedFormat) Then
            If sender.GetType Is GetType(TextBlock) Then
                Dim TxtLbl As TextBlock = CType(sender, TextBlock)
                If TxtLbl.Tag.ToString <> "" Then
                    Dim bind As Binder = Nothing
                    For Each b As Binder In AllBinders
                        If b.ID.ToString = TxtLbl.Tag.ToString Then
                            bind = b
                            Exit For
                        End If
                    Next
                    If Not IsNothing(bind) Then
                        StartCopyFormat(SelectedFormat, bind)
                    End If
                Else
                    'Copy format to no binder
                    StartCopyFormat(SelectedFormat)
                End If
            End If
        End If
    End Sub

    Private Sub MenuCopyFormatSelected(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(ClickedOnFormat) Then
            'a right-clicked format need not have been selected, so load it before copying
            If Not ClickedOnFormat.ILoaded Then
                ClickedOnFormat.SetProperties()
            End If
            ' The binder is found by name, case-insensitively, unlike the dropdowns, which match
            ' by ID; if no binder matches, the copy is only logged and nothing is made.
            If ClickedOnFormat.BinderName = "" Then
                StartCopyFormat(ClickedOnFormat)
            Else
                Dim b As Binder = Nothing
                For Each temp As Binder In AllBinders
                    If temp.Name.ToUpper = ClickedOnFormat.BinderName.ToUpper Then
                        b = temp
                        Exit For
                    End If
                Next
                If Not IsNothing(b) Then
                    StartCopyFormat(ClickedOnFormat, b)
                Else
                    Log.Write("MenuCopyFormatSelected - binder is nothing")
                End If
            End If
        Else
            Log.Write("MenuCopyFormatSelected - ClickedOnFormat is nothing")
        End If
    End Sub

    ''' <summary>
    ''' Only opens the destination chooser; DropDownMoveFormatSelected then moves SelectedFormat,
    ''' not ClickedOnFormat.
    ''' </summary>
    Private Sub MenuMoveFormatSelected(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(ClickedOnFormat) Then
            HideMainGrid()
            ShowMoveToGridComboGrid()
        End If
    End Sub
#End Region
#Region "Starters for confirm action grids"
    ''' <summary>
    ''' Each starter hides the main grid and shows its matching grid; the delete and rename starters
    ''' first store their target in UsingFormat or UsingBinder.
    ''' </summary>
    Private Sub StartCreateNewFormat(Optional bind As Binder = Nothing)
        HideMainGrid()
        ShowNewFormatGrid(bind)
    End Sub

    Private Sub StartCreateNewBinder()
        HideMainGrid()
        ShowNewBinderGrid()
    End Sub

    Private Sub StartDeleteFormat(form As Format)
        If Not IsNothing(form) Then
            ' The target is kept in the shared UsingFormat before its grid is shown.
            UsingFormat = form
            HideMainGrid()
            ShowDeleteFormatGrid(UsingFormat)
        End If
    End Sub

    Private Sub StartDeleteBinder(bind As Binder)
        If Not IsNothing(bind) Then
            UsingBinder = bind
            HideMainGrid()
            ShowDeleteBinderGrid(UsingBinder)
        End If
    End Sub

    Private Sub StartRenameFormat(form As Format)
        If Not IsNothing(form) Then
            UsingFormat = form
            HideMainGrid()
            ShowRenameFormatGrid(UsingFormat)
        End If
    End Sub

    Private Sub StartRenameBinder(bind As Binder)
        If Not IsNothing(bind) Then
            UsingBinder = bind
            HideMainGrid()
            ' bind is the same object just stored in UsingBinder.
            ShowRenameBinderGrid(bind)
        End If
    End Sub

    Private Sub StartCopyFormat(form As Format, Optional bind As Binder = Nothing)
        Log.Write(Now.ToString & " StartCopyFormat(" & form.Description & ")")
        If Not IsNothing(form) Then
            'Make a new Format
            Dim newFormat As New Format(-1)
            newFormat.SetDefaults()
            If IsNothing(bind) Then
                newFormat.BinderName = ""
            Else
                newFormat.BinderName = bind.Name
            End If
            'Make sure that a format of this name does not already exist in the formats collection
            'Loop/Build description until it passes the test.
            Dim NewDesc As String = form.Description & " - Copy"
            Dim ctr As Integer = 1
            Do While FormatNameAlreadyExists(NewDesc)
                ctr += 1
                NewDesc = form.Description & " - Copy" & ctr.ToString
            Loop
            newFormat.Description = NewDesc
            ' The number is copied, but a binder that links numbers overrides it with its
            ' LinkedNumber.
            newFormat.NumberVal = form.NumberVal
            If Not IsNothing(bind) Then
                If bind.LinkFormatNumbers Then
                    newFormat.NumberVal = bind.LinkedNumber
                End If
            End If
            newFormat.NumberFormat = form.NumberFormat
            newFormat.MatchFolderType = form.MatchFolderType
            newFormat.FolderNumber = form.FolderNumber
            newFormat.FolderNumberFormat = form.FolderNumberFormat
            newFormat.BasePath = form.BasePath
            newFormat.MaxFileCount = form.MaxFileCount
            newFormat.UseGenericFileName = form.UseGenericFileName
            newFormat.AllowNumberChange = form.AllowNumberChange
            newFormat.NumberChangeAllowed = form.NumberChangeAllowed
            newFormat.Categorize = form.Categorize
            newFormat.CategorizeOnType = form.CategorizeOnType
            newFormat.DrawingFollowsComponent = form.DrawingFollowsComponent
            newFormat.DrawingSuffixType = form.DrawingSuffixType
            newFormat.ConfigurationType = form.ConfigurationType
            newFormat.ConfigurationPrefix = form.ConfigurationPrefix
            newFormat.ConfigurationSuffix = form.ConfigurationSuffix
            newFormat.RenameType = form.RenameType
            newFormat.AutomaticRenameType = form.AutomaticRenameType
            newFormat.ConfigSaveAsType = form.ConfigSaveAsType
            newFormat.AutomaticConfigSaveAsType = form.AutomaticConfigSaveAsType
            newFormat.DrawingSuffixSeparator = form.DrawingSuffixSeparator
            newFormat.PromptUserForDrawingFormat = form.PromptUserForDrawingFormat
            newFormat.UseParentCategory = form.UseParentCategory
            newFormat.IsEcFormat = form.IsEcFormat
            newFormat.HiddenInUi = form.HiddenInUi
            ' A new list is made, so the copy and the source do not share one EcFormats list
            ' object.
            newFormat.EcFormats = New List(Of String)(form.EcFormats)
            newFormat.UpdateConfigBomNumber = form.UpdateConfigBomNumber
            newFormat.DontCategorizeAlignedConfiguration = form.DontCategorizeAlignedConfiguration
            newFormat.Lock = form.Lock
            newFormat.EnableSkippedNumbers = form.EnableSkippedNumbers
            newFormat.FolderHiddenInUi = form.FolderHiddenInUi
            newFormat.FolderNumberDigits = form.FolderNumberDigits
            newFormat.NumberAssignmentType = form.NumberAssignmentType
            newFormat.OutputRevision = form.OutputRevision
            newFormat.RevToOutput = form.RevToOutput
            newFormat.RecategorizeOnRename = form.RecategorizeOnRename
            newFormat.UpdateDescriptionOnRenameRecategorize = form.UpdateDescriptionOnRenameRecategorize
            ' LinkedCategories is copied into its own list for the same reason.
            newFormat.LinkedCategories = New List(Of String)(form.LinkedCategories)
            newFormat.SaveProperties()
            ' If the Id is still -1 after SaveProperties, nothing is added and the tree is not
            ' rebuilt.
            If newFormat.Id <> -1 Then
                ' The properties panel is created if missing, because its txtAutoNumber is set
                ' just below.
                If IsNothing(newFormat.MyProperties) Then
                    newFormat.MyProperties = New FormatProperties(newFormat, Me)
                End If
                If IsNothing(bind) Then
                    'Use the formats without binder collection in my global options
                    AddFormatToCollection(newFormat, FormatsWithoutBinders)
                    newFormat.MyProperties.txtAutoNumber.IsEnabled = True 'Enable for no binder.
                Else
                    'Add the format to a binder
                    AddFormatToCollection(newFormat, bind.MyFormats)

                    'Disable/enable number change
                    If bind.LinkFormatNumbers Then
                        ' Numbers come from the binder when it links them, so manual auto-number
                        ' entry is locked; it stays editable with no binder or an unlinked one.
                        newFormat.MyProperties.txtAutoNumber.IsEnabled = False
                    Else
                        newFormat.MyProperties.txtAutoNumber.IsEnabled = True
                    End If
                End If
                ' The tree is rebuilt so the copy appears, then its binder is expanded and the new
                ' item selected; a failed selection is swallowed.
                LoadTree()
                If Not IsNothing(bind) Then
                    Log.Write("Binder " & bind.Name & " expanded because StartCopyFormat")
                    bind.MyTreeITem.IsExpanded = True
                End If
                Try
                    newFormat.MyTreeItem.IsSelected = True
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

#End Region
End Class
