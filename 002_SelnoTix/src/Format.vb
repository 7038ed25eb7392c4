' Holds one numbering format: a row of the AUTONUMBER table, its linked categories, and the folder
' and file-name rules that turn the next number into a sample path. SetProperties reads the row
' and passes each column through SetThisProperty into the property setters. SaveProperties walks
' the AutoNumberFields enum and writes the values back, either with an UPDATE or with an INSERT
' followed by a lookup of the new ID. Most setters store only a real, valid change and raise
' PropertyChanged. When the FormatProperties window is attached they also copy the value onto its
' controls, and once ILoaded is true they set HasChanged, which drives the label marker, the Apply
' and Cancel buttons and the parent window's changed count. Setters that affect the path call
' SetFullNameSample, which rebuilds the next and modified sample names from GetFileDirectory,
' GetModifiedFileDirectory and GetPartNumber.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports SelnoTix.SharedCode

''' <summary>
''' Change notification is raised by hand in each setter, passing the property name as a string, so
''' bound controls refresh only when that string is raised.
''' </summary>
Public Class Format
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Gate for change tracking. While it is False, setters still store values and raise
    ''' PropertyChanged, but none of them set HasChanged or rebuild the sample names, so reading a
    ''' row from the database is not reported as a user edit.
    ''' </summary>
    Public Property ILoaded As Boolean = False
    ''' <summary>
    ''' Set to True only at the end of a SetProperties run that found the row. It stays False when
    ''' the row is missing and SetDefaults is used instead.
    ''' </summary>
    Public Property PropertiesSet As Boolean = False
    Private Property _hasChanged As Boolean = False
    ''' <summary>
    ''' Dirty flag for the format. The side effects in the window run only on a real transition, so
    ''' AddToChangedCount and SubtractFromChangedCount on the parent window fire once for each
    ''' false-to-true switch and once for each true-to-false switch, and the window's count stays in
    ''' step. Example: setting True twice raises the count by one, and a later False lowers it by
    ''' one.
    ''' </summary>
    Public Property HasChanged As Boolean
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_hasChanged) Then
                ChangeSet = True
            ElseIf _hasChanged <> Value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _hasChanged = Value
                RetVal = True
            End If

            ' This part runs on every True assignment, including a repeated one, so
            ' PossiblyEnableApplyButton is re-evaluated after each edit and Cancel is re-enabled
            ' even when the flag was already set.
            If Value And Not IsNothing(MyProperties) Then
                MyProperties.PossiblyEnableApplyButton()
                MyProperties.btnCancel.IsEnabled = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanged"))
                ' MyLabel is used here without a null check, so it must be assigned before any
                ' real change of this flag reaches the setter. FlagHasChanged is the marker the
                ' user sees on the tree label.
                If Value = True Then
                    MyLabel.FlagHasChanged.Visibility = Visibility.Visible
                    If Not IsNothing(MyLabel.ParentOptionWindow) Then
                        MyLabel.ParentOptionWindow.btnSaveAll.IsEnabled = True
                        ' The parent window only learns about this format through
                        ' MyLabel.ParentOptionWindow. Without that window, the label marker still
                        ' changes but no count is kept.
                        MyLabel.ParentOptionWindow.AddToChangedCount()
                    End If
                Else
                    ' Clearing the flag hides the marker and disables both Apply and Cancel in the
                    ' properties window. The parent's Save All button is not touched here, so the
                    ' parent count alone reflects whether other formats still hold unsaved
                    ' changes.
                    MyLabel.FlagHasChanged.Visibility = Visibility.Collapsed
                    If Not IsNothing(MyProperties) Then
                        MyProperties.btnApply.IsEnabled = False
                        MyProperties.btnCancel.IsEnabled = False
                    End If
                    If Not IsNothing(MyLabel.ParentOptionWindow) Then
                        MyLabel.ParentOptionWindow.SubtractFromChangedCount()
                    End If
                End If
            End If
        End Set
        Get
            Return _hasChanged
        End Get
    End Property
    ''' <summary>
    ''' Properties window for this format, when one is open. The setters below drive its controls
    ''' directly, and each use in this class is wrapped in a null check, so the format also works
    ''' with no window attached.
    ''' </summary>
    Public WithEvents MyProperties As FormatProperties = Nothing
    ''' <summary>
    ''' Tree label for this format. HasChanged shows or hides its FlagHasChanged marker and reaches
    ''' the parent option window through it.
    ''' </summary>
    Public WithEvents MyLabel As FormatLabel = Nothing
    Public WithEvents MyTreeItem As TreeViewItem = Nothing

    ''' <summary>
    ''' Set by the constructor, and again by SaveProperties after an INSERT has produced a new row.
    ''' An Id of zero or less means the format has no row yet, which SaveProperties uses to choose
    ''' between INSERT and UPDATE.
    ''' </summary>
    Private Property _id As Long
    Public ReadOnly Property Id As Long
        Get
            Return _id
        End Get
    End Property

    Private Property _numberAssignmentType As Integer = 0
    ''' <summary>
    ''' Values 0 and 1 each tick their radio button; any other value is stored but leaves the radios
    ''' as they are. SetFullNameSample builds file-name samples only for 0, and
    ''' UpdateExampleDescription has text only for 0 and 1.
    ''' </summary>
    Public Property NumberAssignmentType As Integer
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If Value <> _numberAssignmentType Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _numberAssignmentType = Value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    Select Case value
                        Case 0
                            MyProperties.rdoNormal.IsChecked = True
                        Case 1
                            MyProperties.rdoAcrossCad.IsChecked = True
                    End Select
                End If
                ' The description text depends on this value, so it is refreshed even before the
                ' format counts as loaded. HasChanged, in contrast, waits for ILoaded.
                UpdateExampleDescription()
                If ILoaded Then HasChanged = True
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumberAssignmentType"))
            End If
        End Set
        Get
            Return _numberAssignmentType
        End Get
    End Property

    Private Property _description As String = ""
    ''' <summary>
    ''' Compared without regard to letter case, so changing only the case of the text is not stored
    ''' and raises nothing. This setter never sets HasChanged, so a description change alone does
    ''' not enable Apply.
    ''' </summary>
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_description) Then
                ChangeSet = True
            ElseIf value.ToUpper() <> _description.ToUpper() Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _description = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Description"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' -1 means the value has not been loaded yet. The getter then reads NUMBERVAL from the
    ''' database on first use and caches the result.
    ''' </summary>
    Private Property _numberVal As Long = -1
    ''' <summary>
    ''' Holds the last number handed out. GetPartNumber and the sample folders use NumberVal + 1 as
    ''' the next number. An empty database result caches 0, so the next number shown is then 1.
    ''' </summary>
    Public Property NumberVal As Long
        Get
            If _numberVal = -1 Then
                Dim Sql As String = "SELECT NUMBERVAL FROM AUTONUMBER WHERE ID = " & Id
                Dim tmp As String = DBConnection.GetValue(Sql)
                If tmp <> "" Then
                    _numberVal = Convert.ToInt64(tmp)
                Else
                    _numberVal = 0
                End If
            End If

            Return _numberVal
        End Get
        Set(value As Long)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            ' Negative values are ignored, which also keeps -1 free as the not-loaded marker. Zero
            ' is accepted.
            If value >= 0 Then
                If IsNothing(_numberVal) Then
                    ChangeSet = True
                ElseIf value <> _numberVal Then
                    ChangeSet = True
                End If
            End If

            If ChangeSet Then
                _numberVal = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumberVal"))
                ' The sample is rebuilt only once the format is loaded. UpdateHasChanged lets
                ' SetNumberToBinderNumber push a number in without the change counting as a user
                ' edit.
                If ILoaded Then
                    SetFullNameSample()
                    If UpdateHasChanged Then HasChanged = True
                    ' Reading MyBinder may query the database to find the binder by name. When a
                    ' binder is found and its LinkFormatNumbers is False, it is told to run
                    ' ResetLinkedNumberToHighestOfFormats after this number changes.
                    If IsNothing(MyBinder) = False Then
                        If MyBinder.LinkFormatNumbers = False Then
                            MyBinder.ResetLinkedNumberToHighestOfFormats()
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pattern for the part number. GetPartNumber turns each * into # before passing it to
    ''' Strings.Format. Example: "000000" with next number 42 gives "000042".
    ''' </summary>
    Private Property _numberFormat As String = "000000"
    Public Property NumberFormat As String
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_numberFormat) Then
                ChangeSet = True
            ElseIf value.ToUpper() <> _numberFormat.ToUpper() Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _numberFormat = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumberFormat"))
                If ILoaded Then
                    Dim PropertiesEmpty As Boolean = IsNothing(MyProperties)

                    Me.SetFullNameSample
                    Me.HasChanged = True
                End If
            End If
        End Set
        Get
            Return _numberFormat
        End Get
    End Property

    Private Property _matchFolderType As Integer = 1

    ''' <summary>
    ''' 0) FOLDER COUNT;
    ''' 1) MATCH AUTONUMBER FOLDER;
    ''' 2) MATCH DBWORKS PROJECT TREE;
    ''' 3) MATCH CATEGORY MAKER PATH;
    ''' 4) PROMPT USER FOR PATH;
    ''' 5) FILE COUNT AND MATCH AUTONUMBER FOLDER
    ''' </summary>
    Public Property MatchFolderType As Integer
        Get
            Return _matchFolderType
        End Get
        Set(value As Integer)

            Dim ChangeSet = False
            Dim RetVal = False

            If IsNothing(_matchFolderType) Then
                ChangeSet = True
            ElseIf _matchFolderType <> value
                Select Case value
                    Case 0, 1, 2, 3, 4, 5
                        ChangeSet = True
                End Select
            End If

            If ChangeSet Then
                _matchFolderType = value
                RetVal = True
            End If

            If RetVal Then
                Select Case value
                    Case 0
                        'File Count in Folder
                        If IsNothing(MyProperties) = False Then
                            ' Mode 0 is the only mode that enables both the folder number and the
                            ' folder limit boxes, because the folder number is counted rather than
                            ' derived from the part number.
                            MyProperties.rdoFileCountInFolder.IsChecked = True
                            MyProperties.txtFolderNumber.IsEnabled = True
                            MyProperties.txtFolderLimit.IsEnabled = True
                            MyProperties.comboFolderFormat.IsEnabled = True
                            MyProperties.checkUseCategories.IsEnabled = True
                            MyProperties.checkRecategorizeOnRename.IsEnabled = True
                            MyProperties.checkAllowNumberChange.IsEnabled = True

                            MyProperties.checkUseGenericFileName.IsEnabled = True
                            MyProperties.checkUseCanceledNumbers.IsEnabled = True
                            MyProperties.txtFolderPath.IsEnabled = True
                            MyProperties.btnSelectFolder.IsEnabled = True
                            MyProperties.stackFolderFormat.Visibility = Visibility.Visible
                            MyProperties.comboFolderFormat.Visibility = Visibility.Visible
                            MyProperties.txtFolderNumberDigits.Visibility = Visibility.Collapsed
                            MyProperties.comboFolderNumberDigits.Visibility = Visibility.Collapsed

                            ' The number-change combo follows its checkbox. Here it is only
                            ' enabled when the box is ticked; it is not disabled when the box is
                            ' clear.
                            If MyProperties.checkAllowNumberChange.IsChecked Then
                                MyProperties.comboAllowNumChange.IsEnabled = True
                            End If
                        End If

                        ' A stored 1 or -1 counts as True. Anything else counts as False,
                        ' including an empty result for a format that has no row yet.
                        Dim CategorizeVal As String =  DBConnection.GetValue("SELECT CATEGORIZE FROM AUTONUMBER WHERE ID = " & Id)
                        If CategorizeVal = "1" Or CategorizeVal = "-1"
                            Categorize = True
                        Else
                            Categorize = False
                        End If

                        ResetCategorizeOnRename()
                    Case 1
                        'Match AutoNumber
                        If IsNothing(MyProperties) = False Then
                            ' Mode 1 derives the folder from the part number, so the manual folder
                            ' number, the folder limit and the generic file name option are
                            ' switched off.
                            MyProperties.rdoMatchAutoNumber.IsChecked = True
                            MyProperties.txtFolderNumber.IsEnabled = False
                            MyProperties.txtFolderLimit.IsEnabled = False
                            MyProperties.comboFolderFormat.IsEnabled = True
                            MyProperties.checkUseCategories.IsEnabled = True
                            MyProperties.checkRecategorizeOnRename.IsEnabled = True
                            MyProperties.checkAllowNumberChange.IsEnabled = True
                            MyProperties.checkUseGenericFileName.IsEnabled = False
                            MyProperties.checkUseCanceledNumbers.IsEnabled = True
                            MyProperties.txtFolderPath.IsEnabled = True
                            MyProperties.btnSelectFolder.IsEnabled = True
                            MyProperties.stackFolderFormat.Visibility = Visibility.Visible
                            MyProperties.comboFolderFormat.Visibility = Visibility.Visible
                            MyProperties.txtFolderNumberDigits.Visibility = Visibility.Collapsed
                            MyProperties.comboFolderNumberDigits.Visibility = Visibility.Collapsed

                            ' Matching the folder to the number fixes the number-change mode at 1:
                            ' the combo shows index 1 and is locked.
                            MyProperties.comboAllowNumChange.SelectedIndex = 1
                            MyProperties.comboAllowNumChange.IsEnabled = False

                        End If

                        Dim CategorizeVal As String = DBConnection.GetValue("SELECT CATEGORIZE FROM AUTONUMBER WHERE ID = " & Id)
                        If CategorizeVal = "1" Or CategorizeVal = "-1"
                            Categorize = True
                        Else
                            Categorize = False
                        End If

                        ResetCategorizeOnRename()
                        ' Sets the stored value to match the combo, even with no window open.
                        ' During SetProperties this replaces a NumberChangedAllowed value read
                        ' earlier from the same row whenever that column comes before
                        ' MatchFolderType.
                        NumberChangeAllowed = 1

                    Case 2
                        'Match DBWorks Project Tree
                        If IsNothing(MyProperties) = False Then
                            ' Mode 2 takes folders from the project tree, so no folder number,
                            ' limit or folder format applies.
                            MyProperties.rdoMatchProjectTree.IsChecked = True
                            MyProperties.txtFolderNumber.IsEnabled = False
                            MyProperties.txtFolderLimit.IsEnabled = False
                            MyProperties.comboFolderFormat.IsEnabled = False
                            MyProperties.checkUseCategories.IsEnabled = True
                            MyProperties.checkRecategorizeOnRename.IsEnabled = True
                            MyProperties.checkAllowNumberChange.IsEnabled = True
                            MyProperties.checkUseGenericFileName.IsEnabled = True
                            MyProperties.checkUseCanceledNumbers.IsEnabled = True
                            MyProperties.txtFolderPath.IsEnabled = True
                            MyProperties.btnSelectFolder.IsEnabled = True
                            MyProperties.stackFolderFormat.Visibility = Visibility.Visible
                            MyProperties.comboFolderFormat.Visibility = Visibility.Visible
                            MyProperties.txtFolderNumberDigits.Visibility = Visibility.Collapsed
                            MyProperties.comboFolderNumberDigits.Visibility = Visibility.Collapsed

                            If MyProperties.checkAllowNumberChange.IsChecked Then
                                MyProperties.comboAllowNumChange.IsEnabled = True
                            End If
                        End If

                        Dim CategorizeVal As String = DBConnection.GetValue("SELECT CATEGORIZE FROM AUTONUMBER WHERE ID = " & Id)
                        If CategorizeVal = "1" Or CategorizeVal = "-1"
                            Categorize = True
                        Else
                            Categorize = False
                        End If

                        ResetCategorizeOnRename()
                    Case 3
                        'Match Category Maker Path
                        If IsNothing(MyProperties) = False Then
                            ' Mode 3 takes the folder from the category path, so the category
                            ' options and the base folder controls are locked.
                            MyProperties.rdoUseCategoryPath.IsChecked = True
                            MyProperties.txtFolderNumber.IsEnabled = False
                            MyProperties.txtFolderLimit.IsEnabled = False
                            MyProperties.comboFolderFormat.IsEnabled = False
                            MyProperties.checkUseCategories.IsEnabled = False
                            MyProperties.checkRecategorizeOnRename.IsEnabled = False
                            MyProperties.checkAllowNumberChange.IsEnabled = True
                            MyProperties.checkUseGenericFileName.IsEnabled = True
                            MyProperties.checkUseCanceledNumbers.IsEnabled = True
                            MyProperties.txtFolderPath.IsEnabled = False
                            MyProperties.btnSelectFolder.IsEnabled = False
                            MyProperties.stackFolderFormat.Visibility = Visibility.Visible
                            MyProperties.comboFolderFormat.Visibility = Visibility.Visible
                            MyProperties.txtFolderNumberDigits.Visibility = Visibility.Collapsed
                            MyProperties.comboFolderNumberDigits.Visibility = Visibility.Collapsed

                            If MyProperties.checkAllowNumberChange.IsChecked Then
                                MyProperties.comboAllowNumChange.IsEnabled = True
                            End If
                        End If

                        ' Category-path folders need categories, so both flags are forced on here
                        ' instead of being read from the database.
                        Categorize = True
                        RecategorizeOnRename = True
                    Case 4
                        'Prompt User For Path
                        If IsNothing(MyProperties) = False Then
                            ' In prompt mode the user supplies the path, so the base folder, the
                            ' folder format, canceled numbers and number change are all disabled.
                            MyProperties.rdoPromptUserForPath.IsChecked = True
                            MyProperties.txtFolderNumber.IsEnabled = False
                            MyProperties.txtFolderLimit.IsEnabled = False
                            MyProperties.comboFolderFormat.IsEnabled = False
                            MyProperties.checkUseCategories.IsEnabled = True
                            MyProperties.checkRecategorizeOnRename.IsEnabled = True
                            ' Number change is switched off only when the properties window is
                            ' open, because this assignment sits inside the window check. Without
                            ' a window, AllowNumberChange keeps its value in mode 4.
                            AllowNumberChange = False
                            MyProperties.checkAllowNumberChange.IsEnabled = False
                            MyProperties.checkUseGenericFileName.IsEnabled = True
                            MyProperties.checkUseCanceledNumbers.IsEnabled = False
                            MyProperties.txtFolderPath.IsEnabled = False
                            MyProperties.btnSelectFolder.IsEnabled = False
                            MyProperties.stackFolderFormat.Visibility = Visibility.Visible
                            MyProperties.comboFolderFormat.Visibility = Visibility.Visible
                            MyProperties.txtFolderNumberDigits.Visibility = Visibility.Collapsed
                            MyProperties.comboFolderNumberDigits.Visibility = Visibility.Collapsed

                            If MyProperties.checkAllowNumberChange.IsChecked Then
                                MyProperties.comboAllowNumChange.IsEnabled = True
                            End If
                        End If

                        Dim CategorizeVal As String = DBConnection.GetValue("SELECT CATEGORIZE FROM AUTONUMBER WHERE ID = " & Id)
                        If CategorizeVal = "1" Or CategorizeVal = "-1"
                            Categorize = True
                        Else
                            Categorize = False
                        End If

                        ResetCategorizeOnRename()
                    Case 5
                        'FILE COUNT AND MATCH AUTONUMBER FOLDER
                        If IsNothing(MyProperties) = False Then
                            ' Mode 5 uses the folder limit but not a manual folder number, since
                            ' the folder range is computed from the part number.
                            MyProperties.rdoFileCountAndMatchNumber.IsChecked = True
                            MyProperties.txtFolderNumber.IsEnabled = False
                            MyProperties.txtFolderLimit.IsEnabled = True
                            MyProperties.comboFolderFormat.IsEnabled = False
                            MyProperties.checkUseCategories.IsEnabled = True
                            MyProperties.checkRecategorizeOnRename.IsEnabled = True
                            MyProperties.checkAllowNumberChange.IsEnabled = True
                            MyProperties.checkUseGenericFileName.IsEnabled = False
                            MyProperties.checkUseCanceledNumbers.IsEnabled = True
                            MyProperties.txtFolderPath.IsEnabled = True
                            MyProperties.btnSelectFolder.IsEnabled = True
                            ' Mode 5 names folders by a digit count, so the format controls are
                            ' hidden and the digit controls are shown. Modes 0 to 4 do the
                            ' reverse.
                            MyProperties.stackFolderFormat.Visibility = Visibility.Collapsed
                            MyProperties.comboFolderFormat.Visibility = Visibility.Collapsed
                            MyProperties.txtFolderNumberDigits.Visibility = Visibility.Visible
                            MyProperties.comboFolderNumberDigits.Visibility = Visibility.Visible

                            ' Like mode 1, mode 5 fixes the combo at index 1 and locks it. Unlike
                            ' mode 1, it does not change NumberChangeAllowed itself.
                            MyProperties.comboAllowNumChange.SelectedIndex = 1
                            MyProperties.comboAllowNumChange.IsEnabled = False
                        End If

                        Dim CategorizeVal As String = DBConnection.GetValue("SELECT CATEGORIZE FROM AUTONUMBER WHERE ID = " & Id)
                        If CategorizeVal = "1" Or CategorizeVal = "-1"
                            Categorize = True
                        Else
                            Categorize = False
                        End If

                        ResetCategorizeOnRename()
                End Select

                ' Runs for every accepted mode: the description text is refreshed first, then
                ' listeners are notified, and once the format is loaded the sample path is rebuilt
                ' and the change is marked.
                UpdateExampleDescription()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MatchFolderType"))
                If ILoaded Then
                    SetFullNameSample
                    HasChanged = True
                End If
            End If
        End Set
    End Property

    Private Property _folderNumber As Integer = 1

    ''' <summary>
    ''' Folder number for: File Count In Folder and Match Match AutoNumber - File Count and Match AutoNumber Folder options
    ''' </summary>
    Public Property FolderNumber As Integer
        Get
            Return _folderNumber
        End Get
        Set(value As Integer)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_folderNumber) Then
                ChangeSet = True
            ElseIf _folderNumber <> value Then
                RetVal = True
                If value > 0 Then
                    ChangeSet = True
                End If
            End If

            If ChangeSet Then
                _folderNumber = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FolderNumber"))
                If ILoaded Then
                    SetFullNameSample
                    HasChanged = True
                End If
            End If
        End Set
    End Property

    Private Property _folderNumberDigits As Integer = 5

    ''' <summary>
    ''' Number of digits in folder name, if match by folder count is selected.  4-10 are the only valid entries
    ''' </summary>
    Public Property FolderNumberDigits As Integer
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If value >= 4 And value <= 10 Then
                If IsNothing(_folderNumberDigits) Then
                    ChangeSet = True
                ElseIf _folderNumberDigits <> value
                    ChangeSet = True
                End If
            End If

            If (ChangeSet) Then
                _folderNumberDigits = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    ' The combo lists 4 to 10 in order, so the index is the value minus 4.
                    ' Example: 7 selects index 3.
                    Select Case value
                        Case 4
                            MyProperties.comboFolderNumberDigits.SelectedIndex = 0
                        Case 5
                            MyProperties.comboFolderNumberDigits.SelectedIndex = 1
                        Case 6
                            MyProperties.comboFolderNumberDigits.SelectedIndex = 2
                        Case 7
                            MyProperties.comboFolderNumberDigits.SelectedIndex = 3
                        Case 8
                            MyProperties.comboFolderNumberDigits.SelectedIndex = 4
                        Case 9
                            MyProperties.comboFolderNumberDigits.SelectedIndex = 5
                        Case 10
                            MyProperties.comboFolderNumberDigits.SelectedIndex = 6
                    End Select
                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FolderNumberDigits"))
                If ILoaded Then
                    SetFullNameSample()
                    HasChanged = True
                End If
            End If
        End Set
        Get
            Return _folderNumberDigits
        End Get
    End Property


    Private Property _folderNumberFormat As String = "000*00"
    ''' <summary>
    ''' Digit pattern for folder names; each * becomes # before formatting. In mode 1, the zeros to
    ''' the right of the last * set how far the part number is rounded down to give the folder
    ''' number. This comparison is case-sensitive, unlike the one in NumberFormat.
    ''' </summary>
    Public Property FolderNumberFormat As String
        Get
            Return _folderNumberFormat
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_folderNumberFormat) Then
                ChangeSet = True
            ElseIf _folderNumberFormat <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _folderNumberFormat = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FolderNumberFormat"))
                If ILoaded Then
                    SetFullNameSample
                    ' Like NumberVal, a change made while UpdateHasChanged is False is not
                    ' reported as an edit, although the sample is still rebuilt.
                    If UpdateHasChanged Then HasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts from the global default root folder. A blank base path makes GetFileDirectory fall
    ''' back to MyMwPdmApi.GetDefaultDirectory, and to C:\Temp\ if that is empty too.
    ''' </summary>
    Private Property _basePath As String = Application.MyGlobalOpts.DefaultRootFolder
    Public Property BasePath As String
        Get
            Return _basePath
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_basePath) Then
                ChangeSet = True
            ElseIf _basePath.ToUpper <> value.ToUpper() Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _basePath = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BasePath"))

                If ILoaded Then
                    SetFullNameSample
                    HasChanged = True
                End If
            End If
        End Set
    End Property

    Private Property _maxFileCount As Integer = 250

    ''' <summary>
    ''' Folder capacity for modes 0 and 5. Only positive values are stored, and the range loops in
    ''' mode 5 rely on that to end. As with FolderNumber, a differing value of zero or less still
    ''' raises the event and marks the change.
    ''' </summary>
    Public Property MaxFileCount As Integer
        Get
            Return _maxFileCount
        End Get
        Set(value As Integer)

            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_maxFileCount) Then
                ChangeSet = True
            ElseIf _maxFileCount <> value Then
                RetVal = True
                If value > 0 Then
                    ChangeSet = True
                End If
            End If

            If ChangeSet Then
                _maxFileCount = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxFileCount"))
                If ILoaded Then
                    SetFullNameSample()
                    HasChanged = True
                End If
            End If
        End Set
    End Property

    Private Property _useGenericFileName As Boolean = False
    Public Property UseGenericFileName As Boolean
        Get
            Return _useGenericFileName
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_useGenericFileName) Then
                ChangeSet = True
            ElseIf _useGenericFileName <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _useGenericFileName = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UseGenericFileName"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _allowNumberChange As Boolean = False
    ''' <summary>
    ''' Saved as 1 or 0 and read back from 1 or -1. MatchFolderType mode 4 can clear it when the
    ''' window is open.
    ''' </summary>
    Public Property AllowNumberChange As Boolean
        Get
            Return _allowNumberChange
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_allowNumberChange) Then
                ChangeSet = True
            ElseIf _allowNumberChange <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _allowNumberChange = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    ' The combo stays locked in the two match-number modes, which fix the mode at
                    ' 1. In every other mode it is enabled exactly when this flag is True.
                    If value Then
                        If MyProperties.rdoFileCountAndMatchNumber.IsChecked Or MyProperties.rdoMatchAutoNumber.IsChecked Then
                            MyProperties.comboAllowNumChange.IsEnabled = False
                        Else
                            MyProperties.comboAllowNumChange.IsEnabled = True
                        End If
                    Else
                        MyProperties.comboAllowNumChange.IsEnabled = False
                    End If
                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllowNumberChange"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _numberChangeAllowed As Integer = 1

    ''' <summary>
    ''' 0==NO CHANGE NUMBER - Match UserName;
    ''' 1==Change Number - Add Modifier (FolderNumberFormat)in directory path number to filename; 
    ''' 2==Change Number - Don’t change the filename, add uniqueID to file properties
    ''' </summary>
    Public Property NumberChangeAllowed As Integer
        Get
            Return _numberChangeAllowed
        End Get
        Set(value As Integer)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_numberChangeAllowed) Then
                ChangeSet = True
            ElseIf _numberChangeAllowed <> value
                Select Case value
                    Case 0, 1, 2
                        ChangeSet = True
                End Select
            End If

            If ChangeSet Then
                _numberChangeAllowed = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    MyProperties.comboAllowNumChange.SelectedIndex = value
                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumberChangeAllowed"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _categorize As Boolean = False
    ''' <summary>
    ''' Saved as 1 or 0 and read back from 1 or -1. MatchFolderType also resets it from the
    ''' CATEGORIZE column, or forces it on in mode 3.
    ''' </summary>
    Public Property Categorize As Boolean
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_categorize) Then
                ChangeSet = True
            ElseIf _categorize <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _categorize = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Categorize"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _categorize
        End Get
    End Property

    Private Property _RecategorizeOnRename As Boolean = False
    ''' <summary>
    ''' Stored in the CategorizeOnRename column. MatchFolderType reloads it through
    ''' ResetCategorizeOnRename, or forces it on in mode 3.
    ''' </summary>
    Public Property RecategorizeOnRename As Boolean
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_RecategorizeOnRename) Then
                ChangeSet = True
            ElseIf _RecategorizeOnRename <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _RecategorizeOnRename = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RecategorizeOnRename"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _RecategorizeOnRename
        End Get
    End Property

    Private Property _UpdateDescriptionOnRenameRecategorize As Boolean = False
    ''' <summary>
    ''' Stored in the UpdateDescOnRecategorize column. Saved as 1 or 0, and read back from 1, TRUE,
    ''' YES, Y or T in any case.
    ''' </summary>
    Public Property UpdateDescriptionOnRenameRecategorize As Boolean
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_UpdateDescriptionOnRenameRecategorize) Then
                ChangeSet = True
            ElseIf _UpdateDescriptionOnRenameRecategorize <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _UpdateDescriptionOnRenameRecategorize = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UpdateDescriptionOnRenameRecategorize"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _UpdateDescriptionOnRenameRecategorize
        End Get
    End Property

    Private Property _categorizeOnType As Integer = 0
    ''' <summary>
    ''' Valid values 0==Imported Path, 1==Category Maker Path, 2==SQL Query;
    ''' </summary>
    Public Property CategorizeOnType As Integer
        Get
            Return _categorizeOnType
        End Get
        Set(value As Integer)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_categorizeOnType) Then
                ChangeSet = True
            ElseIf _categorizeOnType <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _categorizeOnType = value
                RetVal = True
            End If

            If RetVal
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CategorizeOnType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _drawingFollowsComponent As Boolean = False
    ''' <summary>
    ''' The drawing options in the window depend on this flag, on DrawingFollowsComponent2 and on
    ''' PromptUserForDrawingFormat. A change to any of them asks the window to re-evaluate through
    ''' UpdateDrawingOptionsEnabled.
    ''' </summary>
    Public Property DrawingFollowsComponent As Boolean
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_drawingFollowsComponent) Then
                ChangeSet = True
            ElseIf _drawingFollowsComponent <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _drawingFollowsComponent = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingFollowsComponent"))
                If Not IsNothing(MyProperties) Then
                    MyProperties.UpdateDrawingOptionsEnabled()
                End If
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _drawingFollowsComponent
        End Get
    End Property

    Private Property _drawingFollowsComponent2 As Boolean = False

    ''' <summary>
    ''' When Renaming a file, the drawing path does not follow the model if this option is never set.
    ''' </summary>

    Public Property DrawingFollowsComponent2 As Boolean
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_drawingFollowsComponent2) Then
                ChangeSet = True
            ElseIf _drawingFollowsComponent2 <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _drawingFollowsComponent2 = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingFollowsComponent2"))
                If Not IsNothing(MyProperties) Then
                    MyProperties.UpdateDrawingOptionsEnabled()
                End If
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _drawingFollowsComponent2
        End Get
    End Property

    Private Property _drawingSuffixType As Integer = 1

    ''' <summary>
    ''' 0) Configuration Suffix; 
    ''' 1) File Number (AutoNumber);
    ''' </summary>
    Public Property DrawingSuffixType As Integer
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_drawingSuffixType) Then
                ChangeSet = True
            ElseIf _drawingSuffixType <> value
                Select Case value
                    Case 0, 1
                        ChangeSet = True
                End Select
            End If

            If ChangeSet Then
                _drawingSuffixType = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    Select Case value
                        Case 0
                            MyProperties.radioDrawingAddSuffixToFirst.IsChecked = True
                        Case 1
                            MyProperties.radioDrawingAddSuffixToSecond.IsChecked = True
                    End Select
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingSuffixType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _drawingSuffixType
        End Get
    End Property

    Private Property _configurationType As Integer = 1

    ''' <summary>
    ''' 0) Use Same ID Number;
    ''' 1) Create New ID Number;
    ''' 2) Do Not Rename Configurations;
    ''' </summary>
    Public Property ConfigurationType As Integer
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_configurationType) Then
                ChangeSet = True
            ElseIf _configurationType <> value
                Select Case value
                    Case 0, 1, 2
                        ChangeSet = True
                End Select
            End If

            If ChangeSet Then
                _configurationType = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    Select Case value
                        Case 0
                            MyProperties.rdoConfigSameId.IsChecked = True
                            MyProperties.txtConfigPrefix.IsEnabled = True
                            MyProperties.txtConfigSuffix.IsEnabled = True
                            MyProperties.checkDefaultConfigJustPN.IsEnabled = True
                        Case 1
                            MyProperties.rdoConfigUniqueId.IsChecked = True
                            MyProperties.txtConfigPrefix.IsEnabled = False
                            MyProperties.txtConfigSuffix.IsEnabled = False
                            MyProperties.checkDefaultConfigJustPN.IsEnabled = False
                        Case 2
                            MyProperties.rdoCofigDoNotRename.IsChecked = True
                            MyProperties.txtConfigPrefix.IsEnabled = False
                            MyProperties.txtConfigSuffix.IsEnabled = False
                            MyProperties.checkDefaultConfigJustPN.IsEnabled = False
                    End Select
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ConfigurationType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _configurationType
        End Get
    End Property

    Private Property _configurationPrefix As String = ""
    ''' <summary>
    ''' The comparison ignores letter case. SaveProperties writes an empty prefix as an empty string
    ''' rather than NULL on UPDATE, but leaves it out of an INSERT like any other empty value.
    ''' </summary>
    Public Property ConfigurationPrefix As String
        Get
            Return _configurationPrefix
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_configurationPrefix) Then
                ChangeSet = True
            ElseIf _configurationPrefix.ToUpper() <> value.ToUpper() Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _configurationPrefix = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ConfigurationPrefix"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _configurationSuffix As String = ""
    Public Property ConfigurationSuffix As String
        Get
            Return _configurationSuffix
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_configurationSuffix) Then
                ChangeSet = True
            ElseIf _configurationSuffix.ToUpper() <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _configurationSuffix = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ConfigurationSuffix"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _renameType As Integer = 0
    '''<summary> 
    ''' 0) Prompt user; 
    ''' 1) Automatic; 
    '''</summary> 
    Public Property RenameType As Integer
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_renameType) Then
                ChangeSet = True
            ElseIf _renameType <> value
                Select Case value
                    Case 0, 1
                        ChangeSet = True
                End Select
            End If

            If ChangeSet Then
                _renameType = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    Select Case value
                        Case 0
                            MyProperties.radioRenamePromptUser.IsChecked = True
                            MyProperties.radioRenameFileOnly.IsEnabled = False
                            MyProperties.radioRenameFileAndConfig.IsEnabled = False
                            MyProperties.radioRenameConfigOnly.IsEnabled = False
                            MyProperties.checkRenameUpdateAllConfigIds.IsChecked = False
                            MyProperties.checkRenameUpdateAllConfigIds.IsEnabled = False
                        Case 1
                            MyProperties.radioRenameAutoMatic.IsChecked = True

                            MyProperties.radioRenameFileOnly.IsEnabled = True
                            MyProperties.radioRenameFileAndConfig.IsEnabled = True
                            MyProperties.radioRenameConfigOnly.IsEnabled = True
                            If MyProperties.radioRenameFileOnly.IsChecked Then
                                MyProperties.checkRenameUpdateAllConfigIds.IsEnabled = True
                            Else
                                MyProperties.checkRenameUpdateAllConfigIds.IsChecked = False
                                MyProperties.checkRenameUpdateAllConfigIds.IsEnabled = False
                            End If
                    End Select
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RenameType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _renameType
        End Get
    End Property

    Private Property _automaticRenameType As Integer = 1

    ''' <summary>
    ''' 0) Just Update File Name
    ''' 1) Update File Name And Active Configuration (Revolve - based on part number input)
    ''' 2) Update Active Configuration Only
    ''' </summary>
    Public Property AutomaticRenameType As Integer
        Get
            Return _automaticRenameType
        End Get
        Set(value As Integer)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_automaticRenameType) Then
                ChangeSet = True
            ElseIf _automaticRenameType <> value
                Select Case value
                    Case 0, 1, 2
                        ChangeSet = True
                End Select
            End If

            If ChangeSet
                _automaticRenameType = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    Select Case value
                        Case 0
                            MyProperties.radioRenameFileOnly.IsChecked = True
                            MyProperties.checkRenameUpdateAllConfigIds.IsEnabled = True
                        Case 1
                            MyProperties.radioRenameFileAndConfig.IsChecked = True
                            MyProperties.checkRenameUpdateAllConfigIds.IsChecked = False
                            MyProperties.checkRenameUpdateAllConfigIds.IsEnabled = False
                        Case 2
                            MyProperties.radioRenameConfigOnly.IsChecked = True
                            MyProperties.checkRenameUpdateAllConfigIds.IsChecked = False
                            MyProperties.checkRenameUpdateAllConfigIds.IsEnabled = False
                    End Select
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutomaticRenameType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _configSaveAsType As Integer = 0
    'Obsolete
    Public Property ConfigSaveAsType As Integer
        Get
            Return 0
        End Get
        Set(value As Integer)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_configSaveAsType) Then
                ChangeSet = True
            ElseIf _configSaveAsType <> value
                Select Case value
                    Case 0, 1
                        ChangeSet = True
                End Select
            End If

            If ChangeSet Then
                _configSaveAsType = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    Select Case value
                        Case 0
                            MyProperties.radioSaveAsPromptUser.IsChecked = True
                            MyProperties.radioSaveAsUpdateActiveConfig.IsEnabled = False
                            MyProperties.radioSaveAsDontUpdateConfig.IsEnabled = False
                        Case 1
                            MyProperties.radioSaveAsAutoMatic.IsChecked = True
                            MyProperties.radioSaveAsUpdateActiveConfig.IsEnabled = True
                            MyProperties.radioSaveAsDontUpdateConfig.IsEnabled = True
                    End Select
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ConfigSaveAsType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _automaticConfigSaveAsType As Integer = 0
    ''' <summary>
    ''' Automatic Config Save As Type: Only valid if config save as type is enabled or automatic
    ''' 0) Update Active Configuration ID
    ''' 1) Don't Change Active Configuration ID
    '''</summary>
    Public Property AutomaticConfigSaveAsType As Integer
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_automaticConfigSaveAsType) Then
                ChangeSet = True
            ElseIf _automaticConfigSaveAsType <> value
                Select Case value
                    Case 0, 1
                        ChangeSet = True
                End Select
            End If

            If (ChangeSet) Then
                _automaticConfigSaveAsType = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    Select Case value
                        Case 0
                            MyProperties.radioSaveAsUpdateActiveConfig.IsChecked = True
                        Case 1
                            MyProperties.radioSaveAsDontUpdateConfig.IsChecked = True
                    End Select
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutomaticConfigSaveAsType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _automaticConfigSaveAsType
        End Get
    End Property

    Private Property _drawingSuffixSeparator As String = "-"
    ''' <summary>
    ''' Defaults to "-". SetThisProperty ignores an empty stored value, so an empty column keeps the
    ''' current separator instead of clearing it.
    ''' </summary>
    Public Property DrawingSuffixSeparator As String
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_drawingSuffixSeparator) Then
                ChangeSet = True
            ElseIf _drawingSuffixSeparator.ToUpper() <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _drawingSuffixSeparator = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingSuffixSeparator"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _drawingSuffixSeparator
        End Get
    End Property

    Private Property _promptUserForDrawingFormat As Boolean = False
    ''' <summary>
    ''' Stored with reversed numbers: SaveProperties writes 0 for True and -1 for False, and
    ''' SetThisProperty reads 1 or 0 as True. A saved value therefore reads back unchanged.
    ''' </summary>
    Public Property PromptUserForDrawingFormat As Boolean
        Set
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_promptUserForDrawingFormat) Then
                ChangeSet = True
            ElseIf _promptUserForDrawingFormat <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _promptUserForDrawingFormat = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    MyProperties.UpdateDrawingOptionsEnabled()
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PromptUserForDrawingFormat"))
                If ILoaded Then HasChanged = True
            End If
        End Set
        Get
            Return _promptUserForDrawingFormat
        End Get
    End Property

    Private Property _useParentCategory As Boolean = False

    ''' <summary>
    '''Use Parent Category
    ''' </summary>
    Public Property UseParentCategory As Boolean
        Get
            Return _useParentCategory
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_useParentCategory) Then
                ChangeSet = True
            ElseIf _useParentCategory <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _useParentCategory = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UseParentCategory"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _binderName As String = ""

    ''' <summary>
    ''' Binder name
    ''' </summary>
    Public Property BinderName As String
        Get
            Return _binderName
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_binderName) Then
                ChangeSet = True
            ElseIf _binderName.ToUpper() <> value.ToUpper() Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _binderName = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BinderName"))
            End If
        End Set
    End Property

    Private Property _myBinder As Binder

    ''' <summary>
    ''' Binder Object.  You should set MyBinderName at some point in time, because retrieval of this object is based on the name (not ID)
    ''' </summary>
    Public Property MyBinder As Binder
        Get
            If IsNothing(_myBinder) Then
                'fill it if it isn't filled
                If BinderName <> "" Then
                    Dim Sql As String = "SELECT ID FROM AutoNumberBinders WHERE NAME = '" & Replace(BinderName, "'", "''") & "'"
                    Dim BinderId As String = DBConnection.GetValue(Sql)

                    If BinderId <> "" Then
                        _myBinder = New Binder(Convert.ToInt64(BinderId))
                    End If
                End If
            End If

            Return _myBinder
        End Get
        Set(value As Binder)
            _myBinder = value
        End Set
    End Property

    Private Property _isEcFormat As Boolean = False
    ''' <summary>
    ''' Enables or disables the five change-type check boxes to match the new value. Saved as 1 or 0
    ''' and read back from 1 or -1.
    ''' </summary>
    Public Property IsEcFormat As Boolean
        Get
            Return _isEcFormat
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_isEcFormat) Then
                ChangeSet = True
            ElseIf _isEcFormat <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _isEcFormat = value
                RetVal = True
            End If

            If RetVal Then
                If Not IsNothing(MyProperties) Then
                    MyProperties.checkECN.IsEnabled = value
                    MyProperties.checkECO.IsEnabled = value
                    MyProperties.checkECR.IsEnabled = value
                    MyProperties.checkEON.IsEnabled = value
                    MyProperties.checkERN.IsEnabled = value
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEcFormat"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property


    Private Property _hiddenInUi As Boolean = False

    ''' <summary>
    '''Hide Format AutoNumber
    ''' </summary>
    Public Property HiddenInUi As Boolean
        Get
            Return _hiddenInUi
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_hiddenInUi) Then
                ChangeSet = True
            ElseIf _hiddenInUi <> value
                ChangeSet = True
            End If

            If (ChangeSet) Then
                _hiddenInUi = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HiddenInUI"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _outputRevision As Boolean = False

    ''' <summary>
    '''Output revision when number is assigned to a new file.
    ''' </summary>
    Public Property OutputRevision As Boolean
        Get
            Return _outputRevision
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_outputRevision) Then
                ChangeSet = True
            ElseIf _outputRevision <> value
                ChangeSet = True
            End If

            If (ChangeSet) Then
                _outputRevision = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutputRevision"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to MyMwPdmApi.FirstRev. SetThisProperty keeps the current revision when the stored
    ''' column is empty.
    ''' </summary>
    Private Property _revToOutput As String = MyMwPdmApi.FirstRev

    ''' <summary>
    '''Revision To Output.  
    ''' </summary>
    Public Property RevToOutput As String
        Get
            Return _revToOutput
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_revToOutput) Then
                ChangeSet = True
            ElseIf _revToOutput.ToUpper() <> value.ToUpper() Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _revToOutput = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RevToOutput"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _folderHiddenInUi As Boolean = False

    ''' <summary>
    '''Folder Hidden InUI
    ''' </summary>
    Public Property FolderHiddenInUi As Boolean
        Get
            Return _folderHiddenInUi
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_folderHiddenInUi) Then
                ChangeSet = True
            ElseIf _folderHiddenInUi <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _folderHiddenInUi = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FolderHiddenInUi"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _ecFormats As New List(Of String)

    ''' <summary>
    '''EcFormats
    ''' </summary>
    Public Property EcFormats As List(Of String)
        Get
            Return _ecFormats
        End Get
        Set(value As List(Of String))
            _ecFormats = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EcFormats"))
            If ILoaded Then HasChanged = True
        End Set
    End Property

    Private Property _updateConfigBomNumber As Integer = 0

    ''' <summary>
    ''' Any integer is stored. SetThisProperty passes any parsed value, and SaveProperties writes it
    ''' as plain digits.
    ''' </summary>
    Public Property UpdateConfigBomNumber As Integer
        Get
            Return _updateConfigBomNumber
        End Get
        Set(value As Integer)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_updateConfigBomNumber) Then
                ChangeSet = True
            ElseIf _updateConfigBomNumber <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _updateConfigBomNumber = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UpdateConfigBomNumber"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _dontCategorizeAlignedConfiguration As Boolean = False

    ''' <summary>
    ''' Read from the DontCategorizeAlignedConfigurations column, spelled in the plural, and saved
    ''' as 1 or 0.
    ''' </summary>
    Public Property DontCategorizeAlignedConfiguration As Boolean
        Get
            Return _dontCategorizeAlignedConfiguration
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_dontCategorizeAlignedConfiguration) Then
                ChangeSet = True
            ElseIf _dontCategorizeAlignedConfiguration <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _dontCategorizeAlignedConfiguration = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DontCategorizeAlignedConfiguration"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _lock As Boolean = False

    ''' <summary>
    ''' Saved as 1 or 0 and read back from 1 or -1, like the other plain flags below it.
    ''' </summary>
    Public Property Lock As Boolean
        Get
            Return _lock
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_lock) Then
                ChangeSet = True
            ElseIf _lock <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _lock = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Lock"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _enableSkippedNumbers As Boolean = False

    Public Property EnableSkippedNumbers As Boolean
        Get
            Return _enableSkippedNumbers
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_enableSkippedNumbers) Then
                ChangeSet = True
            ElseIf _enableSkippedNumbers <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _enableSkippedNumbers = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnableSkippedNumbers"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _renameReplaceIdAllConfigs As Boolean = False

    Public Property RenameReplaceIdAllConfigs As Boolean
        Get
            Return _renameReplaceIdAllConfigs
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_renameReplaceIdAllConfigs) Then
                ChangeSet = True
            ElseIf _renameReplaceIdAllConfigs <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _renameReplaceIdAllConfigs = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RenameReplaceIdAllConfigs"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _nextFullFileNameSample As String = ""

    ''' <summary>
    ''' Returns a sample next file name
    ''' </summary>
    Public Property NextFullFileNameSample As String
        Get
            Return _nextFullFileNameSample
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_nextFullFileNameSample) Then
                ChangeSet = True
            ElseIf _nextFullFileNameSample <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _nextFullFileNameSample = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NextFullFileNameSample"))
                If ILoaded And UpdateHasChanged Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _modifiedFullFileNameSample As String = ""

    ''' <summary>
    ''' The same rules as the next-name sample, but built from GetModifiedFileDirectory, which shows
    ''' a folder prefixed with ...\ instead of a full path.
    ''' </summary>
    Public Property ModifiedFullFileNameSample As String
        Get
            Return _modifiedFullFileNameSample
        End Get
        Set(value As String)

            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_modifiedFullFileNameSample) Then
                ChangeSet = True
            ElseIf _modifiedFullFileNameSample <> value Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _modifiedFullFileNameSample = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ModifiedFullFileNameSample"))
                If ILoaded And UpdateHasChanged Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _exampleDescription As String = "Match AutoNumber (Places files in a sub-folder based on the file number)."

    ''' <summary>
    ''' Set by UpdateExampleDescription. It notifies listeners but never touches HasChanged, and a
    ''' change of letter case alone is not stored.
    ''' </summary>
    Public Property ExampleDescription As String
        Get
            Return _exampleDescription
        End Get
        Set(value As String)
            Dim ChangeSet As Boolean = False

            If IsNothing(_exampleDescription) Then
                ChangeSet = True
            ElseIf value.ToUpper() <> _exampleDescription.ToUpper() Then
                ChangeSet = True
            End If

            If ChangeSet Then
                _exampleDescription = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExampleDescription"))
            End If
        End Set
    End Property

    Private Property _linkedCategories As New List(Of String)

    ''' <summary>
    ''' Categories that have been assigned this format.
    ''' </summary>
    Public Property LinkedCategories As List(Of String)
        Get
            Return _linkedCategories
        End Get
        Set(value As List(Of String))
            _linkedCategories = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LinkedCategories"))
            If ILoaded Then
                HasChanged = True
            End If
        End Set
    End Property

#Region "Autonumber properties used in Format Properties window"
    'BASE AUTONUMBER PROPERTIES USED IN THE FORMAT/PROPERTIES WINDOW 

    Private Property _ConfigNameType As Integer = 0
    ''' <summary>
    ''' 0 meaningless drawing seq #, 1 sub PN from AutoNumber into config name 
    ''' </summary>
    Public Property ConfigNameType As Integer
        Get
            Return _ConfigNameType
        End Get
        Set(value As Integer)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_ConfigNameType) Then
                ChangeSet = True
            ElseIf _ConfigNameType <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                Select Case value
                    Case 0, 1
                    Case Else
                        ChangeSet = False
                End Select
            End If

            If ChangeSet Then
                _ConfigNameType = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ConfigNameType"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _DrawingPartNumberOption As Int16 = 0
    ''' <summary>
    '''drawing name type 0=drawing # and config, 1=PN and config, 2=PN 
    ''' </summary>
    Public Property DrawingPartNumberOption As Int16
        Get
            Return _DrawingPartNumberOption
        End Get
        Set(value As Int16)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_DrawingPartNumberOption) Then
                ChangeSet = True
            ElseIf _DrawingPartNumberOption <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                Select Case value
                    Case 0, 1, 2
                    Case Else
                        ChangeSet = False
                End Select
            End If

            If ChangeSet Then
                _DrawingPartNumberOption = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingPartNumberOption"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _defaultConfigJustPn As Boolean = False

    Public Property DefaultConfigJustPn As Boolean
        Get
            Return _defaultConfigJustPn
        End Get
        Set(value As Boolean)
            Dim ChangeSet As Boolean = False
            Dim RetVal As Boolean = False

            If IsNothing(_defaultConfigJustPn) Then
                ChangeSet = True
            ElseIf _defaultConfigJustPn <> value
                ChangeSet = True
            End If

            If ChangeSet Then
                _defaultConfigJustPn = value
                RetVal = True
            End If

            If RetVal Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DefaultConfigJustPn"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    'Moved from binder
    Private Property _allowNumberReservation As Boolean = False

    ''' <summary>
    ''' Read from the AllowReservation column, where 1, TRUE, T, YES or Y in any case count as True.
    ''' Saved as 1 or 0.
    ''' </summary>
    Public Property AllowNumberReservation As Boolean
        Get
            Return _allowNumberReservation
        End Get
        Set(value As Boolean)
            If _allowNumberReservation <> value Then
                _allowNumberReservation = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllowNumberReservation"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _minimumNumberReserved As Integer = 25

    ''' <summary>
    ''' Must stay positive and strictly below the maximum in force at the time of the call. Example:
    ''' with a minimum of 25 and a maximum of 250, setting the minimum to 300 is ignored until the
    ''' maximum has first been raised above 300.
    ''' </summary>
    Public Property MinimumNumberReserved As Integer
        Get
            Return _minimumNumberReserved
        End Get
        Set(value As Integer)
            If _minimumNumberReserved <> value AndAlso value > 0 AndAlso value < _maximumNumberReserved Then
                _minimumNumberReserved = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MinimumNumberReserved"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

    Private Property _maximumNumberReserved As Integer = 250

    ''' <summary>
    ''' Must exceed 1 and the current minimum. Each bound is checked against the other's present
    ''' value, so the order in which SetThisProperty sees the two columns matters. Example: a stored
    ''' minimum of 300 and maximum of 500, read minimum first from the defaults, leave the minimum
    ''' at 25; read maximum first, both are kept.
    ''' </summary>
    Public Property MaxmimumNumberReserved As Integer
        Get
            Return _maximumNumberReserved
        End Get
        Set(value As Integer)
            If _maximumNumberReserved <> value AndAlso value > 1 AndAlso value > _minimumNumberReserved Then
                _maximumNumberReserved = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxmimumNumberReserved"))
                If ILoaded Then HasChanged = True
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only the ID and the description are loaded here; SetProperties must be called to read the
    ''' rest of the row. With an Id of zero or less nothing is read, which is how a format that is
    ''' not yet in the table starts out.
    ''' </summary>
    Public Sub New(ByVal MyId As Long)
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, MyId.ToString)

        _id = MyId

        If Id > 0 Then
            Description = DBConnection.GetValue("SELECT DESCRIPTION FROM AUTONUMBER WHERE ID = " & Id)
        End If

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, MyId.ToString)
    End Sub

    ''' <summary>
    ''' For NumberAssignmentType 0, builds both samples as folder plus next part number plus
    ''' Application.SampleFileExt. Example: C:\Base\ with folder 001200\ and number 001234 gives
    ''' C:\Base\001200\001234 followed by the extension. GetFileDirectory can roll FolderNumber over
    ''' and write it to the database, so rebuilding a sample may update the row. Other types clear
    ''' both samples.
    ''' </summary>
    Private Sub SetFullNameSample()
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        If NumberAssignmentType = 0 Then
            Dim tmpNextFullFileNameSample As String = ""
            Dim tmpModifiedFullFileNameSample As String = ""

            tmpNextFullFileNameSample = GetFileDirectory() & GetPartNumber() & Application.SampleFileExt
            tmpModifiedFullFileNameSample = GetModifiedFileDirectory() & GetPartNumber() & Application.SampleFileExt

            NextFullFileNameSample = tmpNextFullFileNameSample
            ModifiedFullFileNameSample = tmpModifiedFullFileNameSample

        Else
            NextFullFileNameSample = ""
            ModifiedFullFileNameSample = ""
        End If

        If Not IsNothing(MyProperties) Then
            ' The drawing-name examples in the window are refreshed in both branches, after the
            ' sample names have been set.
            MyProperties.ResetDrawingNameExamples()
        End If

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)
    End Sub

    ''' <summary>
    ''' Returns a display-only folder starting with ...\ for the modified-file sample. It uses the
    ''' current NumberVal, whereas GetFileDirectory uses NumberVal + 1, and it never writes to the
    ''' database.
    ''' </summary>
    Public Function GetModifiedFileDirectory() As String
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        Dim RetVal As String = ""
        Dim TempFolderNumberStr As String = ""

        Select Case MatchFolderType
            Case 0 'file count
                ' Example: FolderNumber 3 with format 000*00 becomes 000#00 and formats to 000003.
                ' A blank format, or one with no 0 or # placeholder, uses the plain number.
                Dim formatStr = FolderNumberFormat.Trim()
                formatStr = Replace(formatStr, "*", "#")
                If formatStr = "" Then
                    TempFolderNumberStr = FolderNumber ' nonformatted folder
                ElseIf InStr(formatStr, "0") <= 0 And InStr(formatStr, "#") <= 0 Then
                    TempFolderNumberStr = FolderNumber ' nonformatted folder
                Else
                    Try
                        TempFolderNumberStr = Strings.Format(FolderNumber, formatStr)
                    Catch ex As Exception
                        TempFolderNumberStr = FolderNumber.ToString
                        Log.WriteError("Format(" & Id.ToString & ") could not format: " & FolderNumber.ToString & ", " & formatStr, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If
                RetVal = "...\" & TempFolderNumberStr

                'Get the next directory if the file count would exceed the max file count.
                Dim tmpFolder As Integer = FolderNumber
                ' Steps to the next folder number while the candidate folder already holds
                ' MaxFileCount or more registered files. The count is requested for the
                ' ...\-prefixed text itself, and tmpFolder is local, so FolderNumber is left
                ' unchanged.
                Do Until Application.GetRegisteredFileCount(RetVal) < MaxFileCount
                    tmpFolder += 1
                    If formatStr = "" Then
                        TempFolderNumberStr = tmpFolder ' nonformatted folder
                    ElseIf InStr(formatStr, "0") <= 0 And InStr(formatStr, "#") <= 0 Then
                        TempFolderNumberStr = tmpFolder ' nonformatted folder
                    Else
                        Try
                            TempFolderNumberStr = Strings.Format(tmpFolder, formatStr)
                        Catch ex As Exception
                            TempFolderNumberStr = tmpFolder.ToString
                            Log.WriteError("Format(" & Id.ToString & ") could not format: " & FolderNumber.ToString & ", " & formatStr, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                        End Try
                    End If
                    RetVal = "...\" & TempFolderNumberStr
                Loop


            Case 1 'Match AutoNumber Folder
                Dim formatStr = FolderNumberFormat.Trim()

                'Find the number of zeros in the format.  This will be used to determine how many zeros are needed in the format
                Dim numZeros = 0
                ' Counts the 0 characters from the right end of the format until the first * is
                ' met. These are the low digits that are set to zero to get the folder number.
                Dim ix = formatStr.Length
                Do Until ix <= 0
                    If Strings.Mid(formatStr, ix, 1) = "0" Then
                        numZeros += 1
                    ElseIf Strings.Mid(formatStr, ix, 1) = "*" Then
                        ix = 0 ' escape from the loop
                    End If
                    ix -= 1
                Loop

                'build the folder number to match the autonumber
                Dim folderNumberVal As String = ""
                ' Example with two counted zeros: NumberVal 1234 keeps 12 and pads it to 1200. A
                ' number with two digits or fewer becomes 0.
                If NumberVal.ToString.Length < numZeros + 1 Then
                    folderNumberVal = "0"
                ElseIf NumberVal.ToString.Length > numZeros Then
                    folderNumberVal = Strings.Left(NumberVal.ToString, NumberVal.ToString.Length - numZeros)
                    folderNumberVal = folderNumberVal.PadRight(NumberVal.ToString.Length, "0")
                Else
                    folderNumberVal = 1 & folderNumberVal.PadRight(numZeros, "0")
                End If


                'Convert the * placeholders of the folder format to # so the VB format function can use it
                formatStr = Replace(formatStr, "*", "#")
                Try
                    ' A folder value outside the Int32 range throws here; the error is logged and
                    ' the unformatted digits are used instead.
                    TempFolderNumberStr = Strings.Format(Convert.ToInt32(folderNumberVal), formatStr)
                Catch ex As Exception
                    TempFolderNumberStr = folderNumberVal
                    Log.WriteError("Format(" & Id.ToString & ") could not format: " & folderNumberVal.ToString & ", " & formatStr, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                End Try

                RetVal = "...\" & TempFolderNumberStr


            Case 2 'Match DBWorks Project Tree
                ' A fixed example hierarchy is shown; no project data is read.
                TempFolderNumberStr = "Project1\Sub-Project1" 'build list based on Revolve Project Tree hierarchy
                RetVal = "...\" & TempFolderNumberStr

            Case 3 'Match Category Maker Path
                RetVal = "...\Brackets\L-Brackets\"
            Case 4 'Prompt User For Path
                RetVal = "...\User Files\"
            Case 5 'File Count And Match AutoNumber Folder
                Dim tmpFolderNumberStr1 As String = "", tmpFolderNumberStr2 As String = ""

                ' Finds the first multiple of MaxFileCount at or above NumberVal and names the
                ' folder after the range that ends there. Example: NumberVal 600 with MaxFileCount
                ' 250 reaches 750, so with 5 digits the text is 00500-00750.
                Dim iCount As Integer = MaxFileCount
                'Solve for the max number based on the base 10 user input
                Do Until NumberVal <= iCount
                    iCount += MaxFileCount
                Loop
                'Convert the resulting numbers to strings
                tmpFolderNumberStr1 = (iCount - MaxFileCount).ToString
                tmpFolderNumberStr2 = iCount.ToString

                'Now check to make sure the strings are long enough and pad with zeros
                Do Until tmpFolderNumberStr1.Length >= FolderNumberDigits
                    tmpFolderNumberStr1 = "0" & tmpFolderNumberStr1
                Loop
                Do Until tmpFolderNumberStr2.Length >= FolderNumberDigits
                    tmpFolderNumberStr2 = "0" & tmpFolderNumberStr2
                Loop

                'Convert to the output string
                TempFolderNumberStr = tmpFolderNumberStr1 & "-" & tmpFolderNumberStr2

                RetVal = "...\" & TempFolderNumberStr

        End Select

        ' Modes 3 and 4 already end in a backslash; the other modes get one added here.
        If Right(RetVal, 1) <> "\" Then RetVal &= "\"

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString & "|" & RetVal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Gives the real folder where the next file would go, chosen by MatchFolderType. In the modes
    ''' that use the base path, a blank BasePath falls back to MyMwPdmApi.GetDefaultDirectory and
    ''' then to C:\Temp\, and a base path without a trailing backslash gets one before the folder
    ''' name.
    ''' </summary>
    Public Function GetFileDirectory() As String
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        Dim RetVal As String = ""
        Dim TempFolderNumberStr As String = ""

        Select Case MatchFolderType
            Case 0 'count files in folder
                Dim formatStr = FolderNumberFormat.Trim()
                formatStr = Replace(formatStr, "*", "#")
                If formatStr = "" Then
                    TempFolderNumberStr = FolderNumber ' nonformatted folder
                ElseIf InStr(formatStr, "0") <= 0 And InStr(formatStr, "#") <= 0 Then
                    TempFolderNumberStr = FolderNumber ' nonformatted folder
                Else
                    Try
                        TempFolderNumberStr = Strings.Format(FolderNumber, formatStr)
                    Catch ex As Exception
                        TempFolderNumberStr = FolderNumber.ToString
                        Log.WriteError("Format(" & Id.ToString & ") could not format: " & FolderNumber.ToString & ", " & formatStr, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If BasePath.Trim() = "" Then
                    RetVal = MyMwPdmApi.GetDefaultDirectory()
                    If RetVal.Length > 0 Then
                        If Right(RetVal, 1) <> "\" Then RetVal &= "\"
                    Else
                        RetVal = "C:\Temp\"
                    End If
                    RetVal &= TempFolderNumberStr & "\"
                Else
                    ' C:\Base and C:\Base\ both lead to C:\Base\000003\, because the separator is
                    ' added only when it is missing.
                    If (Right(BasePath, 1) <> "\") Then
                        RetVal = BasePath & "\" & TempFolderNumberStr & "\"
                    Else
                        RetVal = BasePath & TempFolderNumberStr & "\"
                    End If
                End If

                'Get the next directory if the file count would exceed the max file count.
                Dim tmpFolder As Integer = FolderNumber
                ' Steps through folder numbers until one holds fewer than MaxFileCount registered
                ' files. Example: with MaxFileCount 250, if folder 000003 holds 250 files and
                ' 000004 holds 12, the loop stops at 4. The loop only ends once a folder with room
                ' is found.
                Do Until Application.GetRegisteredFileCount(RetVal) < MaxFileCount
                    tmpFolder += 1
                    If formatStr = "" Then
                        TempFolderNumberStr = tmpFolder ' nonformatted folder
                    ElseIf InStr(formatStr, "0") <= 0 And InStr(formatStr, "#") <= 0 Then
                        TempFolderNumberStr = tmpFolder ' nonformatted folder
                    Else
                        Try
                            TempFolderNumberStr = Strings.Format(tmpFolder, formatStr)
                        Catch ex As Exception
                            TempFolderNumberStr = tmpFolder.ToString
                            Log.WriteError("Format(" & Id.ToString & ") could not format: " & FolderNumber.ToString & ", " & formatStr, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                        End Try
                    End If
                    If BasePath.Trim() = "" Then
                        RetVal = MyMwPdmApi.GetDefaultDirectory()
                        If RetVal.Length > 0 Then
                            If Right(RetVal, 1) <> "\" Then RetVal &= "\"
                        Else
                            RetVal = "C:\Temp\"
                        End If
                        RetVal &= TempFolderNumberStr & "\"
                    Else
                        If (Right(BasePath, 1) <> "\") Then
                            RetVal = BasePath & "\" & TempFolderNumberStr & "\"
                        Else
                            RetVal = BasePath & TempFolderNumberStr & "\"
                        End If
                    End If
                Loop

                'Did the file count rollover?.. update this.
                If tmpFolder <> FolderNumber Then
                    DBConnection.ExecuteCommand(String.Format("UPDATE [DBO].[AutoNumber] SET FolderNumber = {0} WHERE ID = {1}", tmpFolder, Id))
                    FolderNumber = tmpFolder
                End If


            Case 1 'Match AutoNumber - base the folder number on the part number NumberVal
                Dim formatStr = FolderNumberFormat.Trim()

                'Find the number of zeros in the format.  This will be used to determine how many zeros are needed in the format
                Dim numZeros = 0
                Dim ix = formatStr.Length
                Do Until ix <= 0
                    If Strings.Mid(formatStr, ix, 1) = "0" Then
                        numZeros += 1
                    ElseIf Strings.Mid(formatStr, ix, 1) = "*" Then
                        ix = 0 ' escape from the loop
                    End If
                    ix -= 1
                Loop

                'build the folder number to match the autonumber
                Dim folderNumberVal As String = ""
                ' The folder is for the number about to be issued, hence NumberVal + 1.
                Dim nextNumberVal As Long = NumberVal + 1

                ' Example with format 000*00, where two zeros are counted: next number 1234 keeps
                ' 12, pads to 1200 and formats to 001200. Next number 57 has too few digits, gives
                ' 0 and formats to 000000.
                If nextNumberVal.ToString.Length < numZeros + 1 Then
                    folderNumberVal = "0"
                ElseIf nextNumberVal.ToString.Length > numZeros Then
                    folderNumberVal = Strings.Left(nextNumberVal.ToString, nextNumberVal.ToString.Length - numZeros)
                    folderNumberVal = folderNumberVal.PadRight(nextNumberVal.ToString.Length, "0")
                Else
                    folderNumberVal = 1 & folderNumberVal.PadRight(numZeros, "0")
                End If

                'Convert the * placeholders of the folder format to # so the VB format function can use it
                formatStr = Replace(formatStr, "*", "#")
                Try
                    ' The value is converted to Int64 before formatting. If the conversion or the
                    ' format fails, the unformatted digits are used and the error is logged.
                    TempFolderNumberStr = Strings.Format(Convert.ToInt64(folderNumberVal), formatStr)
                Catch ex As Exception
                    TempFolderNumberStr = folderNumberVal
                    Log.WriteError("Format(" & Id.ToString & ") could not format: " & folderNumberVal.ToString & ", " & formatStr, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                End Try

                Log.WriteDebug("Formatting results in: " & TempFolderNumberStr, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)

                If BasePath.Trim() = "" Then
                    RetVal = MyMwPdmApi.GetDefaultDirectory()
                    If RetVal.Length > 0 Then
                        If Right(RetVal, 1) <> "\" Then RetVal &= "\"
                    Else
                        RetVal = "C:\Temp\"
                    End If
                    RetVal &= TempFolderNumberStr & "\"
                Else
                    If (Right(BasePath, 1) <> "\") Then
                        RetVal = BasePath & "\" & TempFolderNumberStr & "\"
                    Else
                        RetVal = BasePath & TempFolderNumberStr & "\"
                    End If
                End If


            Case 2 'Match DBWorks Project Tree
                TempFolderNumberStr = "Project1\Sub-Project1" 'build list based on Revolve Project Tree hierarchy

                If BasePath.Trim() = "" Then
                    RetVal = MyMwPdmApi.GetDefaultDirectory()
                    If RetVal.Length > 0 Then
                        If Right(RetVal, 1) <> "\" Then RetVal &= "\"
                    Else
                        RetVal = "C:\Temp\"
                    End If
                    RetVal &= TempFolderNumberStr & "\"
                Else
                    If (Right(BasePath, 1) <> "\") Then
                        RetVal = BasePath & "\" & TempFolderNumberStr & "\"
                    Else
                        RetVal = BasePath & TempFolderNumberStr & "\"
                    End If
                End If

            Case 3 'Match Category Maker Path
                ' Uses the ROOT category's SubDir exactly as stored, so it must end in a backslash
                ' for the appended folder to become its own path segment. An empty result falls
                ' back to GetDefaultExampleFolder.
                RetVal = DBConnection.GetValue("SELECT SubDir FROM TblCategories WHERE NAME = 'ROOT' ORDER BY ID", True)
                If RetVal = "" Then
                    RetVal = GetDefaultExampleFolder()
                End If

                RetVal &= "Category Controlled Folders\"
            Case 4 'Prompt User For Path
                ' Prompt mode shows only the default example folder; no folder number is added.
                RetVal = GetDefaultExampleFolder()

            Case 5 'file count and match autonumber folder
                Dim TmpFolderNumber1Str As String = "", tmpFolderNumber2Str As String = ""

                ' Same range rule as the modified sample, but for NumberVal + 1. Example:
                ' NumberVal 600 with MaxFileCount 250 puts 601 at or below 750, giving 00500-00750
                ' with 5 digits. At the boundary, a next number of 500 gives 00250-00500, because
                ' the test is at or below.
                Dim maxNum As Integer = MaxFileCount
                'Solve for the max number based on the base 10 user input
                Do Until (NumberVal + 1) <= maxNum
                    maxNum += MaxFileCount
                Loop
                'Convert the resulting numbers to strings
                TmpFolderNumber1Str = (maxNum - MaxFileCount).ToString
                tmpFolderNumber2Str = maxNum.ToString

                'Now check to make sure the strings are long enough and pad with zeros
                Do Until TmpFolderNumber1Str.Length >= FolderNumberDigits
                    TmpFolderNumber1Str = "0" & TmpFolderNumber1Str
                Loop
                Do Until tmpFolderNumber2Str.Length >= FolderNumberDigits
                    tmpFolderNumber2Str = "0" & tmpFolderNumber2Str
                Loop

                'Convert to the output string
                TempFolderNumberStr = TmpFolderNumber1Str & "-" & tmpFolderNumber2Str

                If BasePath.Trim() = "" Then
                    RetVal = MyMwPdmApi.GetDefaultDirectory()
                    If RetVal.Length > 0 Then
                        If Right(RetVal, 1) <> "\" Then RetVal &= "\"
                    Else
                        RetVal = "C:\Temp\"
                    End If
                    RetVal &= TempFolderNumberStr & "\"
                Else
                    If (Right(BasePath, 1) <> "\") Then
                        RetVal = BasePath & "\" & TempFolderNumberStr & "\"
                    Else
                        RetVal = BasePath & TempFolderNumberStr & "\"
                    End If
                End If

        End Select

        If Right(RetVal, 1) <> "\" Then RetVal &= "\"
        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString & "|" & RetVal)

        Return RetVal
    End Function

    ''' <summary>
    ''' Formats NumberVal + 1 with NumberFormat after each * is turned into #. If Strings.Format
    ''' throws, the plain digits are returned and the error is logged.
    ''' </summary>
    Public Function GetPartNumber() As String
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        Dim RetVal As String = ""
        Dim FormatStr As String = Me.NumberFormat

        FormatStr = Replace(FormatStr, "*", "#")

        Try
            RetVal = Strings.Format(NumberVal + 1, FormatStr)
        Catch ex As Exception
            Log.WriteError("Format(" & Id.ToString & ") could not format: " & (NumberVal + 1).ToString & ", " & FormatStr, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
            RetVal = (NumberVal + 1).ToString
        End Try

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString & "|" & RetVal)
        Return RetVal

    End Function

    ''' <summary>
    ''' Resets the settings through their setters, so validation, window updates and, when ILoaded
    ''' is True, HasChanged all apply as for a user edit. MatchFolderType 1 reads the database and
    ''' sets NumberChangeAllowed, which is set to 1 again below. The reservation bounds are checked
    ''' against each other's current value, so their result depends on the state before the call.
    ''' </summary>
    Public Sub SetDefaults()
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)
        AllowNumberChange = False
        AutomaticConfigSaveAsType = 0
        AutomaticRenameType = 1
        BasePath = Application.MyGlobalOpts.DefaultRootFolder
        BinderName = ""
        Categorize = False
        CategorizeOnType = 0 'Imported Path
        ConfigSaveAsType = 0
        ConfigurationPrefix = "-"
        ConfigurationSuffix = ""
        ConfigurationType = 1
        ConfigNameType = 0
        Description = ""
        DefaultConfigJustPn = False
        DontCategorizeAlignedConfiguration = False
        DrawingFollowsComponent = True
        DrawingFollowsComponent2 = False
        DrawingPartNumberOption = 0
        DrawingSuffixSeparator = "-"
        DrawingSuffixType = 1
        EcFormats = New List(Of String)
        EnableSkippedNumbers = False
        RenameReplaceIdAllConfigs = False
        FolderNumber = 1
        FolderNumberFormat = "000*00"
        HiddenInUi = False
        IsEcFormat = False
        Lock = False
        MatchFolderType = 1
        MaxFileCount = 250
        NumberChangeAllowed = 1
        NumberAssignmentType = 0
        NumberFormat = "000000"
        ' NumberVal 1 makes the next sample number 2.
        NumberVal = 1
        PromptUserForDrawingFormat = False
        RenameType = 0
        UpdateConfigBomNumber = 0
        UseGenericFileName = False
        UseParentCategory = False
        EnableSkippedNumbers = False
        FolderHiddenInUi = False
        FolderNumberDigits = 5
        OutputRevision = False
        RevToOutput = MyMwPdmApi.FirstRev
        RecategorizeOnRename = False
        UpdateDescriptionOnRenameRecategorize = False
        AllowNumberReservation = False
        MinimumNumberReserved = 25
        MaxmimumNumberReserved = 205
        ' Called directly because the setters only rebuild the sample once ILoaded is True.
        SetFullNameSample()
        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)
    End Sub
    
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Maps one AUTONUMBER column to its property by its upper-cased name; unknown columns are
    ''' ignored. Integer columns start at -999, which stays when the text is empty or cannot be
    ''' parsed (logged), and -999 then means skip. Several column names differ from the property
    ''' they feed, such as Binder, NumberChangedAllowed, DrawNameType and CategorizeOnRename.
    ''' </summary>
    Private Sub SetThisProperty(ByVal fieldName As String, ByVal Val As String)

        Select Case fieldName.ToUpper()
            Case "ID"
                'already set
            Case "Description".ToUpper()
                Description = Val
            Case "NumberVal".ToUpper()
                ' Parsed as Int32, and only positive values are taken. A stored 0 or an empty
                ' column leaves NumberVal as it is, so a fresh format still loads it later through
                ' its own 64-bit getter.
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert NumberVal to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try

                End If

                If tmp > 0 Then
                    NumberVal = tmp
                End If
            Case "NumberFormat".ToUpper()
                'can't validate - Val is a string
                NumberFormat = Val
            Case "MatchFolderType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert MatchFolderType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                ' The range 0 to 5 mirrors the setter's own check. Taking this value also reloads
                ' the category flags from the database, whatever order the columns arrive in.
                If tmp >= 0 And tmp <= 5 Then
                    MatchFolderType = tmp
                End If
            Case "FolderNumber".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("ERROR Format.SetProperties(" & Id & "): Unable to convert FolderNumber to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp > 0 Then
                    FolderNumber = tmp
                End If
            Case "FolderNumberFormat".ToUpper()
                'can't really validate this - field is a string
                If Val <> "" Then
                    ' An empty stored format keeps the current pattern instead of clearing it.
                    FolderNumberFormat = Val
                End If
            Case "BasePath".ToUpper()
                'can't really validate this - field is a string
                If Val <> "" Then
                    BasePath = Val
                End If
            Case "MaxFileCount".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert MaxFileCount to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try

                End If

                If tmp > 0 Then
                    MaxFileCount = tmp
                End If
            Case "UseGenericFileName".ToUpper()
                ' This column and the other plain flags count 1 or -1 as True, and everything
                ' else, including empty, as False.
                If Val = "1" Or Val = "-1" Then
                    UseGenericFileName = True
                Else
                    UseGenericFileName = False
                End If
            Case "AllowNumberChange".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    AllowNumberChange = True
                Else
                    AllowNumberChange = False
                End If
            ' The column is spelled NumberChangedAllowed. Values outside 0 to 2 are ignored, and a
            ' later MatchFolderType 1 in the same row overrides whatever was taken here.
            Case "NumberChangedAllowed".ToUpper()
                Log.WriteDebug("Format(" & Id & ", " & Description & ").SetProperties NumberChangeAllowed is " & Val, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("ERROR Format.SetProperties(" & Id & "): Unable to convert NumberChangeAllowed to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp >= 0 And tmp <= 2 Then
                    NumberChangeAllowed = tmp
                End If
            Case "Categorize".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    Categorize = True
                Else
                    Categorize = False
                End If

            Case "CategorizeOnType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert CategorizeOnType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                ' No range check: any parsed integer is passed on to CategorizeOnType.
                If tmp <> -999 Then
                    CategorizeOnType = tmp
                End If
            Case "DrawingFollowsComponent".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    DrawingFollowsComponent = True
                Else
                    DrawingFollowsComponent = False
                End If

            Case "DrawingFollowsComponent2".ToUpper()
                ' This column and several below accept 1, TRUE, YES, Y or T in any letter case as
                ' True.
                Select Case Val.ToUpper
                    Case "1", "TRUE", "YES", "Y", "T"
                        DrawingFollowsComponent2 = True
                    Case Else
                        DrawingFollowsComponent2 = False
                End Select
            Case "DrawingSuffixType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert DrawingSuffixType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp >= 0 And tmp <= 1 Then
                    DrawingSuffixType = tmp
                End If
            Case "ConfigurationType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert ConfigurationType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp >= 0 And tmp <= 2 Then
                    ConfigurationType = tmp
                End If
            Case "ConfigurationPrefix".ToUpper()
                'can't really validate this - field is a string
                ConfigurationPrefix = Val
            Case "ConfigurationSuffix".ToUpper()
                'can't really validate this - field is a string
                ConfigurationSuffix = Val
            Case "RenameType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert RenameType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp >= 0 And tmp <= 1 Then
                    RenameType = tmp
                End If
            Case "AutomaticRenameType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert AutomaticRenameType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try

                End If

                If tmp >= 0 And tmp <= 2 Then
                    AutomaticRenameType = tmp
                End If
            Case "ConfigSaveAsType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert ConfigSaveAsType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp >= 0 And tmp <= 1 Then
                    ConfigSaveAsType = tmp
                End If
            Case "AutomaticConfigSaveAsType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert AutomaticConfigSaveAsType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp >= 0 And tmp <= 1 Then
                    AutomaticConfigSaveAsType = tmp
                End If
            Case "DrawingSuffixSeparator".ToUpper()
                If Val <> "" Then
                    DrawingSuffixSeparator = Val
                End If
            Case "PromptUserForDrawingFormat".ToUpper()
                ' 1 or 0 is read as True, matching how SaveProperties writes this flag: 0 for True
                ' and -1 for False.
                If Val = "1" Or Val = "0" Then
                    PromptUserForDrawingFormat = True
                Else
                    PromptUserForDrawingFormat = False
                    Dim x As Boolean = IsNothing(MyProperties)
                End If
            Case "UseParentCategory".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    UseParentCategory = True
                Else
                    UseParentCategory = False
                End If
            Case "Binder".ToUpper()
                BinderName = Val
            ' On False the check boxes are also disabled here, because the setter does nothing
            ' when the flag was already False.
            Case "IsEcFormat".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    IsEcFormat = True
                Else
                    IsEcFormat = False
                    If Not IsNothing(MyProperties) Then
                        MyProperties.checkECN.IsEnabled = False
                        MyProperties.checkECO.IsEnabled = False
                        MyProperties.checkECR.IsEnabled = False
                        MyProperties.checkEON.IsEnabled = False
                        MyProperties.checkERN.IsEnabled = False
                    End If
                End If
            Case "HiddenInUI".ToUpper
                If Val = "1" Or Val = "-1" Then
                    HiddenInUi = True
                Else
                    HiddenInUi = False
                End If
            Case "EcFormats".ToUpper()
                ' Cleared first so a reload does not append to the old list. The clear and the
                ' adds change the list in place and raise no PropertyChanged, and boxes for codes
                ' missing from the value are not unticked.
                EcFormats.Clear()
                If Val <> "" Then
                    Try
                        ' The list is filled afresh, without trimming. Each known code also ticks
                        ' its box, matched case-insensitively.
                        For Each ec As String In Split(Val, ",")
                            EcFormats.Add(ec)
                            If Not IsNothing(MyProperties) Then
                                Select Case ec.ToUpper
                                    Case "ECN"
                                        MyProperties.checkECN.IsChecked = True
                                    Case "ECO"
                                        MyProperties.checkECO.IsChecked = True
                                    Case "ECR"
                                        MyProperties.checkECR.IsChecked = True
                                    Case "EON"
                                        MyProperties.checkEON.IsChecked = True
                                    Case "ERN"
                                        MyProperties.checkERN.IsChecked = True
                                End Select
                            End If
                        Next
                    Catch ex As Exception
                        Log.WriteError("Format(" & Id & ").EcFormats: Unable to split value: " & Val, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If
            Case "UpdateConfigBOMNumber".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert UpdateConfigBomNumber to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp <> -999 Then
                    UpdateConfigBomNumber = tmp
                End If
            Case "FolderNumberDigits".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert FolderNumberDigits to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                ' A parsed value outside 4 to 10 falls back to 5 instead of being ignored.
                If tmp <> -999 Then
                    If tmp >= 4 And tmp <= 10 Then
                        FolderNumberDigits = tmp
                    Else
                        FolderNumberDigits = 5
                    End If
                End If
            Case "DontCategorizeAlignedConfigurations".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    DontCategorizeAlignedConfiguration = True
                Else
                    DontCategorizeAlignedConfiguration = False
                End If

            Case "Lock".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    Lock = True
                Else
                    Lock = False
                End If
            Case "EnableSkippedNumbers".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    EnableSkippedNumbers = True
                Else
                    EnableSkippedNumbers = False
                End If

            Case "RenameReplaceIdAllConfigs".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    RenameReplaceIdAllConfigs = True
                Else
                    RenameReplaceIdAllConfigs = False
                End If

            Case "FolderHiddenInUi".ToUpper()
                If Val = "1" Or Val = "-1" Then
                    FolderHiddenInUi = True
                Else
                    FolderHiddenInUi = False
                End If

            Case "NumberAssignmentType".ToUpper
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert NumberAssignmentType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                ' A parsed value outside 0 to 1 falls back to 0. An empty or unparsable column
                ' leaves the current type.
                If tmp <> -999 Then
                    If tmp >= 0 And tmp <= 1 Then
                        NumberAssignmentType = tmp
                    Else
                        'Default to 0
                        NumberAssignmentType = 0
                    End If
                End If
            Case "OutputRevision".ToUpper()
                ' Only the exact text 1 counts as True here; -1 reads as False.
                If Val = "1" Then
                    OutputRevision = True
                Else
                    OutputRevision = False
                End If
            Case "RevToOutput".ToUpper()
                If Val <> "" Then
                    RevToOutput = Val
                End If
            Case "CategorizeOnRename".ToUpper()
                Select Case Val.ToUpper
                    Case "1", "TRUE", "YES", "Y", "T"
                        RecategorizeOnRename = True
                    Case Else
                        RecategorizeOnRename = False
                End Select
            Case "UpdateDescOnRecategorize".ToUpper()
                Select Case Val.ToUpper
                    Case "1", "TRUE", "YES", "Y", "T"
                        UpdateDescriptionOnRenameRecategorize = True
                    Case Else
                        UpdateDescriptionOnRenameRecategorize = False
                End Select
            Case "ConfigNameType".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert ConfigNameType to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp <> -999 Then
                    ConfigNameType = tmp
                End If
            ' Only the exact strings 0, 1 and 2 are taken. Anything else, including an empty
            ' value, leaves the option as it is.
            Case "DrawNameType".ToUpper()
                Select Case Val
                    Case "0", "1", "2"
                        DrawingPartNumberOption = Convert.ToInt16(Val)
                End Select
            Case "DefaultConfigJustPN".ToUpper()
                Select Case Val.ToUpper
                    Case "1", "TRUE", "T", "YES", "Y"
                        DefaultConfigJustPn = True
                    Case Else
                        DefaultConfigJustPn = False
                End Select

            'Moved from binder
            Case "AllowReservation".ToUpper()
                Select Case Val.ToUpper
                    Case "1", "TRUE", "T", "YES", "Y"
                        AllowNumberReservation = True
                    Case Else
                        AllowNumberReservation = False
                End Select
            ' The minimum and maximum reservations are applied in column order, and each is
            ' checked against the other's current value, so the order can matter.
            Case "MinReservation".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert MinReservation to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp <> -999 Then
                    MinimumNumberReserved = tmp
                End If

            Case "MaxReservation".ToUpper()
                Dim tmp As Integer = -999
                If Val <> "" Then
                    Try
                        tmp = Convert.ToInt32(Val)
                    Catch ex As Exception
                        tmp = -999
                        Log.WriteError("Format.SetProperties(" & Id & "): Unable to convert MaxReservation to Int32 [" & Val & "]", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                    End Try
                End If

                If tmp <> -999 Then
                    MaxmimumNumberReserved = tmp
                End If
        End Select
    End Sub
    
    ''' <summary>
    ''' Loads the whole row. Each column goes through SetThisProperty in the table's column order,
    ''' so setters with side effects, such as MatchFolderType reloading the category flags, run as
    ''' the columns arrive. Setters mark HasChanged only if ILoaded is already True at this point.
    ''' </summary>
    Public Sub SetProperties()
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        'Set the easy properties
        Dim Sql As String = "SELECT * FROM AUTONUMBER WHERE ID = " & Id
        Dim SqlResults As DataTable = DBConnection.GetDataTable(Sql)

        ' With no row, the defaults are applied and PropertiesSet stays False. The linked
        ' categories, the configuration fix-up and the sample below are skipped on that path.
        If SqlResults.Rows.Count > 0 Then
            Dim SqlRow As DataRow = SqlResults.Rows.Item(0)
            For i As Integer = 0 To SqlResults.Columns.Count - 1
                Dim FieldName = SqlResults.Columns(i).ColumnName
                ' DBNull becomes an empty string here, which SetThisProperty treats as missing for
                ' most columns.
                Dim myVal = SqlRow.Item(i).ToString()
                SetThisProperty(FieldName, myVal)
            Next
        Else
            'could not get results
            Log.WriteError("Format(" & Id & ", " & Description & ").SetProperties - query does not return field names and values: " & Sql, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
            Me.SetDefaults()
            Exit Sub
        End If

        ' The category list is cleared in place and replaced only when rows exist, so an empty
        ' result leaves an empty list with no change notification.
        Log.WriteDebug("Format(" & Id & ", " & Description & ").SetProperties: done checking columns - getting linked categories", Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)

        'Set the more complicated properties and routines
        LinkedCategories.Clear()
        Sql = "SELECT LinkedCategories FROM AutoNumberLinkedCategories WHERE FORMATID = " & Id
        Dim results As List(Of String) = DBConnection.GetAllValues(Sql)
        If results.Count > 0 Then
            Log.WriteDebug("Format(" & Id & ", " & Description & ").SetProperties: has linked categories - count: " & results.Count, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
            LinkedCategories = results
        End If


        'If the Config Type (ReplaceOptionActiveConfig) is set and the match folder type is not 4 - If DBWorks AutoNumber is checked in DBWorks mode (MatchFolderType = 4)
        If ConfigurationType = 2 And MatchFolderType <> 4 Then ConfigurationType = 1

        Log.WriteDebug("Format(" & Id & ", " & Description & ").SetProperties: setting full sample name", Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
        'Update the Full File Name sample
        SetFullNameSample()

        ' Run after all columns so the text matches the final NumberAssignmentType and
        ' MatchFolderType pair, whatever order they were read in.
        UpdateExampleDescription()

        PropertiesSet = True

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)
    End Sub

    ''' <summary>
    ''' Chooses the text from NumberAssignmentType and, for type 0, from MatchFolderType. A
    ''' combination without a case keeps the previous text.
    ''' </summary>
    Private Sub UpdateExampleDescription()
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        Select Case NumberAssignmentType
            Case 0
                Select Case MatchFolderType
                    Case 0
                        ExampleDescription = "File Count In Folder (Creates a new folder when the number of files [registered in DaldeRio PDM] exceeds the limit)."
                    Case 1
                        ExampleDescription = "Match AutoNumber (Places files in a sub-folder based on the file number)."
                    Case 2
                        ExampleDescription = "Match DBWorks Project Tree (Places files in a folder based on the DBWorks project)."
                    Case 3
                        ExampleDescription = "Match Category Maker Path (Places files in a folder based on the categories selected)."
                    Case 4
                        ExampleDescription = "Prompt User For Path (Allows the user to select a folder and change the default autonumber)."
                    Case 5
                        ExampleDescription = "File Count and Match AutoNumber (Creates a new sub folder based on the AutoNumber when the number of files [registered in DaldeRio PDM] exceeds the limit)."
                End Select
            Case 1
                ExampleDescription = "Replaces an existing 2D DWG file with a 3D CAD model and drawing.  Part number is driven by existing DWG file."
        End Select

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString & "|" & ExampleDescription)
    End Sub

    ''' <summary>
    ''' Returns a Boolean boxed as Object: False if the field list cannot be built or the main
    ''' command fails, and True otherwise, including when the new ID is not found or a category
    ''' command fails. HasChanged is not cleared here.
    ''' </summary>
    Public Function SaveProperties() As Object
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        Dim RetVal As Boolean = True

        Dim AutoNumberFieldsList As AutoNumberFields()

        'Build a list of database columns
        Try
            ' The AutoNumberFields enum is the list of columns to write. Each enum name is used
            ' directly as the SQL column name, so the names must match the AUTONUMBER columns.
            AutoNumberFieldsList = DirectCast([Enum].GetValues(GetType(AutoNumberFields)), AutoNumberFields())
        Catch ex As Exception
            Log.WriteError("Unable to get autonumber fields", ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
            Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString & "|" & "FALSE")
            RetVal = False
            Return RetVal
        End Try

        Dim Sql As String
        Dim newFields As String = ""
        Dim newVals As String = ""
        Dim updateVals As String = ""

        For Each fieldItem As AutoNumberFields In AutoNumberFieldsList
            'the ID column is not written
            If fieldItem = AutoNumberFields.Id Then Continue For

            Dim FieldName = fieldItem.ToString
            Dim Value As String = ""

            'get the values for this field
            Select Case fieldItem
                Case AutoNumberFields.NumberAssignmentType
                    ' Integers assigned to Value are converted to text implicitly, here and for
                    ' FolderNumberDigits below.
                    Value = NumberAssignmentType
                Case AutoNumberFields.Description
                    Value = Description
                Case AutoNumberFields.NumberVal
                    Value = NumberVal.ToString()
                Case AutoNumberFields.NumberFormat
                    Value = NumberFormat.ToString()
                Case AutoNumberFields.MatchFolderType
                    Value = MatchFolderType.ToString()
                Case AutoNumberFields.FolderNumber
                    Value = FolderNumber.ToString()
                Case AutoNumberFields.FolderNumberFormat
                    Value = FolderNumberFormat.ToString()
                Case AutoNumberFields.BasePath
                    Value = BasePath.ToString()
                Case AutoNumberFields.MaxFileCount
                    Value = MaxFileCount.ToString()
                Case AutoNumberFields.UseGenericFileName
                    If UseGenericFileName Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.AllowNumberChange
                    If AllowNumberChange Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.NumberChangedAllowed
                    Value = NumberChangeAllowed.ToString()
                Case AutoNumberFields.Categorize
                    If Categorize Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.CategorizeOnType
                    Value = CategorizeOnType.ToString()
                Case AutoNumberFields.DrawingFollowsComponent
                    If DrawingFollowsComponent Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.DrawingSuffixType
                    Value = DrawingSuffixType.ToString()
                Case AutoNumberFields.ConfigurationType
                    Value = ConfigurationType.ToString()
                Case AutoNumberFields.ConfigurationPrefix
                    Value = ConfigurationPrefix
                Case AutoNumberFields.ConfigurationSuffix
                    Value = ConfigurationSuffix
                Case AutoNumberFields.RenameType
                    Value = RenameType.ToString()
                Case AutoNumberFields.AutomaticRenameType
                    Value = AutomaticRenameType.ToString()
                Case AutoNumberFields.ConfigSaveAsType
                    Value = ConfigSaveAsType.ToString()
                Case AutoNumberFields.AutomaticConfigSaveAsType
                    Value = AutomaticConfigSaveAsType.ToString()
                Case AutoNumberFields.DrawingSuffixSeparator
                    Value = DrawingSuffixSeparator
                Case AutoNumberFields.PromptUserForDrawingFormat
                    ' Written with reversed numbers, 0 for True and -1 for False; SetThisProperty
                    ' reads them back the same way.
                    If PromptUserForDrawingFormat Then
                        Value = "0"
                    Else
                        Value = "-1"
                    End If
                Case AutoNumberFields.UseParentCategory
                    If UseParentCategory Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.Binder
                    Value = BinderName
                Case AutoNumberFields.IsEcFormat
                    If IsEcFormat Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.HiddenInUI
                    If HiddenInUi Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.EcFormats
                    ' Joined with commas and no spaces, the same form SetThisProperty splits when
                    ' loading.
                    For Each ec As String In EcFormats
                        If Value = "" Then
                            Value = ec
                        Else
                            Value &= "," & ec
                        End If
                    Next
                Case AutoNumberFields.UpdateConfigBOMNumber
                    Value = UpdateConfigBomNumber.ToString()
                Case AutoNumberFields.DontCategorizeAlignedConfigurations
                    If DontCategorizeAlignedConfiguration Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.Lock
                    If Lock Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.EnableSkippedNumbers
                    If EnableSkippedNumbers Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.RenameReplaceIdAllConfigs
                    If RenameReplaceIdAllConfigs Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.FolderHiddenInUi
                    If FolderHiddenInUi Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.FolderNumberDigits
                    Value = FolderNumberDigits
                Case AutoNumberFields.OutputRevision
                    If OutputRevision Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.RevToOutput
                    Value = RevToOutput
                Case AutoNumberFields.CategorizeOnRename
                    If RecategorizeOnRename Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.UpdateDescOnRecategorize
                    If UpdateDescriptionOnRenameRecategorize Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.ConfigNameType
                    Value = ConfigNameType.ToString
                Case AutoNumberFields.DrawNameType
                    Value = DrawingPartNumberOption.ToString
                Case AutoNumberFields.DefaultConfigJustPN
                    If DefaultConfigJustPn Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.AllowReservation
                    If AllowNumberReservation Then
                        Value = "1"
                    Else
                        Value = "0"
                    End If
                Case AutoNumberFields.MinReservation
                    Value = MinimumNumberReserved.ToString
                Case AutoNumberFields.MaxReservation
                    Value = MaxmimumNumberReserved.ToString
            End Select

            Dim updateVal = ""
            ' Empty text is written as NULL, except ConfigurationPrefix, which keeps an empty
            ' string. Other values are quoted with single quotes doubled. Example: an empty
            ' Description becomes Description = NULL, and O'Neil becomes 'O''Neil'.
            If Value = "" And fieldItem <> AutoNumberFields.ConfigurationPrefix Then
                updateVal = FieldName & " = NULL"
            Else
                updateVal = FieldName & " = '" & Replace(Value, "'", "''") & "'"
            End If

            ' Enum fields that are missing from the actual table are skipped, so the enum may list
            ' columns the database does not have.
            If DBConnection.FieldExists("AutoNumber", FieldName) Then
                If updateVals = "" Then
                    updateVals = updateVal
                Else
                    updateVals &= ", " & updateVal
                End If


                ' For a new format, empty values are left out of the INSERT entirely, but they are
                ' still part of updateVals, which the ID lookup below uses.
                If Id <= 0 Then
                    'Do not add fields that are not set (null, empty, zero)
                    If Value <> "" Then
                        'add the new fieldname and value to their lists
                        If newFields = "" Then
                            newFields = FieldName
                        Else
                            newFields &= ", " & FieldName
                        End If

                        If newVals = "" Then
                            newVals = "'" & Replace(Value, "'", "''") & "'"
                        Else
                            newVals &= ", '" & Replace(Value, "'", "''") & "'"
                        End If
                    End If
                End If
            End If
        Next

        ' An existing row is updated with every collected pair; a new row is inserted with only
        ' the non-empty values.
        If Id > 0 Then
            'set these values and update an existing format
            Sql = "UPDATE AUTONUMBER SET " & updateVals & " WHERE ID = " & Id
        Else
            'add it to the DB
            Sql = "INSERT INTO AUTONUMBER (" & newFields & ") VALUES (" & newVals & ")"
        End If

        If Not DBConnection.ExecuteCommand(Sql) Then
            Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString & "|" & "FALSE")
            RetVal = False
            Return RetVal
        Else
            If Id <= 0 Then
                ' The new ID is found by matching the row on every saved value, turning the update
                ' list into a WHERE clause. Example: Description = 'Pumps', Binder = NULL becomes
                ' Description = 'Pumps' AND Binder IS NULL. ORDER BY ID DESC takes the newest of
                ' several identical rows.
                Sql = Replace(updateVals, ", ", " AND ")
                Sql = Replace(Sql, " = NULL", " IS NULL")

                'find the new ID for this format
                Sql = "SELECT ID FROM AUTONUMBER WHERE " & Sql & " ORDER BY ID DESC"
                Log.WriteDebug("FIND NEW FORMAT ID QUERY: " & vbNewLine & Sql, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                Dim tmp As String = DBConnection.GetValue(Sql)
                If tmp <> "" And IsNumeric(tmp) Then
                    Dim tmpId As Long = -999
                    Try
                        tmpId = Convert.ToInt64(tmp)
                    Catch ex As Exception
                        Log.WriteError("Unable to set ID for format after inserting, unable to convert value to integer: " & tmp, ex, Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                        tmpId = -999
                    End Try

                    ' If no positive ID is found, Id keeps its old value and the category links
                    ' below are skipped.
                    If tmpId > 0 Then
                        _id = tmpId
                    End If
                Else
                    'Unable to find ID
                    Log.WriteError("Format(" & Id.ToString & ") Unable to set ID for format after inserting, unable to find ID", Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString)
                End If
            End If

            ' Syncs the link table with LinkedCategories, matching names without regard to case.
            ' Stored rows no longer in the list are deleted, and list entries not yet stored are
            ' inserted. Example: stored A and B with a list of b and C deletes A, keeps B and
            ' inserts C.
            If Id > 0 Then

                'store categories
                Dim dbCategories As List(Of String) = DBConnection.GetAllValues("SELECT LinkedCategories FROM AutoNumberLinkedCategories WHERE FormatID = " & Id)

                'Delete categories that no longer should be linked
                For Each dbCat As String In dbCategories
                    Dim foundCatInList As Boolean = False
                    For Each myCat As String In LinkedCategories
                        If dbCat.ToUpper = myCat.ToUpper Then
                            'already linked, mark as found and escape from the subsequent loop
                            foundCatInList = True
                            Exit For
                        End If
                    Next

                    'delete the entry if we are no longer linked
                    If foundCatInList = False Then
                        'remove link
                        Sql = "DELETE FROM AutoNumberLinkedCategories WHERE FormatID = " & Id & " AND LinkedCategories = '" & Replace(dbCat, "'", "''") & "'"
                        DBConnection.ExecuteCommand(Sql)
                    End If
                Next

                'add categories to the db that are not there already
                For Each myCat As String In LinkedCategories
                    Dim foundCatInList As Boolean = False
                    For Each dbCat As String In dbCategories
                        If myCat.ToUpper = dbCat.ToUpper Then
                            'already linked, mark as found and escape from the subsequent loop
                            foundCatInList = True
                            Exit For
                        End If
                    Next

                    'add the entry if we are not linked in the db
                    If foundCatInList = False Then
                        'add the link
                        Sql = "INSERT INTO AutoNumberLinkedCategories (FormatID, LinkedCategories) VALUES (" & Id & ", '" & Replace(myCat, "'", "''") & "')"
                        DBConnection.ExecuteCommand(Sql)
                    End If
                Next
            End If

            Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString & "|" & "TRUE")
            RetVal = True
            Return RetVal
        End If

    End Function

    ''' <summary>
    ''' When False, the NumberVal, FolderNumberFormat and sample-name setters skip HasChanged.
    ''' SetNumberToBinderNumber lowers it around its write and raises it again afterwards.
    ''' </summary>
    Public Property UpdateHasChanged As Boolean = True

    ''' <summary>
    ''' Takes the binder's number and writes it to the row immediately, so it is not counted as an
    ''' unsaved edit. When ILoaded is True the sample is still rebuilt, and a folder roll-over there
    ''' can still set HasChanged through FolderNumber, whose setter ignores UpdateHasChanged.
    ''' </summary>
    Public Sub SetNumberToBinderNumber(ByVal num As Long)
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        UpdateHasChanged = False

        NumberVal = num
        Dim Sql As String = "UPDATE AUTONUMBER SET NumberVal = " & num & " WHERE ID = " & Id
        DBConnection.ExecuteCommand(Sql)

        UpdateHasChanged = True

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)
    End Sub

    ''' <summary>
    ''' Reads the stored CategorizeOnRename column and, after upper-casing, accepts 1, TRUE, T, YES
    ''' or Y as True. So switching MatchFolderType discards an unsaved edit of RecategorizeOnRename.
    ''' </summary>
    Private Sub ResetCategorizeOnRename()
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)

        'retrieve the original value saved for the catetgorize on rename option
        Dim OrigCatVal As String = DBConnection.GetValue("SELECT CategorizeOnRename FROM AUTONUMBER WHERE ID = " & Id).ToUpper

        'when matching folder type is changed an the main category option is changed, reset the recategorize on rename value
        'This is not a user error thing because a user cannot opt to use categories for this match folder type or the user cannot opt to not use categories for this match folder type.
        'The lower sub-options will change when the resulting values and possible input options have changed.
        Select Case OrigCatVal
            Case "1", "TRUE", "T", "YES", "Y"
                RecategorizeOnRename = True
            Case Else
                RecategorizeOnRename = False
        End Select

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodInfo.GetCurrentMethod.ToString, Id.ToString)
    End Sub
    'Return the example project
    Private Function GetDefaultExampleFolder() As String
        ' Tries, in order: the global default root folder, the first NO_DB_DIRECTORY entry when
        ' ONLY_DB_DIRECTORIES_MODE is 1, the most common file directory in the document table, and
        ' finally C:\. A trailing backslash is added when missing.
        Dim RetVal As String = ""

        If Not (String.IsNullOrEmpty(Application.MyGlobalOpts.DefaultRootFolder) Or String.IsNullOrWhiteSpace(Application.MyGlobalOpts.DefaultRootFolder)) Then
            RetVal = Application.MyGlobalOpts.DefaultRootFolder
        End If

        'if the API function is available to return the default root directory for revolve without db linked directories
        If RetVal = "" And MyMwPdmApi.GetOption("ONLY_DB_DIRECTORIES_MODE") = "1" Then
            Dim tmpList As List(Of String) = MyMwPdmApi.GetOptionList("NO_DB_DIRECTORY")
            If tmpList.Count > 0 Then
                RetVal = tmpList.Item(0)
            End If
        End If

        'if the API function is missing, then just find the most used file directory in the MWPDM_DOC table 
        'and set this as the possible sample folder
        If RetVal = "" Then
            ' The field and table names come from Localizer. The directory with the most rows
            ' wins, and an empty result falls through to C:\.
            Dim Sql As String = String.Format("SELECT TOP 1 {0} FROM {1} GROUP BY {2} ORDER BY COUNT({3}) DESC", Localizer.FileDirectoryField, Localizer.DocTable, Localizer.FileDirectoryField, Localizer.FileDirectoryField)
            Dim tmp As String = DBConnection.GetValue(Sql)
            RetVal = tmp
        End If

        'if the most used directory was not found, just set it to the root of C:\
        If RetVal = "" Then
            RetVal = "C:\"
        End If

        If RetVal.EndsWith("\") = False Then RetVal &= "\"

        Return RetVal
    End Function

    ''' <summary>
    ''' Adds a category unless one that differs only in case is already present. The list is changed
    ''' in place, so no PropertyChanged is raised and HasChanged is not set; the link reaches the
    ''' database at the next SaveProperties.
    ''' </summary>
    Friend Sub AddToLinkedCategories(linkedCat As String)
        Dim linkCatExists As Boolean = False

        For Each cat As String In Me.LinkedCategories
            If cat.ToUpper = linkedCat.ToUpper Then
                linkCatExists = True
                Exit For
            End If
        Next

        If linkCatExists = False Then
            Me.LinkedCategories.Add(linkedCat)
        End If
    End Sub

    ''' <summary>
    ''' Removes the category and every entry that starts with it followed by a comma. Example:
    ''' removing Parts drops Parts and Parts,Bolts but keeps PartsOld. Walking backwards keeps
    ''' RemoveAt from shifting entries not yet visited.
    ''' </summary>
    Friend Sub RemoveFromLinkedCategories(linkedCat As String)
        For ix As Integer = Me.LinkedCategories.Count - 1 To 0 Step -1
            Dim myLinkedCat As String = Me.LinkedCategories(ix)
            Dim removeCat As Boolean = False
            If myLinkedCat.ToUpper = linkedCat.ToUpper Then
                removeCat = True
            ElseIf myLinkedCat.ToUpper.StartsWith(linkedCat.ToUpper & ",") Then
                'this category is a parent category
                removeCat = True
            End If
            If removeCat Then
                Me.LinkedCategories.RemoveAt(ix)
            End If
        Next
    End Sub

End Class
