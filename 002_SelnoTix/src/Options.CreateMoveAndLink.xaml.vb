' Handles the options window's workflows for creating binders and formats, copying and moving
' formats, linking a binder's format numbers, switching ribbon tabs, and checking for formats that
' share a number format. Each create path works the same way: build an object with ID -1, save it,
' and treat an ID still at -1 as failure. On success it inserts the object into an in-memory
' collection, rebuilds the tree with LoadTree, and selects the new tree item. The move and link
' confirmation overlays keep shared state in properties such as BinderToLink, so the Yes and No
' handlers can act later on the object chosen when the overlay opened. The duplicate check builds
' a per-user SQL table and leaves it in place for the caller whenever it reports True.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports GARVAREN.Common
Imports System.Management
Imports System.Windows.Threading
Imports GARVAREN.MasterDTreeClass
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports GARVAREN
Imports GARVAREN.Common.Data
Imports System.Collections.ObjectModel
Imports System.Collections.Generic

Imports System.Runtime.InteropServices


Partial Public Class Options
    Inherits System.Windows.Window

    '~~> Defined Variables


    Private Sub ActuallyCreateNewFormat(ByVal name As String, Optional ByVal bind As Binder = Nothing)
        Dim newFormat As Format


        If IsNothing(bind) Then
            Log.Write(Now.ToString & " ActuallyCreateNewFormat(" & name & ")")
        Else
            Log.Write(Now.ToString & " ActuallyCreateNewFormat(" & name & ", " & bind.Name & ")")
        End If

        ' The format starts with ID -1. SaveProperties below is expected to replace it, and the
        ' check against -1 after saving is the only success test this method makes.
        newFormat = New Format(-1)

        Log.Write("ActuallyCreateNewFormat(" & name & ") - setting default properties")
        newFormat.SetDefaults()

        Log.Write("ActuallyCreateNewFormat(" & name & ") - setting description")
        newFormat.Description = name

        Log.Write("ActuallyCreateNewFormat(" & name & ") - setting binder")
        If Not IsNothing(bind) Then
            newFormat.BinderName = bind.Name
            newFormat.MyBinder = bind
            ' Only a binder with LinkFormatNumbers set overrides the default number: the new
            ' format takes the binder's LinkedNumber so it matches its siblings. In an unlinked
            ' binder the number from SetDefaults stays.
            If bind.LinkFormatNumbers Then
                newFormat.NumberVal = bind.LinkedNumber
            End If
        Else

            ' A format outside any binder gets an empty BinderName. The duplicate-format check
            ' treats an empty or NULL binder as "no binder".
            newFormat.MyBinder = Nothing
            newFormat.BinderName = ""
        End If

        Log.Write("ActuallyCreateNewFormat(" & name & ") - setting saving properties")
        newFormat.SaveProperties()

        Log.Write("ActuallyCreateNewFormat(" & name & ") - format id: " & newFormat.Id)

        ' If saving left the ID at -1, the format is added to no collection, the tree is not
        ' touched, and no END line is logged.
        If newFormat.Id <> -1 Then
            Log.Write("ActuallyCreateNewFormat(" & name & ") - adding to collection")

            If IsNothing(bind) Then
                Log.Write("ActuallyCreateNewFormat(" & name & ") - binder is nothing, checking FormatsWithoutBinders collection")
                AddFormatToCollection(newFormat, FormatsWithoutBinders)
            Else
                Log.Write("ActuallyCreateNewFormat(" & name & ") - checking binder: " & bind.Name)
                AddFormatToCollection(newFormat, bind.MyFormats)
            End If


            Log.Write("ActuallyCreateNewFormat(" & name & ") - adding to UI")


            ' The tree is rebuilt after the collection insert so it contains the new format. The
            ' selection below reads the format's MyTreeItem, so it has to follow this rebuild.
            LoadTree()

            Log.Write("ActuallyCreateNewFormat(" & name & ") - selecting my label")
            If Not IsNothing(bind) Then
                Log.Write("Binder " & bind.Name & " expanded because ActuallyCreateNewFormat")
                ' The parent binder is expanded so its newly selected child format is visible.
                bind.MyTreeITem.IsExpanded = True
            End If
            newFormat.MyTreeItem.IsSelected = True

            If IsNothing(bind) Then
                Log.Write(Now.ToString & " END ActuallyCreateNewFormat(" & name & ")")
            Else
                Log.Write(Now.ToString & " END ActuallyCreateNewFormat(" & name & ", " & bind.Name & ")")
            End If

        End If

    End Sub
    Private Sub ActuallyCreateNewBinder(ByVal name As String)
        Log.Write(Now.ToString & " ActuallyCreateNewBinder(" & name & ")")
        Log.Write("ActuallyCreateNewBinder(" & name & "): creating object")
        Dim newBinder As Binder = New Binder(-1)

        Log.Write("ActuallyCreateNewBinder(" & name & "): setting properties")
        newBinder.Name = name
        ' New binders always start unlinked, so creating one never triggers the number-linking
        ' confirmation.
        newBinder.LinkFormatNumbers = False

        Log.Write("ActuallyCreateNewBinder(" & name & "): saving properties")
        newBinder.SaveProperties()

        Log.Write("ActuallyCreateNewBinder(" & name & "): binder ID: " & newBinder.ID)

        If newBinder.ID <> -1 Then

            Log.Write("ActuallyCreateNewBinder(" & name & "): adding to collection")

            ' thisIndex becomes the 1-based position of the first binder whose upper-cased name
            ' sorts after the new name, which keeps AllBinders in name order. With Alpha and Delta
            ' present and a new Charlie, the loop stops at 2. With a new Zulu it reaches 3, which
            ' is greater than the count of 2, so the binder is added at the end.
            Dim thisIndex As Integer = 1



            For Each bind As Binder In AllBinders
                If bind.Name.ToUpper > newBinder.Name.ToUpper Then
                    Exit For
                End If
                thisIndex = thisIndex + 1
            Next
            If thisIndex > AllBinders.Count Then
                Log.Write("ActuallyCreateNewBinder(" & name & "): adding to end of collection")
                AllBinders.Add(newBinder, newBinder.ID)
            Else
                Log.Write("ActuallyCreateNewBinder(" & name & "): adding after index: " & thisIndex)
                AllBinders.Add(newBinder, newBinder.ID, thisIndex)
            End If

            Log.Write("ActuallyCreateNewBinder(" & name & "): reloading combo boxes")
            ' Both the combo boxes and the tree are rebuilt only after the insert. Selecting
            ' MyTreeITem below needs LoadTree to have run first.
            ResetBinderComboBoxes()

            Log.Write("ActuallyCreateNewBinder(" & name & "): reloading tree")
            LoadTree()

            Log.Write("ActuallyCreateNewBinder(" & name & "): selecting binder")
            newBinder.MyTreeITem.IsSelected = True

            Log.Write(Now.ToString & " END ActuallyCreateNewBinder(" & name & ")")
        End If

    End Sub
    Private Function BinderNameAlreadyExists(ByVal newName As String) As Boolean
        BinderNameAlreadyExists = False
        ' The check reads binder names from the database, not from AllBinders. The comparison
        ' ignores case, so "Parts" and "PARTS" count as the same name. An empty result gives
        ' False.
        Dim bindersList As List(Of String) = DBConnection.GetAllValues("SELECT DISTINCT(NAME) FROM AutoNumberBinders")
        For Each bind As String In bindersList
            If bind.ToUpper = newName.ToUpper Then
                BinderNameAlreadyExists = True
                Exit For
            End If
        Next

    End Function
    Private Function FormatNameAlreadyExists(ByVal newName As String) As Boolean
        FormatNameAlreadyExists = False
        ' This is the same case-insensitive database lookup, run against format descriptions in
        ' AUTONUMBER.
        Dim formatsList As List(Of String) = DBConnection.GetAllValues("SELECT DISTINCT(DESCRIPTION) FROM AUTONUMBER")
        For Each format As String In formatsList
            If format.ToUpper = newName.ToUpper Then
                FormatNameAlreadyExists = True
                Exit For
            End If
        Next

    End Function
    Private Sub btnCopyFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyFormat.Click
        ' When any binder exists, the user first picks a target. With no binders, the selected
        ' format is copied straight away with no binder, and nothing happens if no format is
        ' selected.
        If AllBinders.Count > 0 Then
            ShowCopyToGrid()
        Else
            If Not IsNothing(SelectedFormat) Then
                StartCopyFormat(SelectedFormat, Nothing)
            End If
        End If

    End Sub
    Private Sub btnSelectFormatForMove_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFormatForMove.Click
        ' With no binders there is no move target, so the click does nothing.
        If AllBinders.Count > 0 Then
            ShowMoveToGrid()
        End If
        'else it can't move anywhere
    End Sub

    ''' <summary>
    ''' Every numbered close button of a grid shares that grid's hide routine.
    ''' </summary>
    Private Sub btnCloseCopyGrid1_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid1.Click
        HideCopyToGrid()
    End Sub
    Private Sub btnCloseCopyGrid2_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid2.Click
        HideCopyToGrid()
    End Sub
    Private Sub btnCloseCopyGrid3_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid3.Click
        HideCopyToGrid()
    End Sub
    Private Sub btnCloseCopyGrid4_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCopyGrid4.Click
        HideCopyToGrid()
    End Sub
    Private Sub btnCloseMoveGrid1_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseMoveGrid1.Click
        HideMoveTogrid()
    End Sub
    Private Sub btnCloseMoveGrid2_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseMoveGrid2.Click
        HideMoveTogrid()
    End Sub
    Private Sub btnCloseMoveGrid3_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseMoveGrid3.Click
        HideMoveTogrid()
    End Sub
    Private Sub btnCloseMoveGrid4_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseMoveGrid4.Click
        HideMoveTogrid()
    End Sub

    Private Sub btnCancelMoveFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelMoveFormat.Click
        HideMoveToGridComobGrid()
        ShowMainGrid()
    End Sub
    Private Sub btnOkMoveFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnOkMoveFormat.Click
        Log.Write(Now.ToString & " btnOkMoveFormat.click")
        If Not IsNothing(ClickedOnFormat) Then
            If Not IsNothing(comboBindersMoveFormat.SelectedItem) Then
                Dim selectedBinderItem As ComboBoxItem = CType(comboBindersMoveFormat.SelectedItem, ComboBoxItem)
                ' An empty Tag on the combo item stands for "outside any binder". Any other Tag
                ' holds a binder ID as text, which is matched against each binder's ID.ToString.
                If selectedBinderItem.Tag.ToString = "" Then
                    Log.Write("btnOkMoveFormat.Click - selected no binder - will move outside of binders")
                    StartMoveFormat(ClickedOnFormat, Nothing)
                Else
                    Log.Write("ERROR btnOkMoveFormat.Click - selected binder - will try to find it")
                    Dim selectedBinder As Binder = Nothing
                    For Each bind As Binder In AllBinders
                        If bind.ID.ToString = selectedBinderItem.Tag.ToString Then
                            selectedBinder = bind
                            Exit For
                        End If
                    Next
                    If Not IsNothing(selectedBinder) Then
                        Log.Write("btnOkMoveFormat.Click - selected binder " & selectedBinder.Name & " - will try to move")
                        ' A move into a linked binder that already holds formats goes through a
                        ' confirmation overlay instead of moving at once. That branch hides the
                        ' move grid itself and uses Exit Sub to skip the shared cleanup at the
                        ' end. If the linked binder is empty, there are no sibling numbers to
                        ' reconcile, so the move starts directly.
                        If LinkedBinderHasLowerNumberThanFormat(ClickedOnFormat, selectedBinder) Then
                            If selectedBinder.MyFormats.Count > 0 Then
                                HideMoveToGridComobGrid()
                                ShowMainGrid()
                                ConfirmMoveFormatWithHigherNumberToBinderWithLowerNumber(ClickedOnFormat, selectedBinder)
                                Exit Sub
                            Else
                                StartMoveFormat(ClickedOnFormat, selectedBinder)
                            End If
                        Else
                            StartMoveFormat(ClickedOnFormat, selectedBinder)
                        End If
                    Else
                        Log.Write("ERROR btnOkMoveFormat.Click - unable to determine bider")

                    End If
                End If
            Else
                Log.Write("ERROR btnOkMoveFormat.Click - selected binder is nothing")

            End If
        Else
            Log.Write("ERROR btnOkMoveFormat.Click - ClickedOnFormat is nothing")

        End If
        ' Every other path, including each logged error path, reaches this cleanup and returns to
        ' the main grid.
        HideMoveToGridComobGrid()
        ShowMainGrid()
        Log.Write(Now.ToString & " END btnOkMoveFormat.click")
    End Sub

    Private Sub MainRibbon_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles MainRibbon.SelectionChanged
        ' Defect 1248: On ribbon selection changed,Clear selected item and properties if selected Format/Binder does not match newly selected tab.
        Log.Write(Now.ToString & " MainRibbon.SelectionChanged")
        ' Errors anywhere in the tab switch are only logged, so a failed switch leaves the UI as
        ' it was rather than stopping the program.
        Try
            If Not IsNothing(MainRibbon.SelectedItem) Then
                Dim TempTab As RibbonTab
                Try
                    TempTab = CType(MainRibbon.SelectedItem, RibbonTab)
                Catch ex As Exception
                    Log.Write("ERROR: MainRibbon.SelectionChanged: Unable to set selection to ribbon tab " & ex.Message)
                    ' If the cast fails, the handler leaves early: CurrentRibbonTab is not updated
                    ' and no END line is logged.
                    Exit Sub
                End Try
                ' CurrentRibbonTab is stored in upper case and compared without regard to case.
                ' Picking the tab that is already current does nothing.
                If TempTab.Header.ToString.ToUpper <> CurrentRibbonTab.ToUpper Then
                    Log.Write("Selected Ribbon: " & TempTab.Header.ToString.ToUpper)
                    Select Case TempTab.Header.ToString.ToUpper
                        Case Is = "FORMAT OPTIONS"
                            ' Only the Global Options case hides the tree and the save button and
                            ' puts GlobalOptionsUid into the properties panel. Leaving that tab
                            ' has to undo all three.
                            If CurrentRibbonTab.ToUpper = "GLOBAL OPTIONS" Then
                                treeMain.Visibility = System.Windows.Visibility.Visible
                                btnSaveAll.Visibility = System.Windows.Visibility.Visible
                                gridProperties.Children.Clear()
                            End If
                            ' While SelectionIsChanging is set, the automatic first-item selection
                            ' is skipped, but CurrentRibbonTab is still updated below.
                            If SelectionIsChanging Then
                                Exit Select
                            End If
                            Dim FirstFormatWasSelected As Boolean = SelectFirstFormat()
                            If FirstFormatWasSelected Then
                                LoadSElectedTreeItem()
                            End If
                            If FirstFormatWasSelected Then
                                Exit Select
                            End If


                        Case Is = "BINDER OPTIONS"
                            If CurrentRibbonTab.ToUpper = "GLOBAL OPTIONS" Then
                                treeMain.Visibility = System.Windows.Visibility.Visible
                                btnSaveAll.Visibility = System.Windows.Visibility.Visible
                                gridProperties.Children.Clear()
                            End If
                            If SelectionIsChanging Then
                                Exit Select
                            End If
                            Dim FirstBinderWasSelected As Boolean = SelectFirstBinder()
                            If FirstBinderWasSelected Then
                                LoadSElectedTreeItem()
                            End If
                            If FirstBinderWasSelected Then
                                Exit Select
                            End If

                        Case Is = "GLOBAL OPTIONS"
                            ' Global Options replaces the tree-driven properties panel with the
                            ' global options control.
                            RemoveCategoryTreeFromParent()
                            treeMain.Visibility = System.Windows.Visibility.Collapsed
                            btnSaveAll.Visibility = System.Windows.Visibility.Collapsed
                            gridProperties.Children.Clear()
                            gridProperties.Children.Add(GlobalOptionsUid)
                    End Select
                    ' The new tab is recorded only after its case has run, so the comparisons
                    ' above see the tab being left.
                    CurrentRibbonTab = TempTab.Header.ToString.ToUpper
                Else
                    Log.Write("Ribbon Selection is the same...")
                End If
            Else
                Log.Write("MainRibbon.SelectionChanged - nothing selected")
            End If
        Catch ex As Exception
            Log.Write("ERROR: MainRibbon.SelectionChanged: " & ex.Message)
        End Try
        Log.Write(Now.ToString & " END MainRibbon.SelectionChanged")
    End Sub

    Private Function SelectFirstFormat() As Boolean
        Log.Write(Now.ToString & " SelectFirstFormat")
        SelectFirstFormat = False
        ' The first pass looks only at top-level items tagged FORMAT, which are formats outside
        ' any binder. For a tree of [Binder A (empty), Binder B (F1), F2], it selects F2.
        For Each item As TreeViewItem In treeMain.Items ' treeMain
            Dim FirtFormatFound As Boolean = False
            Select Case item.Tag.ToString.ToUpper
                Case Is = "BINDER"
                Case Is = "FORMAT"
                    item.IsSelected = True
                    FirtFormatFound = True
            End Select
            If FirtFormatFound Then
                SelectFirstFormat = True
                Exit For
            End If
        Next
        ' If no formats with no binder found, then select first binder's first format
        If Not SelectFirstFormat Then
            ' The second pass runs only when no unbound format exists. It skips binders with no
            ' format children, then expands and selects inside the first binder that has one. For
            ' [Binder A (empty), Binder B (F1)], it expands B and selects F1. If no format exists
            ' anywhere, it returns False and selects nothing.
            For Each item As TreeViewItem In treeMain.Items ' treeMain
                Dim FirstBinderFormatFound As Boolean = False
                Select Case item.Tag.ToString.ToUpper
                    Case Is = "BINDER"
                        For Each subitem As TreeViewItem In item.Items
                            If subitem.Tag.ToString.ToUpper = "FORMAT" Then
                                Log.Write("Binder expanded because SelectFirstFormat")
                                item.IsExpanded = True
                                subitem.IsSelected = True
                                FirstBinderFormatFound = True
                                Exit For
                            End If
                        Next
                        If FirstBinderFormatFound Then
                            SelectFirstFormat = True
                            Exit For
                        End If
                        Exit Select
                End Select

            Next
        End If

        Log.Write(Now.ToString & " END SelectFirstFormat: " & SelectFirstFormat)
    End Function
    Private Function SelectFirstBinder() As Boolean
        SelectFirstBinder = False
        ' Only top-level items are scanned, because binders are never nested in the tree. It
        ' returns False when the tree holds no binder.
        For Each item As TreeViewItem In treeMain.Items ' treeMain
            Select Case item.Tag.ToString.ToUpper
                Case Is = "BINDER"
                    item.IsSelected = True
                    SelectFirstBinder = True
                    Exit For
                Case Is = "FORMAT"
            End Select
        Next
    End Function
    Public Sub LinkFormatNumbersThisBinder(ByVal thisBinder As Binder)

        ' A binder with no formats needs nothing. With exactly one format, that format's number
        ' box is just disabled, with no confirmation, and its number is not rewritten here. With
        ' two or more, the user must confirm before every number is replaced.
        If thisBinder.MyFormats.Count > 0 Then
            If thisBinder.MyFormats.Count = 1 Then
                ' MyFormats is indexed from 1 here.
                Dim thisFormat As Format = thisBinder.MyFormats.Item(1)
                If Not IsNothing(thisFormat) Then
                    ' The properties panel is created on demand so its number box can be disabled
                    ' even if the format has never been displayed.
                    If IsNothing(thisFormat.MyProperties) Then
                        thisFormat.MyProperties = New FormatProperties(thisFormat, Me)
                    End If
                    thisFormat.MyProperties.txtAutoNumber.IsEnabled = False
                End If
            Else
                HideMainGrid()
                ShowConfirmLinkNumbers(thisBinder)
            End If
        End If
    End Sub
    Private Sub ShowConfirmLinkNumbers(ByVal thisBinder As Binder)
        LoadFormatListToLink(thisBinder)
        gridLinkBinderNumbers.IsEnabled = True
        gridLinkBinderNumbers.Visibility = System.Windows.Visibility.Visible
        ' With IsDefault set, pressing Enter triggers Yes. HideConfirmLinkNumbers clears it again
        ' so Enter doesn't reach the hidden button.
        btnYesLinkBinderNumbers.IsDefault = True
        btnNoLinkBinderNumbers.IsCancel = False
        ' The binder is stored here because the Yes and No handlers have no other reference to it.
        BinderToLink = thisBinder
    End Sub
    Private Sub LoadFormatListToLink(ByVal thisBinder As Binder)
        ' Children and rows are cleared first, so opening the overlay again does not stack rows
        ' from an earlier binder.
        gridFormatsToLinkNumbers.Children.Clear()
        gridFormatsToLinkNumbers.RowDefinitions.Clear()
        Dim curRow As Long = 0
        For Each thisFormat As Format In thisBinder.MyFormats
            Dim aRow As New RowDefinition
            ' Each format gets a 20-pixel row with three columns: its description, its current
            ' number, and the binder's LinkedNumber it will take.
            aRow.Height = New GridLength(20)
            gridFormatsToLinkNumbers.RowDefinitions.Add(aRow)

            Dim newLabelName As New TextBlock
            newLabelName.Text = thisFormat.Description
            gridFormatsToLinkNumbers.Children.Add(newLabelName)
            Grid.SetRow(newLabelName, CInt(curRow))
            Grid.SetColumn(newLabelName, 0)

            Dim oldNumber As New TextBlock
            oldNumber.Text = "     " & thisFormat.NumberVal
            gridFormatsToLinkNumbers.Children.Add(oldNumber)
            Grid.SetRow(oldNumber, CInt(curRow))
            Grid.SetColumn(oldNumber, 1)

            Dim newNumber As New TextBlock
            newNumber.Text = "     -->     " & thisBinder.LinkedNumber
            gridFormatsToLinkNumbers.Children.Add(newNumber)
            Grid.SetRow(newNumber, CInt(curRow))
            Grid.SetColumn(newNumber, 2)
            curRow = curRow + 1

        Next
        ' A final star-sized row takes up the leftover height, so the fixed rows stay packed at
        ' the top.
        Dim filler As New RowDefinition
        filler.Height = New GridLength(1, GridUnitType.Star)
        gridFormatsToLinkNumbers.RowDefinitions.Add(filler)
    End Sub
    ''' <summary>
    ''' This holds the binder waiting in the link confirmation. ShowConfirmLinkNumbers sets it, and
    ''' btnYesLinkBinderNumbers_Click and btnNoLinkBinderNumbers_Click read it.
    ''' </summary>
    Private Property BinderToLink As Binder
        Get
            Return _BinderToLink
        End Get
        Set(value As Binder)
            _BinderToLink = value
        End Set
    End Property

    Private Sub HideConfirmLinkNumbers()
        btnYesLinkBinderNumbers.IsDefault = False
        btnNoLinkBinderNumbers.IsCancel = False
        gridLinkBinderNumbers.IsEnabled = False
        gridLinkBinderNumbers.Visibility = System.Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Unlinking only re-enables each format's number box. The numbers the formats hold are left
    ''' unchanged.
    ''' </summary>
    Public Sub UnlinkFormatNumbersThisBinder(ByVal thisBinder As Binder)
        For Each thisFormat As Format In thisBinder.MyFormats
            If IsNothing(thisFormat.MyProperties) Then
                thisFormat.MyProperties = New FormatProperties(thisFormat, Me)
            End If
            thisFormat.MyProperties.txtAutoNumber.IsEnabled = True
        Next
    End Sub

    Private Sub btnYesLinkBinderNumbers_Click(sender As Object, e As RoutedEventArgs) Handles btnYesLinkBinderNumbers.Click
        If Not IsNothing(BinderToLink) Then
            For Each thisFormat As Format In BinderToLink.MyFormats
                ' Confirming rewrites every format in the binder to the binder's LinkedNumber and
                ' locks its number box, creating the properties panel first if needed.
                thisFormat.SetNumberToBinderNumber(BinderToLink.LinkedNumber)
                If IsNothing(thisFormat.MyProperties) Then
                    thisFormat.MyProperties = New FormatProperties(thisFormat, Me)
                End If
                thisFormat.MyProperties.txtAutoNumber.IsEnabled = False
            Next
        End If
        HideConfirmLinkNumbers()
        ShowMainGrid()
    End Sub
    Private Sub btnNoLinkBinderNumbers_Click(sender As Object, e As RoutedEventArgs) Handles btnNoLinkBinderNumbers.Click
        If Not IsNothing(BinderToLink) Then
            ' Declining turns the binder's link flag back off, so its formats keep their own
            ' numbers.
            BinderToLink.LinkFormatNumbers = False
        End If
        HideConfirmLinkNumbers()
        ShowMainGrid()
    End Sub

    Private Sub btnNoMoveToLinkedBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnNoMoveToLinkedBinder.Click
        HideConfirmMoveToLinkedBinderGrid()
        ShowMainGrid()
    End Sub

    Private Sub btnYesMoveToLinkedBinder_Click(sender As Object, e As RoutedEventArgs) Handles btnYesMoveToLinkedBinder.Click
        HideConfirmMoveToLinkedBinderGrid()
        ShowMainGrid()
        ' The overlays are hidden before the move starts. The move uses the format and binder held
        ' in FormatToMoveToLinkedBinder and LinkedBinderToMoveFormatInto.
        StartMoveFormat(FormatToMoveToLinkedBinder, LinkedBinderToMoveFormatInto)
    End Sub

    Private Function ShouldShowFormatsWithSameFormatList() As Boolean
        ' These shared row-loading fields are reset whether or not the check finds anything.
        LoadingRowNumber = 1
        LastRowVal = ""
        IsWhite = False
        Dim DescriptionLength As Integer = Application.GetFieldLength("AUTONUMBER", "DESCRIPTION")
        Dim NumberFormatLength As Integer = Application.GetFieldLength("AUTONUMBER", "NUMBERFORMAT")
        Dim BinderLength1 As Integer = Application.GetFieldLength("AUTONUMBER", "BINDER")
        Dim BinderLength2 As Integer = Application.GetFieldLength("AUTONUMBERBINDERS", "NAME")
        ' The temporary BINDER column takes the larger of the two binder-name widths, because it
        ' receives AUTONUMBER.BINDER values and is also compared with AUTONUMBERBINDERS.NAME. A
        ' width of zero or less falls back to 100, 100 or 500.
        If BinderLength2 > BinderLength1 Then
            BinderLength1 = BinderLength2
        End If
        If DescriptionLength <= 0 Then DescriptionLength = 100
        If NumberFormatLength <= 0 Then NumberFormatLength = 100
        If BinderLength1 <= 0 Then BinderLength1 = 500
        Dim sql As String = ""
        ' The user name becomes part of a bracketed table name. Spaces, dots, quotes and closing
        ' brackets all become underscores, so "a b.c" gives TMP_a_b_c_FORMAT_CHECK.
        Dim tmpTableName As String = "TMP_" & Replace(Replace(Replace(Replace(MyMwPdmApi.GetOption("USER_NAME"), " ", "_"), ".", "_"), "'", "_"), "]", "_") & "_FORMAT_CHECK"

        ' A leftover table from an earlier run is dropped first. If it still exists after the
        ' drop, the check gives up and returns False.
        If DBConnection.TableExists(tmpTableName) Then
            Application.DropTable(tmpTableName)
            If DBConnection.TableExists(tmpTableName) Then
                Return False
            End If
        End If

        sql = "CREATE TABLE [DBO].[" & tmpTableName & "] (ID INT, DESCRIPTION VARCHAR(" & DescriptionLength.ToString & "), NUMBERFORMAT VARCHAR(" & NumberFormatLength.ToString & "), BINDER VARCHAR(" & BinderLength1.ToString & "), BINDER_IS_LINKED INT)"



        If Not DBConnection.ExecuteCommand(sql) Then
            Return False
        End If
        ' Only formats shown in the UI (HIDDENINUI NULL or 0) with assignment type NULL or 0 are
        ' copied in for comparison.
        sql = "INSERT INTO [DBO].[" & tmpTableName & "] (ID, DESCRIPTION, NUMBERFORMAT, BINDER) " & _
            "SELECT ID, DESCRIPTION, NUMBERFORMAT, BINDER FROM AUTONUMBER WHERE (HIDDENINUI IS NULL OR HIDDENINUI = 0) AND (NUMBERASSIGNMENTTYPE IS NULL OR NUMBERASSIGNMENTTYPE = 0)"


        If Not DBConnection.ExecuteCommand(sql) Then
            Application.DropTable(tmpTableName)
            Return False
        End If
        sql = "SELECT CONVERT (varchar(256), SERVERPROPERTY('collation'))"
        Dim server_collate As String = DBConnection.GetValue(sql)
        ' The binder subquery below is forced to the server collation, so comparing names from the
        ' new table with AUTONUMBERBINDERS does not fail on a collation mismatch. If the query
        ' returns nothing, a fixed collation is used instead.
        If server_collate = "" Then server_collate = "SQL_Latin1_General_CP1_CI_AS"

        sql = "UPDATE [DBO].[" & tmpTableName & "] SET BINDER_IS_LINKED = 1 WHERE BINDER IN (SELECT NAME collate " & server_collate & " FROM AUTONUMBERBINDERS  WHERE LINKFORMATNUMBERS = 1)"
        If Not DBConnection.ExecuteCommand(sql) Then
            Application.DropTable(tmpTableName)
            Return False
        End If

        ' NULL flags are set to 0 because the duplicate filter below tests BINDER_IS_LINKED = 0,
        ' and in SQL that test is never true for NULL.
        sql = "UPDATE [DBO].[" & tmpTableName & "] SET BINDER_IS_LINKED = 0 WHERE BINDER_IS_LINKED IS NULL"
        If Not DBConnection.ExecuteCommand(sql) Then
            Application.DropTable(tmpTableName)
            Return False
        End If

        ' A row is reported when another row shares its NUMBERFORMAT and the two are not in the
        ' same linked binder. That covers pairs where both are unbound, where the binders differ,
        ' where only one has a binder, or where both sit in the same unlinked binder. For example,
        ' F1 and F2 in linked binder X are not reported, but an unbound F3 with the same format
        ' brings in all three.
        Dim whereClause As String = " FROM [DBO].[" & tmpTableName & "] WHERE ID IN (SELECT A.ID FROM [DBO].[" & tmpTableName & "] AS A INNER JOIN [DBO].[" & tmpTableName & "] AS B ON A.NUMBERFORMAT = B.NUMBERFORMAT " & _
            "WHERE A.ID <> B.ID AND (((A.BINDER IS NULL OR A.BINDER = '') AND (B.BINDER IS NULL OR B.BINDER = '')) OR " & _
                                    "(A.BINDER <> B.BINDER) OR" & vbTab & _
                                    "(A.BINDER IS NULL AND B.BINDER IS NOT NULL)" & vbTab & _
                                    "OR (B.BINDER IS NULL AND A.BINDER IS NOT NULL) " & _
                                    "OR (A.BINDER = B.BINDER AND A.BINDER IS NOT NULL AND A.BINDER <> '' AND B.BINDER IS NOT NULL AND B.BINDER <> '' AND A.BINDER_IS_LINKED = 0 AND B.BINDER_IS_LINKED = 0)))"
        Dim sortClause As String = "ORDER BY NUMBERFORMAT, DESCRIPTION, BINDER"

        Dim testValue As String = DBConnection.GetValue("SELECT COUNT(*)" & whereClause)


        ' An empty or zero count means nothing to show. The table is dropped and the method
        ' returns False.
        If testValue = "" Or testValue = "0" Then
            Application.DropTable(tmpTableName)
            Return False
        End If

        ' When the method returns True, the table stays in place. DupFormatsTable holds its name
        ' and DupFormatsQuery holds the sorted select that reads it.
        DupFormatsQuery = "SELECT *" & whereClause & " " & sortClause
        DupFormatsTable = tmpTableName

        Return True
    End Function

End Class
