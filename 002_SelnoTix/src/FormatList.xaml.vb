' A WPF window that lists numbering formats from the database in a tree and lets the user pick
' one. Formats are grouped under binder nodes, and formats with no valid binder sit at the top
' level. On Loaded the window restores its position, builds the tree with LoadTree2, decides
' whether it is browse-only, and preselects a format. Selecting a node turns its "F" tag into a
' Format, loads the format's properties once, and raises PropertyChanged so the XAML bindings
' (DataContext is the window itself) refresh. OK or double-click records SelectedFormatId, stores
' the choice on Application for the current CheckBoxContext, and closes the window.
Imports GARVAREN.Common.Logging
Imports System.ComponentModel
Public Class FormatList
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' LoadTree2 sets this to True for each format node it adds, and nothing shown sets it back to
    ''' False. Loaded reads it to switch to browse-only mode when the tree holds only empty binders.
    ''' </summary>
    Private Property AtLeastOneFormatInList As Boolean = False

    ''' <summary>
    ''' Loaded, OK and double-click compare this upper-cased against SAVE_AS, RENAME and ADW to pick
    ''' which Application format slots to read and write. Any other value, including the empty
    ''' default, leaves those slots untouched.
    ''' </summary>
    Public Property _
        CheckBoxContext As String = ""

    ''' <summary>
    ''' Read only by LoadTree, where it decides whether formats with NumberAssignmentType 1 are
    ''' dropped. LoadTree2 does not look at it.
    ''' </summary>
    Public Property MyContext As String = ""
    ''' <summary>
    ''' The tree is not built here but in Loaded, so a caller can set JustVisible, ExistingUid and
    ''' CheckBoxContext after construction and before showing the window.
    ''' </summary>
    Public Sub New(Optional context As String = "")
        InitializeComponent()
        MyContext = context
    End Sub

    ''' <summary>
    ''' Raised only by the SelectedFormat and MaxDescriptionWidth setters, and only when their value
    ''' actually changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Filled by LoadBinderCollection and LoadFormatCollection and read by LoadTree. LoadTree2
    ''' queries the database directly and does not read these collections.
    ''' </summary>
    Public Property AllBinders As New Collection
    Public Property FormatsWithoutBinders As New Collection

    ''' <summary>
    ''' When True, whether set by the caller or forced in Loaded because the tree has no format, the
    ''' window is browse-only. OK and the checkbox are hidden, Cancel reads "Close", and
    ''' double-clicks are ignored.
    ''' </summary>
    Public Property JustVisible As Boolean = False
    ''' <summary>
    ''' The result for the caller after the window closes. Zero means no format was resolved. Cancel
    ''' leaves it at whatever value it already had.
    ''' </summary>
    Public Property SelectedFormatId As Long = 0
    ''' <summary>
    ''' When greater than zero, Loaded first tries the initial format stored for this document
    ''' through GetInitialFormatForUid, and only then falls back to the last-used format.
    ''' </summary>
    Friend Property ExistingUid As Long = 0

    Private Property _selectedFormat As Format
    ''' <summary>
    ''' The setter acts only when nothing is selected yet or the Id differs. Assigning another
    ''' Format instance with the same Id raises no event. Before storing the value it loads the
    ''' format's properties once, then shows exactly one of the two example-file text boxes
    ''' according to FolderHiddenInUi.
    ''' </summary>
    Public Property SelectedFormat As Format
        Get
            Return _selectedFormat
        End Get
        Set(value As Format)
            SharedCode.Log.Write($"{Now.ToString} FormatList.SelectedFormat.Set")
            Dim updateFormat As Boolean = False
            If IsNothing(_selectedFormat) Then
                SharedCode.Log.Write($"FormatList.SelectedFormat.Set: SelectedFormat is nothing - will update")
                updateFormat = True
            Else
                If _selectedFormat.Id <> value.Id Then
                    SharedCode.Log.Write($"FormatList.SelectedFormat.Set: SelectedFormat is different - will update")
                    updateFormat = True
                End If
            End If

            If updateFormat Then
                SharedCode.Log.Write($"FormatList.SelectedFormat.Set: updating selected format - {value.Description}")
                ' PropertiesSet guards SetProperties, so each Format instance loads its properties
                ' once, however often it is reselected.
                If value.PropertiesSet = False Then
                    SharedCode.Log.Write($"FormatList.SelectedFormat.Set: first time this format ({value.Description}) has been loaded - getting properties")
                    value.SetProperties()
                End If
                _selectedFormat = value
                ' The two text boxes always flip together, so exactly one example-file box is
                ' visible for the selected format.
                If value.FolderHiddenInUi Then
                    txtExampleFile.Visibility = Visibility.Hidden
                    txtModifiedExampleFile.Visibility = Visibility.Visible
                Else
                    txtExampleFile.Visibility = Visibility.Visible
                    txtModifiedExampleFile.Visibility = Visibility.Hidden
                End If
                SharedCode.Log.Write($"FormatList.SelectedFormat.Set: updating UI for selected format - {value.Description}")
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedFormat"))
            End If

        End Set
    End Property

    Private Property _MaxDescriptionWidth As Double
    ''' <summary>
    ''' Raises PropertyChanged only on a real change. A Double is never Nothing, so the inequality
    ''' decides. For example, setting 510 twice in a row raises the event once.
    ''' </summary>
    Public Property MaxDescriptionWidth As Double
        Get
            Return _MaxDescriptionWidth
        End Get
        Set(value As Double)
            Dim updateSetting As Boolean = False
            If IsNothing(_MaxDescriptionWidth) Then
                updateSetting = True
            Else
                If _MaxDescriptionWidth <> value Then
                    updateSetting = True
                End If
            End If

            If updateSetting Then
                _MaxDescriptionWidth = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxDescriptionWidth"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the tree straight from database rows without creating Format objects. Each binder
    ''' becomes a node tagged "B"+id holding its non-hidden formats as children tagged "F"+id.
    ''' Formats whose binder is missing or unknown are then added at the top level, after all
    ''' binders. Rows with an id of 0 or less, or an empty name, are skipped. A Format is created
    ''' later, in SetSelectedFormat, from the tag.
    ''' </summary>
    Private Sub LoadTree2()
        Log.Write($"{Now.ToString} LoadTree2")
        treeMain.Items.Clear()
        Dim select1 As String = ""
        Dim recordsetBinders As New List(Of List(Of String))
        Dim recordsetFormats As New List(Of List(Of String))

        Log.Write($"{Now.ToString} Loading binders...")
        select1 = "SELECT ID, NAME FROM AUTONUMBERBINDERS ORDER BY NAME"
        recordsetBinders = SharedCode.DBConnection.GetRecordset(select1)

        For Each binder As List(Of String) In recordsetBinders
            ' The binder id is converted explicitly. The format ids below rely on implicit
            ' string-to-Long conversion of the same recordset strings.
            Dim binderId As Long = Convert.ToInt64(binder(0))
            Dim binderName As String = binder(1)
            If binderId > 0 And binderName <> "" Then
                Log.Write($"{vbTab}{Now.ToString} Loading binder: {binderName}")
                Dim myBinderLabel As New BinderLabel
                myBinderLabel.txtname.Text = binderName
                myBinderLabel.Tag = "B" & binderId.ToString
                Dim myTreeBinder As New System.Windows.Controls.TreeViewItem
                myTreeBinder.Tag = "B" & binderId.ToString
                myTreeBinder.Header = myBinderLabel
                treeMain.Items.Add(myTreeBinder)

                ' Formats are matched to binders by name, not id. Single quotes are doubled for
                ' the SQL literal, so a name like Shop's becomes 'Shop''s'. HiddenInUI values of 1
                ' or -1 hide a format, and NULL counts as visible.
                select1 = $"SELECT ID, DESCRIPTION FROM AUTONUMBER WHERE BINDER = '{Replace(binderName, "'", "''")}' " _
                    & "AND (HiddenInUI IS NULL OR (HiddenInUI <> 1 AND HiddenInUI <> -1)) ORDER BY DESCRIPTION"
                Dim recordsetFormatsThisBinder As List(Of List(Of String)) = SharedCode.DBConnection.GetRecordset(select1)
                For Each oFormat As List(Of String) In recordsetFormatsThisBinder
                    Dim formatId As Long = oFormat(0)
                    Dim formatName As String = oFormat(1)
                    If formatId > 0 And formatName <> "" Then
                        Log.Write($"{vbTab}{vbTab}{Now.ToString} Loading format: {formatName}")
                        Dim myFormatLabel As New FormatLabel
                        myFormatLabel.txtName.Text = formatName
                        myFormatLabel.Tag = "F" & formatId.ToString
                        Dim myTreeFormat As New System.Windows.Controls.TreeViewItem
                        myTreeFormat.Tag = "F" & formatId.ToString
                        myTreeFormat.Header = myFormatLabel
                        ' Only format nodes get the double-click handler. Double-clicking a binder
                        ' just expands or collapses it.
                        AddHandler myTreeFormat.MouseDoubleClick, AddressOf FormatDoubleClicked

                        ' The binder node was already added to the tree above, so a binder with no
                        ' visible formats still appears, with no children.
                        myTreeBinder.Items.Add(myTreeFormat)
                        AtLeastOneFormatInList = True
                    End If
                Next
            End If
        Next


        Log.Write($"{Now.ToString} Loading formats without binders...")
        ' The subquery excludes NULL names because a NOT IN list containing NULL makes the test
        ' unknown for every row, which would drop all orphan formats. NOT LIKE '' with no wildcard
        ' acts as a plain not-empty test.
        select1 = $"SELECT ID, DESCRIPTION FROM AUTONUMBER WHERE (BINDER IS NULL " _
        & $"OR BINDER = '' " _
        & $"OR BINDER NOT IN (SELECT NAME FROM AUTONUMBERBINDERS WHERE NAME IS NOT NULL AND NAME NOT LIKE '')) AND (HiddenInUI IS NULL " _
        & $"OR (HiddenInUI <> 1 AND HiddenInUI <> -1)) ORDER BY DESCRIPTION"

        recordsetFormats = SharedCode.DBConnection.GetRecordset(select1)
        For Each oFormat As List(Of String) In recordsetFormats
            Dim formatId As Long = oFormat(0)
            Dim formatName As String = oFormat(1)
            If formatId > 0 And formatName <> "" Then
                Log.Write($"{vbTab}{Now.ToString} Loading format: {formatName}")
                Dim myFormatLabel As New FormatLabel
                myFormatLabel.txtName.Text = formatName
                myFormatLabel.Tag = "F" & formatId.ToString
                Dim myTreeFormat As New System.Windows.Controls.TreeViewItem
                myTreeFormat.Tag = "F" & formatId.ToString
                myTreeFormat.Header = myFormatLabel
                AddHandler myTreeFormat.MouseDoubleClick, AddressOf FormatDoubleClicked
                ' Top-level formats come after every binder node. SelectFirstFormatInTree
                ' therefore finds the first of these, by description, before it looks inside
                ' binders.
                treeMain.Items.Add(myTreeFormat)
                AtLeastOneFormatInList = True
            End If
        Next

        Log.Write($"{Now.ToString} END LoadTree2")

    End Sub

    ''' <summary>
    ''' This builder works from the AllBinders and FormatsWithoutBinders collections. It reuses each
    ''' object's cached label and tree item, creating them only on first use. It checks hidden state
    ''' and context per format against the database.
    ''' </summary>
    Private Sub LoadTree() 'Use LoadTree2 instead
        Log.Write($"{Now.ToString} LoadTree")
        treeMain.Items.Clear()

        For Each oBinder As Binder In AllBinders
            Log.Write($"{Now.ToString} LoadTree: loading binder {oBinder.Name}")
            oBinder.HasChanged = False 'temp
            If IsNothing(oBinder.MyLabel) Then
                oBinder.MyLabel = New BinderLabel(oBinder)
            End If

            If IsNothing(oBinder.MyTreeITem) Then
                oBinder.MyTreeITem = New System.Windows.Controls.TreeViewItem
                oBinder.MyTreeITem.Header = oBinder.MyLabel
            Else
                ' An existing tree item is detached first because a WPF element can have only one
                ' logical parent, and adding it again while attached would throw.
                Application.RemoveTreeItemFromParent(oBinder.MyTreeITem)
            End If
            ' Clearing the binder's children keeps a rebuild from duplicating format nodes.
            oBinder.MyTreeITem.Items.Clear()

            For Each oFormatFromBinder As Format In oBinder.MyFormats
                Log.Write($"{Now.ToString} LoadTree: loading format {oFormatFromBinder.Description} in binder {oBinder.Name}")
                oFormatFromBinder.HasChanged = False 'temp
                Log.Write("Initializing format label: " & oFormatFromBinder.Id)
                If IsNothing(oFormatFromBinder.MyLabel) Then
                    oFormatFromBinder.MyLabel = New FormatLabel(oFormatFromBinder)
                End If
                Log.Write("Initializing tree item: " & oFormatFromBinder.Id)
                If IsNothing(oFormatFromBinder.MyTreeItem) Then
                    oFormatFromBinder.MyTreeItem = New System.Windows.Controls.TreeViewItem
                    oFormatFromBinder.MyTreeItem.Header = oFormatFromBinder.MyLabel
                    AddHandler oFormatFromBinder.MyTreeItem.MouseDoubleClick, AddressOf FormatDoubleClicked
                Else
                    Application.RemoveTreeItemFromParent(oFormatFromBinder.MyTreeItem)
                End If

                Log.Write("Checking if hidden: " & oFormatFromBinder.Id)
                Dim WillAdd As Boolean = True
                ' HIDDENINUI is compared as text, so only the exact strings "1" and "-1" hide a
                ' format.
                If SharedCode.DBConnection.GetValue("SELECT HIDDENINUI FROM AUTONUMBER WHERE ID = " & oFormatFromBinder.Id) = "1" _
                Or SharedCode.DBConnection.GetValue("SELECT HIDDENINUI FROM AUTONUMBER WHERE ID = " & oFormatFromBinder.Id) = "-1" Then
                    Log.Write("format is hidden in ui")
                    WillAdd = False
                Else
                    Log.Write("format is not hidden - checking context")
                    If IsNothing(MyContext) Then MyContext = ""
                    Log.Write("Context is -->" & MyContext & "<--")
                    ' For SAVE_AS, SAVE_AS_LINKED_DRAWING, GET_FILENAME_BEFORE_SAVEAS,
                    ' NEW_BOM_ITEM or an empty context, every visible format is added. Any other
                    ' context, for example RENAME, also drops formats whose NumberAssignmentType
                    ' is "1".
                    Select Case MyContext.ToUpper
                        Case "SAVE_AS", "SAVE_AS_LINKED_DRAWING", "GET_FILENAME_BEFORE_SAVEAS", "NEW_BOM_ITEM", ""
                            Log.Write("will add format...")
                        Case Else
                            Log.Write("checking NumberAssignmentType...")
                            If SharedCode.DBConnection.GetValue("SELECT NumberAssignmentType FROM AUTONUMBER WHERE ID = " & oFormatFromBinder.Id) = "1" Then
                                Log.Write("will not add - NumberAssignmentType is 1...")
                                WillAdd = False
                            End If
                    End Select
                    Log.Write("after check context...")
                End If

                Log.Write("Will add: " & oFormatFromBinder.Id & ": " & WillAdd)
                If WillAdd Then
                    oBinder.MyTreeITem.Items.Add(oFormatFromBinder.MyTreeItem)
                End If
            Next
            ' The binder is added even when the filters removed all of its formats.
            treeMain.Items.Add(oBinder.MyTreeITem)
        Next

        For Each oFormat As Format In FormatsWithoutBinders
            Log.Write($"{Now.ToString} LoadTree: loading non-binder format {oFormat.Description}")
            oFormat.HasChanged = False 'temp
            If IsNothing(oFormat.MyLabel) Then
                oFormat.MyLabel = New FormatLabel(oFormat)
            End If

            If IsNothing(oFormat.MyTreeItem) Then
                oFormat.MyTreeItem = New System.Windows.Controls.TreeViewItem
                oFormat.MyTreeItem.Header = oFormat.MyLabel
                AddHandler oFormat.MyTreeItem.MouseDoubleClick, AddressOf FormatDoubleClicked
            Else
                Application.RemoveTreeItemFromParent(oFormat.MyTreeItem)
            End If

            ' The hidden test is inverted here: a format is considered only when HIDDENINUI is
            ' neither "1" nor "-1".
            If SharedCode.DBConnection.GetValue("SELECT HIDDENINUI FROM AUTONUMBER WHERE ID = " & oFormat.Id) <> "1" _
            And SharedCode.DBConnection.GetValue("SELECT HIDDENINUI FROM AUTONUMBER WHERE ID = " & oFormat.Id) <> "-1" Then
                Log.Write("format is not hidden - checking context")
                Dim WillAdd As Boolean = True
                If IsNothing(MyContext) Then MyContext = ""
                Log.Write("Context is -->" & MyContext & "<--")
                Select Case MyContext.ToUpper
                    Case "SAVE_AS", "SAVE_AS_LINKED_DRAWING", "GET_FILENAME_BEFORE_SAVEAS", "NEW_BOM_ITEM", ""
                        Log.Write("will add format...")
                    Case Else
                        Log.Write("checking NumberAssignmentType...")
                        If SharedCode.DBConnection.GetValue("SELECT NumberAssignmentType FROM AUTONUMBER WHERE ID = " & oFormat.Id) = "1" Then
                            Log.Write("will not add - NumberAssignmentType is 1...")
                            WillAdd = False
                        End If
                End Select
                Log.Write("after check context...")

                If WillAdd Then
                    treeMain.Items.Add(oFormat.MyTreeItem)
                End If
            End If
        Next
        Log.Write($"{Now.ToString} END LoadTree")
    End Sub

    ''' <summary>
    ''' Rebuilds AllBinders from the binder ids. An id becomes a Binder only if it converts to a
    ''' positive Int32. For example, "12" becomes Binder(12), while "abc" fails IsNumeric.
    ''' "3000000000" passes IsNumeric, but Convert.ToInt32 overflows and the Catch turns it into -1,
    ''' so it is skipped.
    ''' </summary>
    Private Sub LoadBinderCollection()
        Log.Write($"{Now.ToString} LoadBinderCollection")
        AllBinders.Clear()
        Dim select1 As String = "Select DISTINCT(ID), NAME FROM AUTONUMBERBINDERS ORDER BY NAME"
        Log.Write("Getting all values")
        Dim allIds As List(Of String) = SharedCode.DBConnection.GetAllValues(select1)
        Log.Write("allIds.count: " & allIds.Count)
        For Each binderId As String In allIds
            Log.Write($"{Now.ToString} LoadBinderCollection: initializing binder id: " & binderId)
            Dim myBinderId As Integer = -1
            If IsNumeric(binderId) Then
                Try
                    myBinderId = Convert.ToInt32(binderId)
                Catch ex As Exception
                    myBinderId = -1
                End Try
            End If
            If myBinderId > 0 Then
                Log.Write("Creating a new binder: " & myBinderId)
                Dim oBinder As New Binder(myBinderId)
                Log.Write("Adding binder to collection")
                AllBinders.Add(oBinder)
            End If
        Next
        Log.Write($"{Now.ToString} END LoadBinderCollection")
    End Sub

    ''' <summary>
    ''' Rebuilds FormatsWithoutBinders with the same id conversion. Each Format is stored under its
    ''' Id as the Collection key. DISTINCT keeps the keys unique, which matters because adding a
    ''' duplicate key to a VB Collection throws.
    ''' </summary>
    Private Sub LoadFormatCollection()
        Log.Write($"{Now.ToString} LoadFormatCollection")
        FormatsWithoutBinders.Clear()
        Dim select1 As String = "SELECT DISTINCT(ID), DESCRIPTION FROM AUTONUMBER WHERE (BINDER IS NULL OR BINDER = '' OR BINDER NOT IN (SELECT NAME FROM AUTONUMBERBINDERS)) AND (HiddenInUI IS NULL OR (HiddenInUI <> 1 AND HiddenInUI <> -1)) ORDER BY DESCRIPTION"
        Dim allIds As List(Of String) = SharedCode.DBConnection.GetAllValues(select1)
        For Each formatId As String In allIds
            Log.Write($"{Now.ToString} LoadFormatCollection: Loading format: " & formatId)
            Dim myFormatId As Integer = -1
            If IsNumeric(formatId) Then
                Try
                    myFormatId = Convert.ToInt32(formatId)
                Catch ex As Exception
                    myFormatId = -1
                End Try
            End If
            If myFormatId > 0 Then
                Dim oFormat As New Format(myFormatId)
                FormatsWithoutBinders.Add(oFormat, oFormat.Id)
            End If
        Next
        Log.Write($"{Now.ToString} END LoadFormatCollection")
    End Sub

    ''' <summary>
    ''' Acts only when the selected node's header is a FormatLabel, so selecting a binder leaves
    ''' SelectedFormat as it was. The id comes from the label tag with "F" removed: "F42" becomes
    ''' 42. The new Format is cached on the label, so reselecting the node reuses it and its loaded
    ''' properties.
    ''' </summary>
    Private Sub SetSelectedFormat()
        SharedCode.Log.Write($"{Now.ToString} FormatList.SetSelectedFormat")
        If Not IsNothing(treeMain.SelectedItem) Then
            Dim temptreeItem As System.Windows.Controls.TreeViewItem = treeMain.SelectedItem
            If temptreeItem.Header.GetType Is GetType(FormatLabel) Then
                Dim tempFormatLabel As FormatLabel = temptreeItem.Header
                Dim tempFormatId As Long = Convert.ToInt64(Replace(tempFormatLabel.Tag, "F", ""))
                If IsNothing(tempFormatLabel.MyFormat) Then
                    tempFormatLabel.MyFormat = New Format(tempFormatId)
                    tempFormatLabel.MyFormat.SetProperties()
                End If
                SelectedFormat = tempFormatLabel.MyFormat
            End If
        End If
        SharedCode.Log.Write($"{Now.ToString} END FormatList.SetSelectedFormat")
    End Sub
    ''' <summary>
    ''' Every selection change goes through SetSelectedFormat, so the bound details always follow
    ''' the highlighted format node.
    ''' </summary>
    Private Sub treeMain_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles treeMain.SelectedItemChanged
        SharedCode.Log.Write($"{Now.ToString} FormatList.treeMain.SelectedItemChanged")
        SetSelectedFormat()
    End Sub

    ''' <summary>
    ''' Does nothing in browse-only mode. Otherwise it resolves the current selection and, on
    ''' success, records the choice like btnOK_Click and closes. On failure the window stays open
    ''' with SelectedFormatId at 0.
    ''' </summary>
    Private Sub FormatDoubleClicked(sender As Object, e As RoutedEventArgs)
        If Not JustVisible Then
            Dim myFormat As Format = Nothing
            SetSelectedFormat()
            myFormat = SelectedFormat
            If IsNothing(myFormat) = False Then
                SelectedFormatId = myFormat.Id
                Log.Write("FormatDoubleClicked: Format ID: " & SelectedFormatId)
                ' The last-used slot for the context is always updated, and the fixed slot only
                ' when the checkbox is ticked. For example, SAVE_AS with id 42 and the box clear
                ' sets LastSaveAsFormat to 42 and leaves SaveAsFormat unchanged.
                Select Case CheckBoxContext.ToUpper
                    Case "SAVE_AS"
                        If checkOnlyUseSelectedFormat.IsChecked Then
                            Application.SaveAsFormat = SelectedFormatId
                        End If
                        Application.LastSaveAsFormat = SelectedFormatId
                    Case "RENAME"
                        If checkOnlyUseSelectedFormat.IsChecked Then
                            Application.RenameFormat = SelectedFormatId
                        End If
                        Application.LastRenameFormat = SelectedFormatId
                    Case "ADW"
                        If checkOnlyUseSelectedFormat.IsChecked Then
                            Application.AdwFormat = SelectedFormatId
                        End If
                        Application.LastAdwFormat = SelectedFormatId
                End Select
                Me.Close()
            Else
                SelectedFormatId = 0
                Log.Write("ERROR: FormatDoubleClicked: Unable to get selected format!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads AUTONUMBER_INITIAL_FORMAT from the document table, whose table and uid column names
    ''' come from Localizer, then checks that an AUTONUMBER row with that id still exists. It
    ''' returns 0 for an empty, non-numeric or missing format. For example, a stored "17" whose
    ''' format was deleted gives an empty second lookup and returns 0.
    ''' </summary>
    Private Function GetInitialFormatForUid(ByVal uid As Long) As Long
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim initialFormat As Long = 0
        Dim theSelect As String = String.Format("SELECT AUTONUMBER_INITIAL_FORMAT FROM {0} WHERE {1} = {2}", SharedCode.Localizer.DocTable, SharedCode.Localizer.UidField, uid.ToString)
        Dim initialFormatId As String = SharedCode.DBConnection.GetValue(theSelect)
        Dim initialFormatNumber As Long = 0
        If initialFormatId <> "" AndAlso Long.TryParse(initialFormatId, initialFormatNumber) Then
            theSelect = String.Format("SELECT ID FROM AUTONUMBER WHERE ID = {0}", initialFormatNumber.ToString)
            Dim actualFormatId As String = SharedCode.DBConnection.GetValue(theSelect)
            If actualFormatId <> "" Then
                If Not Long.TryParse(actualFormatId, initialFormat) Then 'converts to long. If successful, returns true, sets initialFormat to id value as a long
                    initialFormat = 0
                End If
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, initialFormat.ToString)
        Return initialFormat
    End Function


    Private Sub FormatList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.DataContext = Me 'Required for databinding in XAML to work - DO NOT REMOVE
        SharedCode.WinPositions.LoadWindowPosition(Me)
        ' The tree is built here, after the caller has had the chance to set JustVisible,
        ' ExistingUid and CheckBoxContext.
        LoadTree2()
        ' A window opened for picking is still forced into browse-only mode when the tree is empty
        ' or holds binders without any format.
        If JustVisible = False Then
            If treeMain.Items.Count = 0 Then
                JustVisible = True
            Else
                If AtLeastOneFormatInList = False Then
                    JustVisible = True
                End If
            End If
        End If
        If JustVisible Then
            btnOK.IsEnabled = False
            btnOK.Visibility = Visibility.Hidden
            btnCancel.Content = "Close"
            checkOnlyUseSelectedFormat.IsEnabled = False
            checkOnlyUseSelectedFormat.Visibility = Visibility.Hidden
            ' In browse-only mode the first format is highlighted so its details show, but nothing
            ' is recorded.
            SelectFirstFormatInTree()
        Else
            Dim initialFormat As Long = 0
            Dim formatSelected As Boolean = False
            ' The selection priority is the document's stored initial format, then the last-used
            ' format for the current CheckBoxContext, then the first format in the tree.
            If ExistingUid > 0 Then initialFormat = GetInitialFormatForUid(ExistingUid)
            If initialFormat = 0 Then
                Select Case CheckBoxContext.ToUpper
                    Case "SAVE_AS"
                        If Application.LastSaveAsFormat > 0 Then initialFormat = Application.LastSaveAsFormat
                    Case "RENAME"
                        If Application.LastRenameFormat > 0 Then initialFormat = Application.LastRenameFormat
                    Case "ADW"
                        If Application.LastAdwFormat > 0 Then initialFormat = Application.LastAdwFormat
                End Select
            End If

            If initialFormat > 0 Then
                ' Searches top-level format nodes and one level inside each binder, comparing tags
                ' such as "F42". A match inside a binder also expands that binder so the selected
                ' node is visible.
                For Each oBinderOrFormat As System.Windows.Controls.TreeViewItem In treeMain.Items
                    If oBinderOrFormat.Header.GetType() Is GetType(BinderLabel) Then
                        For Each oFormat As System.Windows.Controls.TreeViewItem In oBinderOrFormat.Items
                            If oFormat.Header.GetType() Is GetType(FormatLabel) Then
                                If oFormat.Tag = "F" & initialFormat.ToString Then
                                    oFormat.IsSelected = True
                                    formatSelected = True
                                    oBinderOrFormat.IsExpanded = True
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        If oBinderOrFormat.Header.GetType() Is GetType(FormatLabel) Then
                            If oBinderOrFormat.Tag = "F" & initialFormat.ToString Then
                                oBinderOrFormat.IsSelected = True
                                formatSelected = True
                                Exit For
                            End If
                        End If
                    End If
                    ' The Exit For inside the binder loop leaves only the inner loop, so this flag
                    ' is what stops the outer scan.
                    If formatSelected Then Exit For
                Next
            End If
            ' Also covers an initial format that was filtered out as hidden or no longer has a
            ' node in the tree.
            If formatSelected = False Then SelectFirstFormatInTree()
        End If

        SetMaxWidth()
    End Sub

    ''' <summary>
    ''' The first pass selects the first top-level format node, which the comment calls "No format".
    ''' The second pass selects the first format inside the first binder that has one. If the tree
    ''' holds no format node at all, nothing is selected.
    ''' </summary>
    Private Sub SelectFirstFormatInTree()
        Log.Write($"{Now.ToString} SelectFirstFormatInTree")
        If treeMain.Items.Count > 0 Then
            'select the first format ("no format") if present, otherwise the first format of the first binder
            Dim selected As Boolean = False
            For Each oInTree As System.Windows.Controls.TreeViewItem In treeMain.Items
                If oInTree.Header.GetType() Is GetType(FormatLabel) Then
                    'select first format item in tree - typically labeled "No format"
                    oInTree.IsSelected = True
                    selected = True
                    Exit For
                End If
            Next

            If selected = False Then
                For Each oInTree As System.Windows.Controls.TreeViewItem In treeMain.Items
                    If oInTree.Header.GetType() Is GetType(BinderLabel) Then
                        For Each oFormat As System.Windows.Controls.TreeViewItem In oInTree.Items
                            If oFormat.Header.GetType() Is GetType(FormatLabel) Then
                                oFormat.IsSelected = True
                                selected = True
                                Exit For
                            End If
                        Next
                    End If
                    If selected Then Exit For
                Next
            End If
        End If
        Log.Write($"{Now.ToString} END SelectFirstFormatInTree")
    End Sub

    ''' <summary>
    ''' Leaves 90 units beside the description column. For example, a width of 600 gives 510. This
    ''' runs on Loaded and on every resize, and the setter ignores repeats.
    ''' </summary>
    Private Sub SetMaxWidth()
        Me.MaxDescriptionWidth = Me.Width - 90
    End Sub
    ''' <summary>
    ''' Closes without touching SelectedFormatId or any Application slot.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub FormatList_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        SetMaxWidth()
    End Sub

    ''' <summary>
    ''' Resolves the selection again before reading it, so the result matches the highlighted node
    ''' even if no change event was handled. Unlike a double-click, it always closes. If no format
    ''' was resolved, SelectedFormatId is reset to 0.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim myFormat As Format = Nothing
        SetSelectedFormat()
        myFormat = SelectedFormat
        If IsNothing(myFormat) = False Then
            SelectedFormatId = myFormat.Id
            Select Case CheckBoxContext.ToUpper
                Case "SAVE_AS"
                    If checkOnlyUseSelectedFormat.IsChecked Then
                        Application.SaveAsFormat = SelectedFormatId
                    End If
                    Application.LastSaveAsFormat = SelectedFormatId
                Case "RENAME"
                    If checkOnlyUseSelectedFormat.IsChecked Then
                        Application.RenameFormat = SelectedFormatId
                    End If
                    Application.LastRenameFormat = SelectedFormatId
                Case "ADW"
                    If checkOnlyUseSelectedFormat.IsChecked Then
                        Application.AdwFormat = SelectedFormatId
                    End If
                    Application.LastAdwFormat = SelectedFormatId
            End Select
        Else
            SelectedFormatId = 0
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the window position, paired with LoadWindowPosition in Loaded.
    ''' </summary>
    Private Sub FormatList_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        SharedCode.WinPositions.SaveWindowPosition(Me)
    End Sub

End Class
