' Moves, creates, renames and deletes formats and binders in the Options window, keeping three
' things in step: the AUTONUMBER and AutoNumberBinders tables, the in-memory collections
' (AllBinders, each binder's MyFormats and FormatsWithoutBinders), and the tree view. The move,
' delete and rename paths run their main database command first and abandon the rest of the work
' when ExecuteCommand returns False. After that they adjust the collections, and LoadTree rebuilds
' the tree from them. Button handlers check the typed name, call an Actually... method, then hide
' the dialog grid and show the main grid. The collections are 1-based VB Collections keyed by
' format Id, and AddFormatToCollection keeps them sorted by description.
Imports System.ComponentModel
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports GARVAREN

Partial Public Class Options
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reassigns a format to bind, or to no binder when bind is Nothing, which is also the default.
    ''' It updates the BINDER column, reconciles numbering, moves the format between collections,
    ''' rebuilds the tree and reselects the format. Exits through exitsub skip the closing END log
    ''' line.
    ''' </summary>
    Private Sub StartMoveFormat(ByVal form As Format, Optional ByVal bind As Binder = Nothing)

        If Not IsNothing(form) Then
            SharedCode.Log.Write(Now.ToString() + " StartMoveFormat(" + form.Description + ")")

            ' MyBinder is set before the same-location check and before the database update, so it
            ' already holds the new binder even when the method leaves early.
            form.MyBinder = bind
            ' The old name is captured before BinderName is overwritten further down, because it
            ' is the only way left to find the collection the format must be removed from.
            Dim oldBinderName As String = form.BinderName
            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - checking we are not moving to same location")
            ' Names are compared case-insensitively. For example, moving to binder "Sales" when
            ' BinderName is "SALES" counts as the same place and changes nothing.
            If IsNothing(bind) And oldBinderName = "" Then GoTo exitsub
            If Not IsNothing(bind) AndAlso bind.Name.ToUpper() = oldBinderName.ToUpper() Then GoTo exitsub

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - updating database")
            Dim sql As String = ""
            If Not IsNothing(bind) Then
                ' Single quotes are doubled so that a name such as O'Neil becomes the literal
                ' 'O''Neil' inside the SQL text.
                sql = "UPDATE AUTONUMBER SET BINDER = '" + Replace(bind.Name, "'", "''") + "' WHERE ID = " & form.ID
            Else
                sql = "UPDATE AUTONUMBER SET BINDER = NULL WHERE ID = " & form.ID
            End If
            ' When the update fails, nothing else in memory or in the tree changes apart from
            ' MyBinder.
            If SharedCode.DBConnection.ExecuteCommand(sql) = False Then GoTo exitsub

            ' The properties panel is created on demand so its auto-number box can be enabled or
            ' locked below.
            If IsNothing(form.MyProperties) Then form.MyProperties = New FormatProperties(form, Me)
            form.MyProperties.txtAutoNumber.IsEnabled = True
            If Not IsNothing(bind) Then
                ' The format is not yet in bind.MyFormats at this point. If the binder's linked
                ' number is ahead (binder 120, format 100), the format takes 120. If the format is
                ' ahead (format 150, binder 120), the binder's ResetLinkedNumberToHighestOfFormats
                ' is called instead. Equal numbers change nothing.
                If bind.LinkedNumber > form.NumberVal Then
                    form.SetNumberToBinderNumber(bind.LinkedNumber)
                ElseIf bind.LinkedNumber < form.NumberVal Then
                    bind.ResetLinkedNumberToHighestOfFormats()
                End If
                ' The box was enabled above, so a format moved out of a linking binder, or to no
                ' binder, gets its auto-number box back.
                If bind.LinkFormatNumbers = True Then form.MyProperties.txtAutoNumber.IsEnabled = False
            End If

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - updating binder property")

            If IsNothing(bind) Then
                form.BinderName = ""
            Else
                form.BinderName = bind.Name
            End If

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - removing tree item from parent")
            If Not IsNothing(form.MyTreeItem) Then
                Application.RemoveTreeItemFromParent(form.MyTreeItem)
            End If

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - removing from old collection")
            ' An empty old name means the format currently sits in FormatsWithoutBinders.
            If oldBinderName = "" Then
                RemoveFromCollection(form, FormatsWithoutBinders)
            Else
                Dim oldbinder As Binder = Nothing
                ' The old binder is found by a case-insensitive name match. If none matches, the
                ' failure is only logged, and the format is still added to its new collection
                ' below.
                For Each lbind As Binder In AllBinders
                    If lbind.Name.ToUpper() = oldBinderName.ToUpper() Then
                        oldbinder = lbind
                        Exit For
                    End If
                Next
                If Not IsNothing(oldbinder) Then
                    With oldbinder
                        RemoveFromCollection(form, .MyFormats)
                    End With
                Else
                    SharedCode.Log.Write("ERROR: StartMoveFormat(" + form.Description + ") - unable to determine binder to remove from collection")
                End If
            End If

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - adding to new collection")
            If IsNothing(bind) Then
                AddFormatToCollection(form, FormatsWithoutBinders)
            Else
                With bind
                    AddFormatToCollection(form, .MyFormats)
                End With
            End If

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - loading the tree")
            ' The tree is rebuilt in full from the collections, so it shows the format at its new
            ' sorted position.
            LoadTree()

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - expanding and selecting the binder")
            If Not IsNothing(bind) Then
                ' The binder is expanded so the moved format's item is visible. This relies on
                ' LoadTree having given bind a MyTreeITem.
                If Not bind.MyTreeITem.IsExpanded Then
                    SharedCode.Log.Write("Binder " + bind.Name + " expanded because StartMoveFormat")
                    bind.MyTreeITem.IsExpanded = True
                End If
            End If

            SharedCode.Log.Write("StartMoveFormat(" + form.Description + ") - selecting the format")
            ' Selection runs in a Try so that a format without a usable tree item only produces a
            ' log entry and does not abort the move.
            Try
                form.MyTreeItem.IsSelected = True
            Catch ex As Exception
                SharedCode.Log.Write("ERROR StartMoveFormat(" + form.Description + ") - unable to select format tree view item")
                SharedCode.Log.Write("Microsoft returns " + ex.Message)
            End Try

        Else
            SharedCode.Log.Write("ERROR: StartMoveFormat(" + form.Description + ") - form is nothing")
        End If

        SharedCode.Log.Write(Now.ToString() + " END StartMoveFormat(" + form.Description + ")")

exitsub:

    End Sub

    ''' <summary>
    ''' Finds the first item whose Id matches and removes it by its 1-based position. For example, a
    ''' match on the third item leaves i at 3, giving Remove(3). With no match, nothing is removed.
    ''' </summary>
    Private Sub RemoveFromCollection(ByRef form As Format, ByRef Collect As Collection)
        Dim i As Integer = 1
        Dim found As Boolean = False
        For Each lform As Format In Collect
            If lform.Id = form.Id Then
                found = True
                Exit For
            End If
            i += 1
        Next
        If found = True Then Collect.Remove(i)
    End Sub

    ''' <summary>
    ''' Inserts the format keeping case-insensitive description order. For items "ALPHA" and
    ''' "GAMMA", adding "Beta" stops the loop at GAMMA with i = 2, so the format is inserted before
    ''' position 2. The key is form.Id, and adding an Id that is already in the collection raises an
    ''' error.
    ''' </summary>
    Private Sub AddFormatToCollection(ByRef form As Format, ByRef Collect As Collection)
        Dim i As Integer = 1
        For Each lform As Format In Collect
            If lform.Description.ToUpper() > form.Description.ToUpper() Then Exit For
            i += 1
        Next
        ' Collection.Add only accepts an existing position for Before, so when no larger
        ' description was found (i = Count + 1) the format is appended with no position instead.
        If i > Collect.Count Then
            Collect.Add(form, form.Id, Nothing, Nothing)
        Else
            Collect.Add(form, form.Id, i, Nothing)
        End If
    End Sub

    'This region contains main button and form handlers
#Region "Main Button Handlers"

    Private Sub btnNewBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnNewBinder.Click
        StartCreateNewBinder()
    End Sub

    Private Sub btnNewFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnNewFormat.Click
        StartCreateNewFormat(Nothing)
    End Sub

    Private Sub btnRenameFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnRenameFormat.Click
        ' The selection-based buttons do nothing when nothing of the matching kind is selected.
        If Not IsNothing(SelectedFormat) Then StartRenameFormat(SelectedFormat)
    End Sub

    Private Sub btnDeleteFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteFormat.Click
        If Not IsNothing(SelectedFormat) Then StartDeleteFormat(SelectedFormat)
    End Sub

    Private Sub btnDeleteBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteBinder.Click
        If Not IsNothing(SelectedBinder) Then StartDeleteBinder(SelectedBinder)
    End Sub

    Private Sub btnRenameBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnRenameBinder.Click
        If Not IsNothing(SelectedBinder) Then StartRenameBinder(SelectedBinder)
    End Sub

#End Region

#Region "ContextMenus"

    'Menu builders

    Private Sub SetClickedBinder(sender As Object, e As RoutedEventArgs)
        ' ClickedOnBinder is cleared first, so any click that is not on a binder item leaves it
        ' Nothing. The checks compare exact types, so a sender or header of a derived type is not
        ' matched.
        SharedCode.Log.Write(Now.ToString() + " SetClickedBinder")
        ClickedOnBinder = Nothing
        If sender.GetType() Is GetType(TreeViewItem) Then
            Dim objticlick As TreeViewItem = sender
            If objticlick.Header.GetType Is GetType(BinderLabel) Then
                Dim objlabel As BinderLabel = objticlick.Header
                ClickedOnBinder = objlabel.MyBinder
                SharedCode.Log.Write("ERROR SetClickedBinder binder - " + ClickedOnBinder.Name)
            ElseIf objticlick.Header.GetType Is GetType(FormatLabel) Then
                SharedCode.Log.Write("ERROR SetClickedBinder is format")
            Else
                SharedCode.Log.Write("ERROR: SetClicked - header is not format or label")
            End If
        Else
            SharedCode.Log.Write("ERROR: SetClickedBinder - sender type not treeviewitem: " + sender.GetType().ToString())
        End If
    End Sub

    Private Sub SetClicked(sender As Object, e As RoutedEventArgs)
        SharedCode.Log.Write(Now.ToString() + " SetClicked")
        ' Mirrors SetClickedBinder for formats: ClickedOnFormat is reset, then set only when the
        ' exact sender is a TreeViewItem whose header is a FormatLabel.
        ClickedOnFormat = Nothing
        If sender.GetType() Is GetType(TreeViewItem) Then
            Dim objticlick As TreeViewItem = sender
            If objticlick.Header.GetType Is GetType(FormatLabel) Then
                Dim objlabel As FormatLabel = objticlick.Header
                ClickedOnFormat = objlabel.MyFormat
                SharedCode.Log.Write("SetClicked - format " + ClickedOnFormat.Description)
            ElseIf objticlick.Header.GetType Is GetType(BinderLabel) Then
                SharedCode.Log.Write("ERROR SetClicked is binder")
            Else
                SharedCode.Log.Write("ERROR: SetClicked - header is not format or label")
            End If
        Else
            SharedCode.Log.Write("ERROR: SetClicked - sender type not treeviewitem: " + sender.GetType().ToString())
        End If
    End Sub

    ''' <summary>
    ''' Builds a new menu on each call. The format's Id is placed in the Tag of every item and of
    ''' the menu itself, and WPF passes the clicked MenuItem to the attached handler as sender. The
    ''' order is Copy, Move, separator, Rename, separator, Delete.
    ''' </summary>
    Private Function CreateNewFormatContextMenu(ByVal form As Format) As ContextMenu
        Dim formatmenu As New ContextMenu

        Dim menuCopy As New MenuItem
        Dim menuMove As New MenuItem
        Dim menuDelete As New MenuItem
        Dim menuRename As New MenuItem
        menuCopy.Tag = form.Id
        menuMove.Tag = form.Id
        menuDelete.Tag = form.Id
        menuRename.Tag = form.Id
        formatmenu.Tag = form.Id

        menuCopy.Header = "Copy"
        menuMove.Header = "Move"
        menuDelete.Header = "Delete"
        menuRename.Header = "Rename"
        AddHandler menuCopy.Click, AddressOf MenuCopyFormatSelected
        AddHandler menuMove.Click, AddressOf MenuMoveFormatSelected
        AddHandler menuRename.Click, AddressOf MenuRenameFormatSelected
        AddHandler menuDelete.Click, AddressOf MenuDeleteFormatSelected
        formatmenu.Items.Add(menuCopy)
        formatmenu.Items.Add(menuMove)
        formatmenu.Items.Add(New Separator())
        formatmenu.Items.Add(menuRename)
        formatmenu.Items.Add(New Separator())
        formatmenu.Items.Add(menuDelete)

        Return formatmenu

    End Function

    ''' <summary>
    ''' Same pattern as the format menu, with only Rename and Delete, each tagged with the binder's
    ''' ID.
    ''' </summary>
    Private Function CreateNewBinderContextMenu(ByVal bind As Binder) As ContextMenu
        Dim bindermenu As New ContextMenu

        Dim menuDelete As New MenuItem
        Dim menuRename As New MenuItem
        menuDelete.Tag = bind.ID
        menuRename.Tag = bind.ID
        bindermenu.Tag = bind.ID

        menuDelete.Header = "Delete"
        menuRename.Header = "Rename"
        AddHandler menuRename.Click, AddressOf MenuRenameBinderSelected
        AddHandler menuDelete.Click, AddressOf MenuDeleteBinderSelected
        bindermenu.Items.Add(menuRename)
        bindermenu.Items.Add(New Separator())
        bindermenu.Items.Add(menuDelete)

        Return bindermenu

    End Function


#End Region

#Region "Delete/create handlers"


    Private Sub btnOkDeleteBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnOkDeleteBinder.Click
        ' Without a UsingBinder the click does nothing and the delete grid stays open.
        If Not IsNothing(UsingBinder) Then
            ActuallyDeleteBinder(UsingBinder)
            HideDeleteBinderGrid()
            ShowMainGrid()
        End If
    End Sub

    Private Sub btnOkDeleteFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkDeleteFormat.Click
        If Not IsNothing(UsingFormat) Then
            ActuallyDeleteFormat(UsingFormat)
            HideDeleteFormatGrid()
            ShowMainGrid()
        End If
    End Sub

    Private Sub btnOkNewBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnOkNewBinder.Click

        ' The name is trimmed, so input made only of spaces counts as empty. On an empty or
        ' duplicate name the grid stays open and the reason is shown in lblNewBinder.
        Dim newName As String = txtNewBinderName.Text.Trim()

        If newName = "" Then
            lblNewBinder.Text = "Please enter a valid name for the new binder"
            Exit Sub
        End If

        If BinderNameAlreadyExists(newName) = True Then
            lblNewBinder.Text = "Binder name already exists - please try again"
            Exit Sub
        End If

        ActuallyCreateNewBinder(newName)

        HideNewBinderGrid()
        ShowMainGrid()

    End Sub

    Private Sub btnOkNewFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkNewFormat.Click

        Dim newName As String = txtNewFormatName.Text.Trim()

        If newName = "" Then
            lblNewFormat.Text = "Please enter a valid name for the new format"
            Exit Sub
        End If

        If FormatNameAlreadyExists(newName) = True Then
            lblNewFormat.Text = "Format name already exists - please try again"
            Exit Sub
        End If

        Dim chosenBinder As Binder = Nothing
        ' Index 0 and no selection (-1) both leave chosenBinder Nothing, so the format is created
        ' without a binder. Otherwise the binder is matched by comparing the item's Tag text with
        ' each binder's ID text.
        If comboBinders.Items.Count > 0 AndAlso _
        comboBinders.SelectedIndex <> 0 AndAlso _
        comboBinders.SelectedIndex > 0 Then
            Dim binderitem As ComboBoxItem = comboBinders.SelectedItem
            For Each lbind As Binder In AllBinders
                If binderitem.Tag.ToString() = lbind.ID.ToString() Then
                    chosenBinder = lbind
                    Exit For
                End If
            Next
        End If

        If IsNothing(chosenBinder) Then
            ActuallyCreateNewFormat(newName, Nothing)
        Else
            ActuallyCreateNewFormat(newName, chosenBinder)
        End If

        HideNewFormatGrid()
        ShowMainGrid()

    End Sub

    Private Sub btnOkRenameBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnOkRenameBinder.Click

        Dim newName As String = txtRenameBinder.Text.Trim()

        If newName = "" Then
            lblRenameBinder.Text = "Rename Binder " + UsingBinder.Name + " - Please enter a valid name"
            Exit Sub
        End If

        If BinderNameAlreadyExists(newName) = True Then
            lblRenameBinder.Text = "Rename Binder " + UsingBinder.Name + " - Name already exists, please try again"
            Exit Sub
        End If

        ' ActuallyRenameBinder returns no result, so the grid closes even if the database update
        ' inside it failed.
        ActuallyRenameBinder(UsingBinder, newName)

        HideRenameBinderGrid()
        ShowMainGrid()

    End Sub

    Private Sub btnOkRenameFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkRenameFormat.Click

        Dim newName As String = txtRenameFormat.Text.Trim()

        If newName = "" Then
            lblRenameFormat.Text = "Rename Format " + UsingFormat.Description + " - Please enater a valid name"
            Exit Sub
        End If

        If FormatNameAlreadyExists(newName) = True Then
            lblRenameFormat.Text = "Rename Format " + UsingFormat.Description + " - Name already exists - please try again"
            Exit Sub
        End If

        ' The grid closes after this call whatever the database outcome, since
        ' ActuallyRenameFormat reports nothing back.
        ActuallyRenameFormat(UsingFormat, newName)

        HideRenameFormatGrid()
        ShowMainGrid()

    End Sub

    Private Sub btnCancelDeleteBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelDeleteBinder.Click
        ' Cancel handlers only swap grids. Nothing typed into the dialog is cleared here.
        HideDeleteBinderGrid()
        ShowMainGrid()
    End Sub

    Private Sub btnCancelDeleteFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelDeleteFormat.Click
        HideDeleteFormatGrid()
        ShowMainGrid()
    End Sub

    Private Sub btnCancelNewBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelNewBinder.Click
        HideNewBinderGrid()
        ShowMainGrid()
    End Sub

    Private Sub btnCancelNewFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelNewFormat.Click
        HideNewFormatGrid()
        ShowMainGrid()
    End Sub

    Private Sub btnCancelRenameBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelRenameBinder.Click
        HideRenameBinderGrid()
        ShowMainGrid()
    End Sub

    Private Sub btnCancelRenameFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelRenameFormat.Click
        HideRenameFormatGrid()
        ShowMainGrid()
    End Sub

#End Region

#Region "Delete handlers"

    ''' <summary>
    ''' The AUTONUMBER row is deleted first, and if that fails the method stops with memory and tree
    ''' untouched. The linked-category and cancel rows are then deleted with their results ignored.
    ''' </summary>
    Private Sub ActuallyDeleteFormat(ByVal form As Format)
        Dim sql As String = "DELETE FROM AUTONUMBER WHERE ID = " & form.Id
        If SharedCode.DBConnection.ExecuteCommand(sql) = False Then
            SharedCode.Log.Write("ERROR: Unable to delete format " + form.Description)
            Exit Sub
        End If

        'delete catetories
        sql = "DELETE FROM AutoNumberLinkedCategories WHERE FormatID = " & form.Id
        SharedCode.DBConnection.ExecuteCommand(sql)

        'Delete cancel ref's
        sql = "DELETE FROM AUTONUMBER_CANCEL WHERE FORMAT_ID = " & form.Id
        SharedCode.DBConnection.ExecuteCommand(sql)

        Dim foundinbinder As Boolean = False
        For Each lbind As Binder In AllBinders
            ' The position counter restarts for each binder because Remove takes a position within
            ' that binder's own collection.
            Dim i As Integer = 1
            For Each lform As Format In lbind.MyFormats
                If lform.Id = form.Id Then
                    lbind.MyFormats.Remove(i)
                    foundinbinder = True
                    ' Leaving the loop straight after Remove stops enumeration over the changed
                    ' collection. foundinbinder then ends the outer loop as well.
                    Exit For
                End If
                i += 1
            Next
            If foundinbinder = True Then Exit For
        Next
        ' A format found in no binder is looked for in FormatsWithoutBinders using the same
        ' position-counting approach.
        If Not foundinbinder Then
            Dim i As Integer = 1
            For Each lform As Format In FormatsWithoutBinders
                If lform.Id = form.Id Then
                    FormatsWithoutBinders.Remove(i)
                    foundinbinder = True
                    Exit For
                End If
                i += 1
            Next
        End If

        LoadTree()

    End Sub

    ''' <summary>
    ''' Removes tree content for the given binder or format and returns True if something was
    ''' removed. treeItem must be a top-level item, because matches are removed from treeMain.Items.
    ''' When form is given and treeItem is a binder, its children are searched instead, and each
    ''' child header is cast to FormatLabel, so every child must carry one.
    ''' </summary>
    Private Function RemoveFromTree(ByVal treeItem As TreeViewItem, _
    Optional form As Format = Nothing, _
    Optional bind As Binder = Nothing) As Boolean

        Dim retval As Boolean = False
        Dim stuff As Object = treeItem.Header
        If stuff.GetType() Is GetType(BinderLabel) Then
            If Not IsNothing(bind) Then
                With CType(stuff, BinderLabel)
                    If .MyBinder.ID = bind.ID Then
                        treeMain.Items.Remove(treeItem)
                        retval = True
                    End If
                End With
            End If
            If Not IsNothing(form) Then
                For Each treeformat As TreeViewItem In treeItem.Items
                    With CType(treeformat.Header, FormatLabel)
                        If .MyFormat.ID = form.Id Then
                            treeItem.Items.Remove(treeformat)
                            retval = True
                            Exit For
                        End If
                    End With
                Next
            End If
        ElseIf stuff.GetType() Is GetType(FormatLabel) Then
            If Not IsNothing(form) Then
                With CType(stuff, FormatLabel)
                    If .MyFormat.ID = form.Id Then
                        treeMain.Items.Remove(treeItem)
                        retval = True
                    End If
                End With
            End If
        End If

        Return retval

    End Function

    Private Sub ActuallyDeleteBinder(ByVal bind As Binder)
        '2024.5 - CHANGED - Formats are NOT deleted anymore, just set back to unassigned

        SharedCode.Log.Write(Now.ToString + " ActuallyDeleteBinder(" + bind.Name + ")")

        ' Only the binder row is deleted. Its formats are kept and become unassigned.
        Dim sql As String = "DELETE FROM AutoNumberBinders WHERE ID = " & bind.ID
        If SharedCode.DBConnection.ExecuteCommand(sql) = False Then
            SharedCode.Log.Write("ERROR: Unable to delete binder " + bind.Name)
            Exit Sub
        End If

        ' AUTONUMBER stores the binder by name, not ID, so formats are detached by matching the
        ' old name. The result of this command is ignored.
        sql = "UPDATE AUTONUMBER SET BINDER = NULL WHERE BINDER = '" & Replace(bind.Name, "'", "''") + "'"
        SharedCode.DBConnection.ExecuteCommand(sql)

        SharedCode.Log.Write("ActuallyDeleteBinder(" + bind.Name + ") - removing formats - count: " + bind.MyFormats.Count.ToString())
        ' Item 1 is always taken, because MoveFromBinderCollection removes that format from
        ' bind.MyFormats on each pass and the count shrinks to zero. The loop depends on that
        ' removal succeeding.
        While bind.MyFormats.Count > 0
            SharedCode.Log.Write("ActuallyDeleteBinder(" + bind.Name + ") - removing formats - in loop - current count: " + bind.MyFormats.Count.ToString())
            Dim form As Format = bind.MyFormats(1)
            ' BinderName is cleared here because MoveFromBinderCollection only moves the format
            ' between collections and the tree.
            form.BinderName = ""
            SharedCode.Log.Write("ActuallyDeleteBinder(" + bind.Name + ") - removing format: " + form.Description)
            MoveFromBinderCollection(bind, form)
            SharedCode.Log.Write("ActuallyDeleteBinder(" + bind.Name + ") - format removed")
        End While

        SharedCode.Log.Write("ActuallyDeleteBinder(" + bind.Name + ") - all formats removed - removing binder from collection")
        ' i tracks the 1-based position. It is not advanced after a removal because the next
        ' binder shifts into that slot.
        Dim i As Integer = 1
        For Each lbind As Binder In AllBinders
            If lbind.ID = bind.ID Then
                AllBinders.Remove(i)
            Else
                i += 1
            End If
        Next

        SharedCode.Log.Write("ActuallyDeleteBinder(" + bind.Name + ") - resetting the combo boxes")
        ResetBinderComboBoxes()

        SharedCode.Log.Write("ActuallyDeleteBinder(" + bind.Name + ") - loading the tree")
        LoadTree()

        SharedCode.Log.Write(Now.ToString + " END ActuallyDeleteBinder(" + bind.Name + ")")

    End Sub

    ''' <summary>
    ''' Moves a format from bind.MyFormats into FormatsWithoutBinders at its sorted position. The
    ''' tree item is detached only when both the binder and the format have tree items. The database
    ''' and BinderName are left to the caller.
    ''' </summary>
    Private Sub MoveFromBinderCollection(ByRef bind As Binder, ByRef form As Format)

        SharedCode.Log.Write(Now.ToString + " MoveFromBinderCollection(" + bind.Name + ", " + form.Description + ")")

        If Not IsNothing(bind.MyTreeITem) _
        And Not IsNothing(form.MyTreeItem) Then
            Application.RemoveTreeItemFromParent(form.MyTreeItem)
        End If

        SharedCode.Log.Write("MoveFromBinderCollection(" + bind.Name + ", " + form.Description + ") - removed format from binder tree - getting indexes for collections")

        RemoveFromCollection(form, bind.MyFormats)
        AddFormatToCollection(form, FormatsWithoutBinders)

        SharedCode.Log.Write(Now.ToString + " END MoveFromBinderCollection(" + bind.Name + ", " + form.Description + ")")

    End Sub

    ''' <summary>
    ''' Description and the label text change only when the database update succeeds. With a failed
    ''' update, the old name stays everywhere.
    ''' </summary>
    Private Sub ActuallyRenameFormat(ByVal form As Format, ByVal newname As String)

        Dim sql As String = "UPDATE AUTONUMBER SET DESCRIPTION = '" & Replace(newname, "'", "''") + "' WHERE ID = " & form.Id
        If SharedCode.DBConnection.ExecuteCommand(sql) Then
            form.Description = newname
            If Not IsNothing(form.MyLabel) Then form.MyLabel.txtName.Text = newname
        End If

    End Sub

    Private Sub ActuallyRenameBinder(ByVal bind As Binder, ByVal newname As String)
        ' The old name is kept because AUTONUMBER rows and every on-screen list still refer to the
        ' binder by that name.
        Dim oldname As String = bind.Name
        Dim sql As String = "UPDATE AutoNumberBinders SET NAME = '" & Replace(newname, "'", "''") + "' WHERE ID = " & bind.ID
        If SharedCode.DBConnection.ExecuteCommand(sql) Then
            ' Formats are re-pointed by name in the database, with the result ignored, and then
            ' BinderName is updated for each format in memory.
            sql = "UPDATE AUTONUMBER SET BINDER = '" & Replace(newname, "'", "''") + "' WHERE BINDER = '" & Replace(oldname, "'", "''") + "'"
            SharedCode.DBConnection.ExecuteCommand(sql)
            bind.Name = newname
            For Each thisFormat As Format In bind.MyFormats
                thisFormat.BinderName = newname
            Next
            If Not IsNothing(bind.MyLabel) Then bind.MyLabel.txtname.Text = newname

            ' Each of the four lists replaces only its first case-insensitive match of the old
            ' name. The two combo boxes are matched on item Content, the two list boxes on
            ' TextBlock Text, and every item is expected to be of that type.
            For Each item As ComboBoxItem In comboBinders.Items
                If item.Content.ToString().ToUpper() = oldname.ToUpper() Then
                    item.Content = newname
                    Exit For
                End If
            Next

            For Each item As TextBlock In lstCopyTo.Items
                If item.Text.ToUpper() = oldname.ToUpper() Then
                    item.Text = newname
                    Exit For
                End If
            Next
            For Each item As TextBlock In lstMoveTo.Items
                If item.Text.ToUpper() = oldname.ToUpper() Then
                    item.Text = newname
                    Exit For
                End If
            Next

            For Each item As ComboBoxItem In comboBindersMoveFormat.Items
                If item.Content.ToString().ToUpper() = oldname.ToUpper() Then
                    item.Content = newname
                    Exit For
                End If
            Next

        End If
    End Sub


#End Region

End Class
