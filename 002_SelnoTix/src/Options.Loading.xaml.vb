Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon

Partial Public Class Options
    Inherits System.Windows.Window

    Private Property DupFormatsQuery As String = ""
    Private Property DupFormatsTable As String = ""

    Private Property GlobalOptionsUid As New GlobalOptions(Me)
    Friend WithEvents BackWorker As New BackgroundWorker
    ''' <summary>
    ''' One instance is moved between the category grids of whichever format is selected, rather
    ''' than one tree per format.
    ''' </summary>
    Friend WithEvents CategoryTree As New TreeView
    Friend WithEvents BackgroundCategories As New BackgroundWorker
    Friend WithEvents BackgroundSelectCategories As New BackgroundWorker
    Friend WithEvents BackgroundExpandCategories As New BackgroundWorker
    Private Property AdvancedFilterFormatFilter As FormatFilter = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Options_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        SharedCode.WinPositions.LoadWindowPosition(Me)
        mySpinner.StartStoryboard()
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        ' RunWorkerAsync returns at once, so Loaded ends while the worker runs and the spinner
        ' started above animates meanwhile.
        BackWorker.RunWorkerAsync()
    End Sub
    Private Sub LoadBinderCollection()

        Log.Write(Now.ToString & " LoadBinderCollection")

        AllBinders.Clear()

        'initialize the selection box 
        Dim BinderQuery As String
        BinderQuery = "SELECT DISTINCT(ID), NAME FROM AUTONUMBERBINDERS ORDER BY NAME"
        'populate all ids
        Log.Write("Getting all values")
        Dim allIds As List(Of String) = SharedCode.DBConnection.GetAllValues(BinderQuery)

        Log.Write("allIds.count: " & allIds.Count)
        For Each idVal As String In allIds
            'create binder to hold Ids temporarily
            Log.Write("binder id: " & idVal)
            Dim tempBinderId As Integer = -1

            'convert string value to integer
            If IsNumeric(idVal) Then
                Try
                    tempBinderId = Convert.ToInt32(idVal)
                Catch ex As Exception
                    tempBinderId = -1
                End Try
            End If

            'only add an item to the list if the format id loaded from the database is greater than zero
            If tempBinderId > 0 Then
                'create the new Binder
                Log.Write("Creating a new binder: " & tempBinderId)
                Dim tempBinder As New Binder(tempBinderId)
                Log.Write("Adding binder to collection")
                AllBinders.Add(tempBinder)
            End If
        Next
        Log.Write(Now.ToString & " END LoadBinderCollection")
    End Sub

    Private Sub LoadFormatCollection()

        Log.Write(Now.ToString & " LoadFormatCollection")
        FormatsWithoutBinders.Clear()

        'initialize the selection box 
        Dim FormatQuery As String
        ' A format counts as unbound when BINDER is null, empty, or names no existing binder. The
        ' match is by NAME, not ID, so a format whose BINDER holds a name no binder has anymore
        ' also lands here.
        FormatQuery = "SELECT DISTINCT(ID), DESCRIPTION FROM AUTONUMBER WHERE BINDER IS NULL OR BINDER = '' OR BINDER NOT IN (SELECT NAME FROM AUTONUMBERBINDERS) ORDER BY DESCRIPTION"

        'populate all ids
        Dim allIds As List(Of String) = SharedCode.DBConnection.GetAllValues(FormatQuery)

        For Each idVal As String In allIds
            'create binder to hold Ids temporarily
            Dim tempFormatId As Integer = -1
            'convert string value to integer
            If IsNumeric(idVal) Then
                Try
                    tempFormatId = Convert.ToInt32(idVal)
                Catch ex As Exception
                    tempFormatId = -1
                End Try
            End If

            'only add an item to the list if the format id loaded from the database is greater than zero
            If tempFormatId > 0 Then
                Dim tempFormat As New Format(tempFormatId)
                FormatsWithoutBinders.Add(tempFormat, tempFormat.Id)
            End If
        Next
        Log.Write(Now.ToString & " END LoadFormatCollection")

    End Sub
    Private Sub LoadTree()
        Log.Write(Now.ToString & " LoadTree")

        gridProperties.Children.Clear()

        ' This detaches the reused binder and format items from the tree so they can be added
        ' again below.
        treeMain.Items.Clear()

        'create left tree
        Log.Write("LoadTree - AllBinders.Count: " & AllBinders.Count)
        For Each thisBinder As Binder In AllBinders
            Log.Write("LoadTree - processing binder " & thisBinder.Name)
            'check that the label is loaded (if we initialized the object from another binder, it won't be
            If IsNothing(thisBinder.MyLabel) Then
                thisBinder.MyLabel = New BinderLabel(thisBinder)
            End If
            Log.Write("LoadTree - processing binder " & thisBinder.Name & " - label initialized - initializing tree item")
            'check that the tree item is loaded (if we initialized the object from another binder, it won't be )
            If IsNothing(thisBinder.MyTreeITem) Then
                Dim tempBinderItem As New TreeViewItem
                tempBinderItem.Header = thisBinder.MyLabel
                tempBinderItem.Tag = "BINDER"

                tempBinderItem.ContextMenu = treeMain.Resources("BinderContextMenu")
                AddHandler tempBinderItem.MouseRightButtonDown, AddressOf SetClickedBinder
                thisBinder.MyTreeITem = tempBinderItem
            End If
            Log.Write("LoadTree - processing binder " & thisBinder.Name & " - Tree Item initialized - clearing tree item")
            'clear tree item children
            thisBinder.MyTreeITem.Items.Clear()
            Log.Write("LoadTree - processing binder " & thisBinder.Name & " - Tree Item cleared - adding formats - " & thisBinder.MyFormats.Count)
            'add all child nodes
            For Each thisFormat As Format In thisBinder.MyFormats
                Log.Write("LoadTree - processing binder " & thisBinder.Name & " - processing format " & thisFormat.Description)
                If IsNothing(thisFormat.MyLabel) Then
                    thisFormat.MyLabel = New FormatLabel(thisFormat)
                End If
                Log.Write("LoadTree - processing binder " & thisBinder.Name & " - processing format " & thisFormat.Description & " - label initialized, initializing tree item")
                If IsNothing(thisFormat.MyTreeItem) Then
                    Log.Write("LoadTree tree item is nothing (" & thisFormat.Description & ") - creating tree item")
                    thisFormat.MyTreeItem = New TreeViewItem
                    thisFormat.MyTreeItem.Header = thisFormat.MyLabel
                    thisFormat.MyTreeItem.Tag = "FORMAT"
                    'assign right click menu
                    thisFormat.MyTreeItem.ContextMenu = treeMain.Resources("FormatContextMenu")
                    AddHandler thisFormat.MyTreeItem.MouseRightButtonDown, AddressOf SetClicked
                End If
                Log.Write("LoadTree - processing binder " & thisBinder.Name & " - processing format " & thisFormat.Description & " - tree item initialized, adding to binder tree")
                thisBinder.MyTreeITem.Items.Add(thisFormat.MyTreeItem)
                'check if binder links format numbers. if it does, disable the properties window on the formats in that binder
                If thisBinder.LinkFormatNumbers Then
                    'we should be getting the properties for anything that has been linked.
                    If IsNothing(thisFormat.MyProperties) Then
                        thisFormat.MyProperties = New FormatProperties(thisFormat, Me)
                    End If
                    ' A binder that links format numbers makes its formats' number box read only.
                    ' Properties are created here, before any selection, so the selection code
                    ' reuses this instance with the box already disabled.
                    thisFormat.MyProperties.txtAutoNumber.IsEnabled = False
                End If
            Next
            'add the binder to the main treeview control
            Log.Write("LoadTree - processing binder " & thisBinder.Name & " - formats all added - adding binder to main tree")
            treeMain.Items.Add(thisBinder.MyTreeITem)
        Next
        Log.Write("LoadTree - all binders added, adding formats without binders: " & FormatsWithoutBinders.Count)
        For Each thisFormat As Format In FormatsWithoutBinders
            Log.Write("LoadTree - processing format " & thisFormat.Description)
            If IsNothing(thisFormat.MyLabel) Then
                thisFormat.MyLabel = New FormatLabel(thisFormat)
            End If
            Log.Write("LoadTree - processing format " & thisFormat.Description & " - label initialized - initializing tree item")
            If IsNothing(thisFormat.MyTreeItem) Then
                Dim tempFormatItem As New TreeViewItem
                tempFormatItem.Header = thisFormat.MyLabel
                tempFormatItem.Tag = "FORMAT"
                tempFormatItem.ContextMenu = treeMain.Resources("FormatContextMenu")
                AddHandler tempFormatItem.MouseRightButtonDown, AddressOf SetClicked
                thisFormat.MyTreeItem = tempFormatItem

            End If
            Log.Write("LoadTree - processing format " & thisFormat.Description & " - tree item initialized - adding to main tree")
            'add the format to the main treeview control
            Try
                ' A tree item that still has a logical parent cannot be added again, and WPF
                ' throws. The failure is logged and that format is left out of the tree instead of
                ' stopping the load.
                treeMain.Items.Add(thisFormat.MyTreeItem)
            Catch ex As Exception
                Log.Write("ERROR: LoadTree: Unable to add format (" & thisFormat.Description & ") tree item to main tree")
                Log.Write("Microsoft Returns " & ex.Message)
            End Try

        Next

        Log.Write("LoadTree - all binders and formats added - initializing context menu")
        ' The tree's own menu is assigned once and kept across reloads.
        If IsNothing(treeMain.ContextMenu) Then
            treeMain.ContextMenu = treeMain.Resources("MainContextMenu")
        End If

        Log.Write(Now.ToString & " END LoadTree")

    End Sub
    Private Property SelectionIsChanging As Boolean = False

    Private Sub RemoveCategoryTreeFromParent()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")


        'clean up the category tree, by removing it from the parent grid it is in
        If Not IsNothing(CategoryTree.Parent) Then
            Try
                ' CategoryTree is a single shared TreeView and a WPF element can have only one
                ' parent. It must leave the previous format's grid before LoadCategories adds it
                ' to another, or Children.Add throws. A parent that is not a Grid fails the cast
                ' here, is logged, and stays attached.
                CType(CategoryTree.Parent, Grid).Children.Remove(CategoryTree)
            Catch ex As Exception
                Log.WriteError("Unable to remove Category Tree from parent Grid", ex, Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString)
            End Try
        End If

        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")


    End Sub

    ''' <summary>
    ''' Precondition: thisFormat.MyProperties is not Nothing. The FORMAT branch of
    ''' LoadSElectedTreeItem creates it before calling here.
    ''' </summary>
    Private Sub LoadCategories(thisFormat As Format)

        thisFormat.MyProperties.CatTree = CategoryTree
        'below the instructions and their buttons, which take row 0
        Grid.SetRow(CategoryTree, 1)
        thisFormat.MyProperties.gridCategories.Children.Add(CategoryTree)


        LoadLinkedCategories(thisFormat)
    End Sub

    Private Sub LoadSElectedTreeItem()


        Log.Write("Options.treeMain.SelectedItemChanged")
        'this helps avoid circular loops where the selection is being changed programatically
        SelectionIsChanging = True
        'reset current selection values
        SelectedBinder = Nothing
        SelectedFormat = Nothing
        ' This must run before LoadCategories in the FORMAT branch, for the single-parent reason
        ' given in RemoveCategoryTreeFromParent.
        RemoveCategoryTreeFromParent()
        If Not IsNothing(treeMain.SelectedItem) Then
            Log.Write("Options.treeMain.SelectedItemChanged - item is not nothing")
            ' LoadTree adds only TreeViewItem objects to treeMain, so this cast holds.
            Dim SelectedTree As TreeViewItem = DirectCast(treeMain.SelectedItem, TreeViewItem)

            'check selection tag attribute
            'TREE ITEM TAGS were set when we created each item above in LoadTree

            'setting the selected tag value to "" instead of nothing by just putting it as a string, instead of 
            'declaring the variable as a string.  We'll still check if it's "" or nothing below
            Dim selectedTag As String = ""

            ' A Nothing Tag throws here and leaves selectedTag as "". Then no case below matches
            ' and both selections stay cleared.
            Try

                selectedTag = SelectedTree.Tag.ToString

            Catch ex As Exception

            End Try

            Log.Write("Options.treeMain.SelectedItemChanged - tag: " & selectedTag)

            'if it's blank or nothing, then nothing is loaded
            Select Case selectedTag

                Case "BINDER"
                    'get the binder from the tree item
                    Dim selectedBinderLabel As BinderLabel = DirectCast(SelectedTree.Header, BinderLabel)
                    'clear the properties grid
                    gridProperties.Children.Clear()
                    'set the properties of the binder
                    If IsNothing(selectedBinderLabel.MyBinder.MyProperty) Then
                        selectedBinderLabel.MyBinder.MyProperty = New BinderProperties(selectedBinderLabel.MyBinder)
                    End If
                    'add the binder properties to the properties grid
                    gridProperties.Children.Add(selectedBinderLabel.MyBinder.MyProperty)
                    'set the selected binder object to the binder we found
                    SelectedBinder = selectedBinderLabel.MyBinder

                    'toggle the UI buttons in the ribbons appropriately
                    btnDeleteBinder.IsEnabled = True
                    btnRenameBinder.IsEnabled = True
                    btnDeleteFormat.IsEnabled = False
                    btnRenameFormat.IsEnabled = False
                    btnCopyFormat.IsEnabled = False
                    btnSelectFormatForMove.IsEnabled = False

                    tabBinders.IsSelected = True

                Case "FORMAT"
                    Log.Write("Options.treeMain.SelectedItemChanged - item is format")
                    Dim selectedFormatItem As FormatLabel = DirectCast(SelectedTree.Header, FormatLabel)
                    Log.Write("Options.treeMain.SelectedItemChanged - clearing grid")
                    'clear the properties grid
                    gridProperties.Children.Clear()
                    'get a format record from the database and set all the properties
                    If Not selectedFormatItem.MyFormat.ILoaded Then
                        Log.Write("Options.treeMain.SelectedItemChanged - setting properties of selected format")
                        selectedFormatItem.MyFormat.SetProperties()
                    End If
                    Log.Write("Options.treeMain.About to check format properties...")
                    If IsNothing(selectedFormatItem.MyFormat.MyProperties) Then
                        Log.Write("Options.treeMain.SelectedItemChanged - format properties are nothing - creating new")
                        selectedFormatItem.MyFormat.MyProperties = New FormatProperties(selectedFormatItem.MyFormat, Me)
                        Log.Write("Options.treeMain.SelectedItemChanged - done creating new")
                    End If
                    'add the format properties to the properties grid
                    Log.Write("Options.treeMain.SelectedItemChanged - adding properties to grid")
                    selectedFormatItem.MyFormat.MyProperties.ILoaded = False
                    gridProperties.Children.Add(selectedFormatItem.MyFormat.MyProperties)

                    LoadCategories(selectedFormatItem.MyFormat)

                    Log.Write("Options.treeMain.SelectedItemChanged - setting selected format")
                    SelectedFormat = selectedFormatItem.MyFormat

                    'toggle the UI items in the ribbon appropriately
                    btnDeleteBinder.IsEnabled = False
                    btnRenameBinder.IsEnabled = False
                    btnDeleteFormat.IsEnabled = True
                    btnRenameFormat.IsEnabled = True
                    btnCopyFormat.IsEnabled = True
                    ' Moving a format needs at least one binder to move it into.
                    If AllBinders.Count > 0 Then
                        btnSelectFormatForMove.IsEnabled = True
                    Else
                        btnSelectFormatForMove.IsEnabled = False
                    End If
                    tabFormats.IsSelected = True
            End Select
        End If
        'reset the selection is changing flag
        SelectionIsChanging = False

        Log.Write("END Options.treeMain.SelectedItemChanged")
    End Sub

    Private Sub treeMain_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles treeMain.SelectedItemChanged

        LoadSElectedTreeItem()

    End Sub
    Private Property CountCouldNotSave As Integer = 0
    Private Property CountSaveErrors As Integer = 0
    Private Property CountHasChanges As Long = 0

    ''' <summary>
    ''' The counters are reset so each Save All reports only its own failures. A binder that fails
    ''' to save does not stop its formats from being saved.
    ''' </summary>
    Private Sub btnSaveAll_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAll.Click
        CountCouldNotSave = 0
        CountSaveErrors = 0
        For Each thisBinder As Binder In AllBinders
            'save binder properties
            If thisBinder.HasChanged Then
                If thisBinder.SaveProperties = True Then
                    thisBinder.HasChanged = False
                Else
                    CountSaveErrors += 1
                End If
            End If

            For Each thisFormat As Format In thisBinder.MyFormats

                If thisFormat.HasChanged Then
                    Dim HadIssueWithFormat As Boolean = False
                    ' A format never opened has no properties control, so there is nothing to
                    ' validate and it goes straight to SaveProperties.
                    If Not IsNothing(thisFormat.MyProperties) Then
                        ' A refused or failed format keeps HasChanged True, so the next Save All
                        ' tries it again.
                        If thisFormat.MyProperties.OkToSave = False Then
                            HadIssueWithFormat = True
                            CountCouldNotSave += 1
                        End If
                    End If
                    If HadIssueWithFormat = False Then
                        If thisFormat.SaveProperties Then
                            thisFormat.HasChanged = False
                        Else
                            CountSaveErrors += 1
                        End If
                    End If
                End If
            Next
        Next

        For Each thisFormat As Format In FormatsWithoutBinders

            If thisFormat.HasChanged Then
                Dim HadIssueWithFormat As Boolean = False
                If Not IsNothing(thisFormat.MyProperties) Then
                    If thisFormat.MyProperties.OkToSave = False Then
                        HadIssueWithFormat = True
                        CountCouldNotSave += 1
                    End If
                End If
                If HadIssueWithFormat = False Then
                    If thisFormat.SaveProperties Then
                        thisFormat.HasChanged = False
                    Else
                        CountSaveErrors += 1
                    End If
                End If
            End If
        Next
        ' This pass never changes CountHasChanges. It only records refusals and errors, which keep
        ' the button enabled.
        CheckSaveAll()
    End Sub

    Friend Sub AddToChangedCount()
        CountHasChanges += 1
    End Sub

    ''' <summary>
    ''' The count is floored at zero, so a stray extra subtract on 0 leaves 0 instead of going
    ''' negative.
    ''' </summary>
    Friend Sub SubtractFromChangedCount()
        If CountHasChanges > 0 Then
            CountHasChanges -= 1
        End If

    End Sub
    Public Sub CheckSaveAll()
        Dim enableSave As Boolean = False

        ' Save stays available while there are pending changes or while the last Save All left
        ' anything unsaved. For example, one refused format gives CountCouldNotSave 1 and the
        ' button stays enabled.
        If CountSaveErrors > 0 Or CountCouldNotSave > 0 Or CountHasChanges > 0 Then
            enableSave = True
        End If

        If enableSave Then
            btnSaveAll.IsEnabled = True
        Else
            btnSaveAll.IsEnabled = False
        End If
    End Sub
End Class
