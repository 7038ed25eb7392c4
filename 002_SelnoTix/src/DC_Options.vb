Imports System.Collections.ObjectModel

''' <summary>
''' View model of the format options window (AutoNumberOptions) and its panels: the tree of binders
''' and formats, the category tree, the global options, and what the window does with them.
''' Loading, saving, copying and expanding or collapsing categories run in the background.
''' </summary>
Friend Class DC_Options
    Inherits DC_Base
    Implements IBackgroundWorkerHelper

    ''' <summary>
    ''' Created once with Me, the IBackgroundWorkerHelper of this view model; the constructor
    ''' subscribes to this instance's completion event, so replacing it would lose that handler.
    ''' </summary>
    Private Property _myBackgroundProcessor As New BackgroundProcessing(Me)
    Public ReadOnly Property MyBackgroundProcessor As BackgroundProcessing
        Get
            Return _myBackgroundProcessor
        End Get
    End Property

    ''' <summary>
    ''' Holds the job most recently started; both the background method and the completion handler
    ''' in New read it to decide what to do.
    ''' </summary>
    Friend Property CurrentBackgroundProcess As BackgroundProcessType = BackgroundProcessType.Load

    ''' <summary>
    ''' Reads Application.MyGlobalOpts on every access rather than keeping its own reference, so the
    ''' filter methods below always work on whatever that member currently holds.
    ''' </summary>
    Public ReadOnly Property GlobalOptions As GlobalOpts
        Get
            Return Application.MyGlobalOpts
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt as a whole by LoadAllBinders during a load; CreateNewBinder and DeleteBinder then
    ''' add and remove single binders so it stays in step with TopLevelObjects.
    ''' </summary>
    Private Property _allBinders As New ObservableCollection(Of AutoNumberBinder)
    ''' <summary>
    ''' The binders a format can go to: "NONE" (no binder) first, then the binders of the tree.
    ''' </summary>
    Public Property AllBinders As ObservableCollection(Of AutoNumberBinder)
        Get
            Return _allBinders
        End Get
        Set(value As ObservableCollection(Of AutoNumberBinder))
            _allBinders = value
            OnPropertyChanged("AllBinders")
        End Set
    End Property

    ''' <summary>
    ''' Replaced as a whole at the end of a load, so the category tree is swapped in one step.
    ''' </summary>
    Private Property _topCategories As New ObservableCollection(Of AutoNumberCategory)
    Public Property TopCategories As ObservableCollection(Of AutoNumberCategory)
        Get
            Return _topCategories
        End Get
        Set(value As ObservableCollection(Of AutoNumberCategory))
            _topCategories = value
            OnPropertyChanged("TopCategories")
        End Set
    End Property

    ''' <summary>
    ''' Set only when a binder is selected; selecting a format leaves it holding the last binder,
    ''' and only DeleteBinder clears it.
    ''' </summary>
    Private Property _selectedBinder As AutoNumberBinder = Nothing
    Public Property SelectedBinder As AutoNumberBinder
        Get
            Return _selectedBinder
        End Get
        Set(value As AutoNumberBinder)
            _selectedBinder = value
            OnPropertyChanged("SelectedBinder")
        End Set
    End Property

    ''' <summary>
    ''' The target binder of the next copy; Nothing copies without a binder.
    ''' </summary>
    Friend Property NewFormatBinder As AutoNumberBinder = Nothing

    ''' <summary>
    ''' Set together with FormatIsSelected on each selection, so at most one of the two is True, and
    ''' both are False when the selection is Nothing.
    ''' </summary>
    Private Property _binderIsSelected As Boolean = False
    Public Property BinderIsSelected As Boolean
        Get
            Return _binderIsSelected
        End Get
        Set(value As Boolean)
            _binderIsSelected = value
            OnPropertyChanged("BinderIsSelected")
        End Set
    End Property

    Private Property _formatIsSelected As Boolean = False
    Public Property FormatIsSelected As Boolean
        Get
            Return _formatIsSelected
        End Get
        Set(value As Boolean)
            _formatIsSelected = value
            OnPropertyChanged("FormatIsSelected")
        End Set
    End Property

    ''' <summary>
    ''' The query that lists the duplicate formats, and the temporary table it reads; set by
    ''' ShouldShowFormatsWithSameFormatList.
    ''' </summary>
    Friend Property DupFormatsQuery As String = ""
    ''' <summary>
    ''' Set only when ShouldShowFormatsWithSameFormatList returns True.
    ''' </summary>
    Friend Property DupFormatsTable As String = ""

    ''' <summary>
    ''' A format is loaded fully the first time it is selected, a binder so that its number
    ''' settings are written when changed. The selection's kind shows its property panel.
    ''' </summary>
    Public Overrides Property SelectedObject As Object
        Get
            Return MyBase.SelectedObject
        End Get
        Set(value As Object)
            ' The loads run only while Loaded is False; formats placed by AddToTree are already
            ' marked loaded, so they skip them. LoadExampleInfo uses FileExt, which should
            ' therefore be set before a format is first selected.
            If TypeOf value Is AutoNumberFormat AndAlso Not CType(value, AutoNumberFormat).Loaded Then
                Dim frm As AutoNumberFormat = value
                UtilityMethods.LoadFormat(frm, False)
                UtilityMethods.LoadExampleInfo(frm, FileExt)
                UtilityMethods.ResetDrawingExamples(frm)
                UtilityMethods.ResetConfigPreview(frm)
            ElseIf TypeOf value Is AutoNumberBinder Then
                If Not CType(value, AutoNumberBinder).Loaded Then UtilityMethods.LoadBinder(value, False, True)
                SelectedBinder = value
            End If
            ' The flags and SelectedBinder are set before the base setter, which raises
            ' SelectedObject and then, for a format, sets SelectedFormat. Selecting Nothing clears
            ' both flags but leaves SelectedFormat as it was.
            FormatIsSelected = TypeOf value Is AutoNumberFormat
            BinderIsSelected = TypeOf value Is AutoNumberBinder
            MyBase.SelectedObject = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read over AllFormats, so formats inside binders count as well as top-level
    ''' ones.
    ''' </summary>
    Public ReadOnly Property FormatsUnsaved As Boolean
        Get
            Return AllFormats().Exists(Function(f) f.UnsavedChanges)
        End Get
    End Property

#Region "Background work"
    Friend Sub StartABackgroundProcess(pType As BackgroundProcessType)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, pType.ToString)
        ' The type must be stored before StartProcessing, since the work and the completion
        ' handler read CurrentBackgroundProcess instead of receiving it as an argument.
        CurrentBackgroundProcess = pType
        MyBackgroundProcessor.StartProcessing(pType.ToString, "Please wait", "", -1, "", -2, "")
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, pType.ToString)
    End Sub

    Public Sub BackgroundWorker_MainWork_BackgroundThread() Implements IBackgroundWorkerHelper.BackgroundWorker_MainWork_BackgroundThread
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, CurrentBackgroundProcess.ToString)
        Select Case CurrentBackgroundProcess
            Case BackgroundProcessType.Load
                ' The binder list is built from TopLevelObjects, so it must follow
                ' LoadTopLevelObjects.
                UtilityMethods.LoadTopLevelObjects(TopLevelObjects, True)
                LoadAllBinders()
                Dim cats As New ObservableCollection(Of AutoNumberCategory)
                ' Top categories are the children of the row named ROOT, excluding ROOT itself and
                ' rows flagged as class or subtree; a NULL flag counts as not set.
                Dim sql As String = "SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories WHERE PARENT IN (SELECT ID FROM TblCategories WHERE NAME = 'ROOT') AND NAME <> 'ROOT' AND (isClass IS NULL OR isClass <> 'Y') AND (isSubTree IS NULL OR isSubTree <> 'Y') ORDER BY NAME"
                For Each r As DataRow In SharedCode.DBConnection.GetDataTable(sql, SharedCode.MyMwPdmApi.DbwCustConnStr).Rows
                    Dim cat As AutoNumberCategory = NewCategory(cats, r, Nothing)
                    ' Each top category gets its own children at once; deeper levels load in
                    ' CategoryExpanded, so the loaded tree is always one level ahead of what has
                    ' been expanded.
                    LoadChildCategories(cat)
                Next
                TopCategories = cats
            Case BackgroundProcessType.SaveFormat
                ' UnsavedChanges is cleared only when SaveFormat reports success, so a format
                ' whose save failed stays marked.
                If Not IsNothing(SelectedFormat) AndAlso UtilityMethods.SaveFormat(SelectedFormat) Then SelectedFormat.UnsavedChanges = False
            Case BackgroundProcessType.SaveAll
                For Each frm As AutoNumberFormat In AllFormats()
                    ' Formats without changes are skipped, and each format's flag is cleared only
                    ' on its own successful save.
                    If frm.UnsavedChanges AndAlso UtilityMethods.SaveFormat(frm) Then frm.UnsavedChanges = False
                Next
            Case BackgroundProcessType.CopyFormat
                CopyFormat()
            Case BackgroundProcessType.ExpandCategories
                SetExpanded(TopCategories, True)
            Case BackgroundProcessType.CollapseCategories
                SetExpanded(TopCategories, False)
        End Select
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, CurrentBackgroundProcess.ToString)
    End Sub

    Private Sub LoadAllBinders()
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        ' NONE is a fresh binder object with no database row; it stands for "no binder" in the
        ' pick list and is never in TopLevelObjects.
        Dim binders As New ObservableCollection(Of AutoNumberBinder) From {New AutoNumberBinder() With {.Name = "NONE"}}
        For Each obj As Object In TopLevelObjects
            If TypeOf obj Is AutoNumberBinder Then binders.Add(obj)
        Next
        AllBinders = binders
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    ''' <summary>
    ''' The copy made in the background; it joins the tree when the work has completed.
    ''' </summary>
    Private Property CopiedFormat As AutoNumberFormat = Nothing

    Public Sub New()
        AddHandler MyBackgroundProcessor.BackgroundWorker_Completed,
            Sub()
                ' The copy joins the tree only after the job has completed and only if it saved.
                ' CopiedFormat is cleared after every job, so a later job cannot add the same copy
                ' again.
                If CurrentBackgroundProcess = BackgroundProcessType.CopyFormat AndAlso Not IsNothing(CopiedFormat) Then AddToTree(CopiedFormat, NewFormatBinder)
                CopiedFormat = Nothing
            End Sub
    End Sub

    ''' <summary>
    ''' A copy is the format as saved, named "name - Copy" (then "- Copy2"...) in NewFormatBinder;
    ''' in a linking binder it starts at the binder's number.
    ''' </summary>
    Private Sub CopyFormat()
        If IsNothing(SelectedFormat) Then Return
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, SelectedFormat.Name)
        ' A new object with the selected format's Id is loaded from the database, so edits of the
        ' selected format not yet saved are not copied.
        Dim copy As New AutoNumberFormat(SelectedFormat.Id)
        UtilityMethods.LoadFormat(copy, False)
        Dim name As String = SelectedFormat.Name & " - Copy"
        Dim n As Integer = 1
        Dim message As String = ""
        ' Tries "Name - Copy", then "Name - Copy2", "Name - Copy3" and so on; for example, if
        ' "Pump - Copy" and "Pump - Copy2" exist, the copy is named "Pump - Copy3". There is never
        ' a "Copy1".
        While Not OkNameForNewFormat(name, message)
            n += 1
            name = SelectedFormat.Name & " - Copy" & n.ToString
        End While
        ' Id is reset only after LoadFormat has read the original row by that Id.
        copy.Id = 0
        copy.Name = name
        ' An empty BinderName means no binder, the same as MoveFormat and DeleteBinder use.
        copy.BinderName = If(IsNothing(NewFormatBinder), "", NewFormatBinder.Name)
        If Not IsNothing(NewFormatBinder) AndAlso NewFormatBinder.LinkFormatNumbers Then copy.NumberVal = NewFormatBinder.LinkedNumber
        If UtilityMethods.SaveFormat(copy) Then CopiedFormat = copy
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
    End Sub

    ''' <summary>
    ''' Walks only categories already in MyChildren; levels not loaded yet are not reached.
    ''' </summary>
    Private Sub SetExpanded(cats As ObservableCollection(Of AutoNumberCategory), expand As Boolean)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, expand.ToString)
        For Each cat As AutoNumberCategory In cats
            cat.IsExpanded = expand
            SetExpanded(cat.MyChildren, expand)
        Next
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, expand.ToString)
    End Sub
#End Region

#Region "Categories"
    Private Function NewCategory(col As ObservableCollection(Of AutoNumberCategory), r As DataRow, parent As AutoNumberCategory) As AutoNumberCategory
        ' r(1) is the NAME column, the second column of every category query here (ID, NAME,
        ' SUBTREE).
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, r(1).ToString)
        Dim cat As New AutoNumberCategory
        UtilityMethods.AddCategoryToCollection(col, r, cat)
        cat.MyParent = parent
        ' The path from the top, joined by commas: a top category "Parts" gets "Parts", its child
        ' "Bolts" gets "Parts,Bolts". Parents are built before their children, so the parent's
        ' string is always ready.
        cat.LinkedCategoryString = If(IsNothing(parent), cat.Name, parent.LinkedCategoryString & "," & cat.Name)
        AddHandler cat.ExpandedForTheFirstTime, AddressOf CategoryExpanded
        AddHandler cat.Checked, AddressOf CategoryChecked
        AddHandler cat.UnChecked, AddressOf CategoryUnChecked
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, cat.LinkedCategoryString)
        Return cat
    End Function

    ''' <summary>
    ''' The category's children, and those of its subtree, each checked as the selected format
    ''' links them.
    ''' </summary>
    Private Sub LoadChildCategories(cat As AutoNumberCategory)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, cat.LinkedCategoryString)
        Dim children As New ObservableCollection(Of AutoNumberCategory)
        ' Both parameters are the category's Id; "ID <> ?" keeps a row that names itself as parent
        ' from becoming its own child.
        Dim sql As String = "SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories where parent = ? AND ID <> ? ORDER BY NAME"
        For Each r As DataRow In SharedCode.DBConnection.GetDataTable(sql, SharedCode.MyMwPdmApi.DbwCustConnStr, cat.Id, cat.Id).Rows
            NewCategory(children, r, cat)
        Next
        ' SubTree holds the Id of a subtree row; that row's children are appended after the
        ' category's own, both lists sorted by name. The subquery returns the Id only if that row
        ' is flagged 'y', so an unflagged row adds no children.
        If cat.SubTree > 0 Then
            sql = "SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories where parent = (select id from TblCategories where isSubTree = 'y' and id = ?)"
            For Each r As DataRow In SharedCode.DBConnection.GetDataTable(sql, SharedCode.MyMwPdmApi.DbwCustConnStr, cat.SubTree).Rows
                ' These children get cat as their parent, so their linked paths run through cat
                ' and not through the subtree row.
                NewCategory(children, r, cat)
            Next
        End If
        cat.MyChildren = children
        ' Marking the category as loaded keeps CategoryExpanded from querying it again.
        cat.ChildrenLoaded = True
        ' Check marks come from the format selected at load time; categories loaded later use
        ' whatever format is selected then.
        If Not IsNothing(SelectedFormat) Then UtilityMethods.LoadLinkedCategories(SelectedFormat, children)
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, cat.LinkedCategoryString)
    End Sub

    Private Sub CategoryExpanded(sender As Object, e As EventArgs)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        For Each child As AutoNumberCategory In CType(sender, AutoNumberCategory).MyChildren
            ' On first expansion each child loads its own children, keeping the loaded tree one
            ' level ahead.
            If Not child.ChildrenLoaded Then LoadChildCategories(child)
        Next
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub CategoryChecked(sender As Object, e As EventArgs)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        Dim linked As String = CType(sender, AutoNumberCategory).LinkedCategoryString
        ' The case-insensitive duplicate test keeps a re-check from adding the path twice or
        ' marking the format unsaved for nothing.
        If Not IsNothing(SelectedFormat) AndAlso Not SelectedFormat.LinkedCategories.Contains(linked, StringComparer.OrdinalIgnoreCase) Then
            UtilityMethods.AddToLinkedCategories(SelectedFormat, linked)
            SelectedFormat.UnsavedChanges = True
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    ''' <summary>
    ''' Unlinks the category and every category under it, loaded or not.
    ''' </summary>
    Private Sub CategoryUnChecked(sender As Object, e As EventArgs)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        Dim linked As String = CType(sender, AutoNumberCategory).LinkedCategoryString
        ' The comma in the prefix test limits removal to descendants: unchecking "Parts" removes
        ' "Parts" and "Parts,Bolts" but keeps "PartsOld". The format is marked unsaved only if
        ' something was removed.
        If Not IsNothing(SelectedFormat) AndAlso SelectedFormat.LinkedCategories.RemoveAll(Function(c) c.Equals(linked, StringComparison.OrdinalIgnoreCase) OrElse c.StartsWith(linked & ",", StringComparison.OrdinalIgnoreCase)) > 0 Then
            SelectedFormat.UnsavedChanges = True
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub
#End Region

#Region "Formats and binders"
    ''' <summary>
    ''' A name is refused when it is empty or another format (or binder) has it, in any case;
    ''' message then says why.
    ''' </summary>
    Friend Function OkNameForNewFormat(name As String, ByRef message As String) As Boolean
        ' The names are read from the database and compared in memory, ignoring case.
        Return OkName(name, "format", "SELECT DISTINCT(DESCRIPTION) FROM AUTONUMBER", message)
    End Function

    Friend Function OkNameForNewBinder(name As String, ByRef message As String) As Boolean
        Return OkName(name, "binder", "SELECT DISTINCT(NAME) FROM AutoNumberBinders", message)
    End Function

    Private Function OkName(name As String, kind As String, query As String, ByRef message As String) As Boolean
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
        Dim ok As Boolean = False
        ' Trim is used only for the empty test; the name itself is compared untrimmed, so " Pump"
        ' does not match "Pump".
        If name.Trim = "" Then
            message = "Please enter a valid name for the " & kind
        ElseIf SharedCode.DBConnection.GetAllValues(query).Exists(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase)) Then
            message = "The " & kind & " name " & name & " already exists - please try again"
        Else
            ok = True
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name & "|" & ok.ToString)
        Return ok
    End Function

    ''' <summary>
    ''' A new format has the default settings; in a linking binder it starts at the binder's number.
    ''' </summary>
    Friend Sub CreateNewFormat(name As String, bind As AutoNumberBinder)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
        Dim frm As New AutoNumberFormat With {.Name = name}
        If Not IsNothing(bind) Then
            frm.BinderName = bind.Name
            If bind.LinkFormatNumbers Then frm.NumberVal = bind.LinkedNumber
        End If
        ' The format is saved first; if the save fails, nothing is added to the tree or selected.
        If UtilityMethods.SaveFormat(frm) Then
            AddToTree(frm, bind)
            ' AddToTree has already set Loaded, so the SelectedObject setter skips reloading the
            ' new format.
            SelectedObject = frm
            frm.IsSelected = True
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
    End Sub

    ''' <summary>
    ''' Puts a saved format in its binder, or at the top level, and marks it loaded.
    ''' </summary>
    Private Sub AddToTree(frm As AutoNumberFormat, bind As AutoNumberBinder)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Name)
        ' Loaded is set first so that a later selection does not reload from the database.
        frm.Loaded = True
        If IsNothing(bind) Then
            ' A format without a binder goes to the end of TopLevelObjects, after the binders.
            TopLevelObjects.Add(frm)
        Else
            ' Records the binder's LinkFormatNumbers as it is at the time the format is added.
            frm.ParentBinderIsNotLinked = Not bind.LinkFormatNumbers
            bind.Formats.Add(frm)
            bind.IsExpanded = True
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Name)
    End Sub

    Friend Sub CreateNewBinder(name As String)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
        ' The new binder is inserted with LinkFormatNumbers 0, so it starts without linked
        ' numbers.
        If SharedCode.DBConnection.ExecuteCommand("INSERT INTO AutoNumberBinders (NAME, LinkFormatNumbers) VALUES (?, 0)", name) Then
            ' The new row's Id is read back as the highest Id in AutoNumberBinders.
            Dim bind As New AutoNumberBinder(CLng(SharedCode.DBConnection.GetValue("SELECT MAX(ID) FROM AutoNumberBinders"))) With {.Name = name}
            bind.Loaded = True
            ' AllBinders holds NONE plus every binder, so Count - 1 is the number of binders, and
            ' the new binder goes after the last binder and before the formats without one. For
            ' example, with 3 binders, Count is 4 and the insert is at index 3.
            TopLevelObjects.Insert(AllBinders.Count - 1, bind)
            AllBinders.Add(bind)
            SelectedObject = bind
            bind.IsSelected = True
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
    End Sub

    ''' <summary>
    ''' Deletes the format with its linked categories and cancelled numbers.
    ''' </summary>
    Friend Sub DeleteFormat(frm As AutoNumberFormat)
        If IsNothing(frm) Then Return
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Id.ToString)
        ' One command removes the format row and its linked-category and cancelled-number rows by
        ' the same Id; the tree changes only if the command succeeds.
        If SharedCode.DBConnection.ExecuteCommand("DELETE FROM AUTONUMBER WHERE ID = ?; DELETE FROM AutoNumberLinkedCategories WHERE FormatID = ?; DELETE FROM AUTONUMBER_CANCEL WHERE FORMAT_ID = ?", frm.Id, frm.Id, frm.Id) Then
            RemoveFromTree(frm)
            If frm Is SelectedFormat Then SelectedFormat = Nothing
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Id.ToString)
    End Sub

    Private Sub RemoveFromTree(frm As AutoNumberFormat)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Name)
        ' Remove does nothing on a list that doesn't hold the format, so every binder can be tried
        ' without knowing which one holds it.
        TopLevelObjects.Remove(frm)
        For Each bind As AutoNumberBinder In AllBinders
            bind.Formats.Remove(frm)
        Next
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Name)
    End Sub

    ''' <summary>
    ''' Deletes the binder; its formats are kept without a binder.
    ''' </summary>
    Friend Sub DeleteBinder(bind As AutoNumberBinder)
        If IsNothing(bind) Then Return
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, bind.Name)
        ' The binder row is deleted by ID, but its formats are unlinked by name, because
        ' AUTONUMBER.BINDER holds the name.
        If SharedCode.DBConnection.ExecuteCommand("DELETE FROM AutoNumberBinders WHERE ID = ?; UPDATE AUTONUMBER SET BINDER = NULL WHERE BINDER = ?", bind.ID, bind.Name) Then
            TopLevelObjects.Remove(bind)
            AllBinders.Remove(bind)
            For Each frm As AutoNumberFormat In bind.Formats
                frm.BinderName = ""
                frm.ParentBinderIsNotLinked = True
                ' Released formats are appended after the existing top-level formats.
                TopLevelObjects.Add(frm)
            Next
            bind.Formats.Clear()
            If bind Is SelectedBinder Then SelectedBinder = Nothing
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, bind.Name)
    End Sub

    Friend Sub RenameFormat(frm As AutoNumberFormat, name As String)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
        If SharedCode.DBConnection.ExecuteCommand("UPDATE AUTONUMBER SET DESCRIPTION = ? WHERE ID = ?", name, frm.Id) Then
            ' The unsaved flag is kept across the name change, so a rename already written to the
            ' database leaves the format's unsaved state as it was.
            Dim unsaved As Boolean = frm.UnsavedChanges
            frm.Name = name
            frm.UnsavedChanges = unsaved
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
    End Sub

    ''' <summary>
    ''' Formats refer to their binder by name, so they follow the rename.
    ''' </summary>
    Friend Sub RenameBinder(bind As AutoNumberBinder, name As String)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
        ' The second statement matches formats on bind.Name, which is still the old name here; the
        ' in-memory name changes only after the command succeeds.
        If SharedCode.DBConnection.ExecuteCommand("UPDATE AutoNumberBinders SET NAME = ? WHERE ID = ?; UPDATE AUTONUMBER SET BINDER = ? WHERE BINDER = ?", name, bind.ID, name, bind.Name) Then
            bind.Name = name
            For Each frm As AutoNumberFormat In bind.Formats
                frm.BinderName = name
            Next
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, name)
    End Sub

    ''' <summary>
    ''' Moves the format to the binder (Nothing: no binder). In a linking binder the higher of the
    ''' binder's and the format's numbers becomes the shared number.
    ''' </summary>
    Friend Sub MoveFormat(frm As AutoNumberFormat, bind As AutoNumberBinder)
        If IsNothing(frm) Then Return
        Dim newName As String = If(IsNothing(bind), "", bind.Name)
        ' Returns early when the target is the current binder, ignoring case; no binder is
        ' compared as "".
        If newName.Equals(frm.BinderName, StringComparison.OrdinalIgnoreCase) Then Return
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Name & "|" & newName)
        If SharedCode.DBConnection.ExecuteCommand("UPDATE AUTONUMBER SET BINDER = ? WHERE ID = ?", If(IsNothing(bind), Nothing, bind.Name), frm.Id) Then
            ' The tree moves only after the database update succeeds; the format is removed from
            ' wherever it is, renamed, then placed in its new binder or at the top level.
            RemoveFromTree(frm)
            frm.BinderName = newName
            AddToTree(frm, bind)
            If Not IsNothing(bind) AndAlso bind.LinkFormatNumbers Then
                If Not bind.Loaded Then UtilityMethods.LoadBinder(bind, False, True)
                ' For example, with binder number 120 and format number 95, the format is raised
                ' to 120; with format number 130, the binder takes 130. When the two are equal,
                ' the binder is set to the same value.
                If bind.LinkedNumber > frm.NumberVal Then
                    UtilityMethods.UpdateJustNumberValue(frm, bind.LinkedNumber)
                Else
                    bind.LinkedNumber = frm.NumberVal
                End If
            End If
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, frm.Name & "|" & newName)
    End Sub
#End Region

#Region "Format filters"
    Friend Sub AddFormatFilter()
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        ' A new filter is appended at the end of the list.
        GlobalOptions.FormatFilters.Add(New FormatFilter())
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    Friend Sub RemoveFormatFilter(filter As FormatFilter)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        ' FormatFilters is 1-based, and FilterIndex gives 0 when the filter is absent, so nothing
        ' is removed in that case.
        Dim i As Integer = FilterIndex(filter)
        If i > 0 Then GlobalOptions.FormatFilters.Remove(i)
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    Friend Sub MoveUp(filter As FormatFilter)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        Dim i As Integer = FilterIndex(filter)
        ' For example, a filter at position 3 is removed and inserted before position 2, ending at
        ' 2; the first filter does not move.
        If i > 1 Then
            GlobalOptions.FormatFilters.Remove(i)
            GlobalOptions.FormatFilters.Add(filter, Before:=i - 1)
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    Friend Sub MoveDown(filter As FormatFilter)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        Dim i As Integer = FilterIndex(filter)
        ' For example, a filter at position 2 of 4 is removed, leaving 3, then inserted after the
        ' new position 2, ending at 3; the last filter does not move.
        If i > 0 And i < GlobalOptions.FormatFilters.Count Then
            GlobalOptions.FormatFilters.Remove(i)
            GlobalOptions.FormatFilters.Add(filter, After:=i)
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    ''' <summary>
    ''' The filter's 1-based place in FormatFilters, 0 when it isn't there.
    ''' </summary>
    Private Function FilterIndex(filter As FormatFilter) As Integer
        For i As Integer = 1 To GlobalOptions.FormatFilters.Count
            ' Matches by reference with Is, so two filters with equal settings are told apart.
            If GlobalOptions.FormatFilters(i) Is filter Then Return i
        Next
        Return 0
    End Function
#End Region

    ''' <summary>
    ''' True when formats shown in the lists share a number format without sharing one counter
    ''' (no binder, different binders, or the same binder that doesn't link numbers). The rows are
    ''' copied to the user's temporary table, which DupFormatsQuery then reads; the window drops it
    ''' on closing. Without duplicates the table is dropped at once.
    ''' </summary>
    Friend Function ShouldShowFormatsWithSameFormatList() As Boolean
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        ' Each user gets a separate table: spaces, dots, apostrophes and closing brackets in the
        ' name become underscores, so "a.b c" gives TMP_a_b_c_FORMAT_CHECK.
        Dim table As String = "TMP_" & Replace(Replace(Replace(Replace(SharedCode.MyMwPdmApi.GetOption("USER_NAME"), " ", "_"), ".", "_"), "'", "_"), "]", "_") & "_FORMAT_CHECK"
        If SharedCode.DBConnection.TableExists(table) Then Application.DropTable(table)
        ' The BINDER column takes the wider of the two binder-name columns, since it holds
        ' AUTONUMBER.BINDER and is compared with binder names; for example, widths 50 and 100 give
        ' 100. Each width is at least 1.
        Dim binderLength As Integer = Math.Max(Math.Max(Application.GetFieldLength("AUTONUMBER", "BINDER"), Application.GetFieldLength("AUTONUMBERBINDERS", "NAME")), 1)
        Dim sql As String = "CREATE TABLE [DBO].[" & table & "] (ID INT, DESCRIPTION VARCHAR(" & Math.Max(Application.GetFieldLength("AUTONUMBER", "DESCRIPTION"), 1) &
            "), NUMBERFORMAT VARCHAR(" & Math.Max(Application.GetFieldLength("AUTONUMBER", "NUMBERFORMAT"), 1) & "), BINDER VARCHAR(" & binderLength & "), BINDER_IS_LINKED INT)"
        ' If the table still exists after the drop, or CREATE fails, the check gives up and
        ' reports no duplicates.
        If SharedCode.DBConnection.TableExists(table) OrElse Not SharedCode.DBConnection.ExecuteCommand(sql) Then
            SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, table & "|False")
            Return False
        End If

        ' Only formats not hidden in the UI and with normal assignment (NULL or 0) are copied.
        ' BINDER_IS_LINKED is 1 when the format's binder is one that links numbers.
        sql = "INSERT INTO [DBO].[" & table & "] (ID, DESCRIPTION, NUMBERFORMAT, BINDER, BINDER_IS_LINKED) " &
            "SELECT ID, DESCRIPTION, NUMBERFORMAT, BINDER, CASE WHEN BINDER IN (SELECT NAME FROM AUTONUMBERBINDERS WHERE LINKFORMATNUMBERS = 1) THEN 1 ELSE 0 END " &
            "FROM AUTONUMBER WHERE (HIDDENINUI IS NULL OR HIDDENINUI = 0) AND (NUMBERASSIGNMENTTYPE IS NULL OR NUMBERASSIGNMENTTYPE = 0)"
        ' A row counts when another row with a different ID has the same NUMBERFORMAT and the two
        ' are not in the same non-empty linked binder. Two rows in linked binder "X" don't count;
        ' one in "X" and one without a binder do. A NULL NUMBERFORMAT never matches, since = with
        ' NULL is not true.
        Dim where As String = " FROM [DBO].[" & table & "] WHERE ID IN (SELECT A.ID FROM [DBO].[" & table & "] AS A INNER JOIN [DBO].[" & table & "] AS B ON A.NUMBERFORMAT = B.NUMBERFORMAT " &
            "WHERE A.ID <> B.ID AND NOT (COALESCE(A.BINDER, '') = COALESCE(B.BINDER, '') AND COALESCE(A.BINDER, '') <> '' AND A.BINDER_IS_LINKED = 1))"
        ' An empty count means the INSERT failed; both that and a zero count drop the table and
        ' report no duplicates.
        Dim count As String = If(SharedCode.DBConnection.ExecuteCommand(sql), SharedCode.DBConnection.GetValue("SELECT COUNT(*)" & where), "")
        If count = "" Or count = "0" Then
            Application.DropTable(table)
            SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, table & "|False")
            Return False
        End If
        ' Reuses the same WHERE clause, so the rows listed are exactly the rows counted, sorted by
        ' format, name and binder.
        DupFormatsQuery = "SELECT *" & where & " ORDER BY NUMBERFORMAT, DESCRIPTION, BINDER"
        DupFormatsTable = table
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, table & "|True")
        Return True
    End Function
End Class
