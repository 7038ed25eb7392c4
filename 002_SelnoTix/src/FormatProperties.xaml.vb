' A WPF user control for editing one Format object's settings: numbering, folder matching,
' configurations, rename, Save As, drawings and EC types. The constructor stores the Format and
' the owning Options window and makes the Format the DataContext. The first Loaded event copies
' the Format's stored values into radios, check boxes and combos through UpdateAllUi, then sets
' ILoaded. Most handlers test ILoaded, so that population pass does not write back or validate.
' After load, radio and check handlers write their codes into the Format, text handlers validate
' input into seven Ok flags and red borders, and PossiblyEnableApplyButton decides whether Apply
' is offered. Apply saves through the Format and Cancel reloads it, while bad characters or folder
' names appear in overlay grids that disable the main grid until their OK button is clicked.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports GARVAREN.Common

Public Class FormatProperties
    Inherits UserControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The Format being edited. Every handler reads and writes it directly and it is also the
    ''' DataContext, so it has to be set from construction onward.
    ''' </summary>
    Dim _MyFormat As Format
    Public Property MyFormat() As Format
        Get
            Return _MyFormat
        End Get
        Set(ByVal value As Format)
            _MyFormat = value
        End Set
    End Property

    ''' <summary>
    ''' False until the first Loaded pass has finished UpdateAllUi. Handlers that test it ignore the
    ''' IsChecked and Text changes UpdateAllUi makes, so filling the controls neither stores codes
    ''' back into MyFormat nor runs validation. The Format's own ILoaded is set at the same moment.
    ''' </summary>
    Dim _ILoaded As Boolean = False
    Public Property ILoaded() As Boolean
        Get
            Return _ILoaded
        End Get
        Set(ByVal value As Boolean)
            _ILoaded = value
        End Set
    End Property

    Dim _CategoriesLoaded As Boolean = False
    Public Property CategoriesLoaded() As Boolean
        Get
            Return _CategoriesLoaded
        End Get
        Set(ByVal value As Boolean)
            _CategoriesLoaded = value
        End Set
    End Property

    Dim _CategoryItems As New Collection
    Public Property CategoryItems() As Collection
        Get
            Return _CategoryItems
        End Get
        Set(ByVal value As Collection)
            _CategoryItems = value
        End Set
    End Property

    ''' <summary>
    ''' One validation flag per checked input, each starting True so an untouched form counts as
    ''' saveable. Each text handler sets its own flag together with a red or cleared border, and
    ''' OkToSave needs all seven.
    ''' </summary>
    Private Property NumberOk() As Boolean = True
    Private Property FormatOk() As Boolean = True
    Private Property RootFolderOk() As Boolean = True
    Private Property FolderNumberOk() As Boolean = True
    Private Property FolderLimitOk() As Boolean = True
    Private Property FolderFormatOk() As Boolean = True
    Private Property OutputRevOk() As Boolean = True

    ''' <summary>
    ''' Returns True only when every validation flag is True. A single failing field, such as a
    ''' blank output revision making OutputRevOk False, keeps Apply disabled through
    ''' PossiblyEnableApplyButton.
    ''' </summary>
    Friend Function OkToSave() As Boolean
        If NumberOk = True And FormatOk = True And _
            RootFolderOk = True And FolderNumberOk = True And _
            FolderLimitOk = True And FolderFormatOk = True And _
            OutputRevOk = True Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Category tree supplied by the owner. FormatProperties_Loaded enables it from
    ''' checkUseCategories without a Nothing test, so it must be assigned before the control loads.
    ''' </summary>
    Friend Property CatTree() As System.Windows.Controls.TreeView = Nothing
    ''' <summary>
    ''' Owning Options window, used by the expand and collapse category buttons.
    ''' </summary>
    Friend Property MyParentWindow() As Options = Nothing

    ''' <summary>
    ''' Form is dereferenced for logging before anything else, so it must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal Form As Format, ByVal Win As Options)

        Log.Write("New FormatProperties: " & Form.Description)
        ' This call is required by the designer.
        Try
            InitializeComponent()
        Catch ex As Exception
            Log.Write("ERROR: Unable to initialize component: " & ex.Message)
            ' If the markup fails to load, the constructor returns here with MyFormat,
            ' MyParentWindow and DataContext still unset.
            Exit Sub
        End Try
        ' Add any initialization after the InitializeComponent() call.
        Log.Write("New FormatProperties - setting MyFormat")
        MyFormat = Form

        MyParentWindow = Win

        Log.Write("New FormatProperties - setting DataContext")
        ' Makes MyFormat the source for data bindings declared on this control and its children.
        Me.DataContext = MyFormat


        Log.Write("Done New FormatProperties: " & Form.Description)
    End Sub

    ''' <summary>
    ''' Clears all five EC boxes, then checks one box for each recognised entry in
    ''' MyFormat.EcFormats, compared in upper case. Unknown entries are ignored and duplicates just
    ''' re-check the same box, so {"eco","XYZ"} checks only checkECO. The EC Checked handlers test
    ''' ILoaded, so these writes do not rebuild EcFormats while this loop is enumerating it.
    ''' </summary>
    Private Sub UpdateEcUi()
        Me.checkECN.IsChecked = False
        Me.checkECO.IsChecked = False
        Me.checkECR.IsChecked = False
        Me.checkEON.IsChecked = False
        Me.checkERN.IsChecked = False
        For Each EcItem In MyFormat.EcFormats
            Select Case EcItem.ToUpper
                Case "ECN"
                    Me.checkECN.IsChecked = True
                Case "ECO"
                    Me.checkECO.IsChecked = True
                Case "ECR"
                    Me.checkECR.IsChecked = True
                Case "EON"
                    Me.checkEON.IsChecked = True
                Case "ERN"
                    Me.checkERN.IsChecked = True
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Copies every stored setting from MyFormat into the controls. It runs once, from the first
    ''' Loaded event, while ILoaded is still False. Order matters: UpdateMatchFolder and
    ''' UpdateNumberChangeCombo run before the match-type override further down. Several steps also
    ''' write back to MyFormat (forced flags for match types 3 and 4, and the unguarded
    ''' SelectionChanged on comboAllowNumChange), so this pass can leave MyFormat different from
    ''' what was loaded.
    ''' </summary>
    Private Sub UpdateAllUi()
        Log.Write("Checking if renaming only config is enabled")
        ' The config-only rename radio is made visible only when the application allows it.
        ' UpdateRenameRadios later sets its IsEnabled from RenameType.
        If Application.RenameOnlyConfigAllowed Then
            Me.radioRenameConfigOnly.IsEnabled = True
            Me.radioRenameConfigOnly.Visibility = Windows.Visibility.Visible
        End If

        Log.Write("Updating Match Folder...")
        UpdateMatchFolder()

        Log.Write("Updating Change Combo...")
        UpdateNumberChangeCombo()

        Log.Write("Updating Config Options...")
        UpdateConfigOptions()

        Log.Write("Updating Drawing Radio...")
        UpdateDrawingRadio()

        Log.Write("Updating Rename Radios...")
        UpdateRenameRadios()

        Log.Write("Updating Save AS Radios...")
        UpdateSaveAsRadios()

        Log.Write("Updating EC Boxes...")
        UpdateEcUi()


        Log.Write("Updating Folder Format...")
        ' Rebuilding the list rewrites the combo's Text while MyFormat is the DataContext.
        ' MyFormat.UpdateHasChanged is held False for the rebuild and set to True afterwards, so
        ' it is True on exit whatever it was before.
        MyFormat.UpdateHasChanged = False
        AddValsToFolderFormatComboBox()
        MyFormat.UpdateHasChanged = True

        Log.Write("Updating Drawing Options...")
        UpdateDrawingOptionsEnabled()

        Log.Write("Updating folder number digits...")
        UpdateFolderNumberDigits()

        Log.Write("Checking if number change allowed is disabled")
        ' Match types 1 and 5 override the selection UpdateNumberChangeCombo made: index 1 is
        ' selected and the combo is locked. comboAllowNumChange_SelectionChanged has no ILoaded
        ' test, so this also stores NumberChangeAllowed = 1 in MyFormat; for example, type 5 with
        ' a stored 0 ends with 1.
        If MyFormat.MatchFolderType = 1 Or MyFormat.MatchFolderType = 5 Then
            Me.comboAllowNumChange.SelectedIndex = 1
            Me.comboAllowNumChange.IsEnabled = False
        End If

        Log.Write("Checking if drawing follows component is enabled")
        ' rdoAcrossCad_Checked tests ILoaded and does nothing during this pass, so the grid swap
        ' it would make is done here directly.
        If MyFormat.NumberAssignmentType = 1 Then
            Me.rdoAcrossCad.IsChecked = True
            Me.gridNormalAutoNumber.IsEnabled = False
            Me.gridNormalAutoNumber.Visibility = Windows.Visibility.Collapsed
            Me.gridAcrossCad.IsEnabled = True
            Me.gridAcrossCad.Visibility = Windows.Visibility.Visible
            MyFormat.NumberAssignmentType = 1
        End If
        ' The preview label is built now because the prefix and suffix TextChanged handlers are
        ' ignored until ILoaded is set.
        UpdateConfigPreviewLabel()

        ' Checking the drawing radios runs their guarded handlers as no-ops, so the drawing grid
        ' and example names are refreshed explicitly right after.
        LoadRadiosFromOpts()

        ResetDrawingGridDisabledEnabled()
        ResetDrawingNameExamples()

        Log.Write("Done...")
    End Sub

    ''' <summary>
    ''' Maps a digit count of 4–10 to combo index 0–6 (6 digits gives index 2). It is the inverse of
    ''' comboFolderNumberDigits_SelectionChanged.
    ''' </summary>
    Private Sub UpdateFolderNumberDigits()
        Me.comboFolderNumberDigits.SelectedIndex = MyFormat.FolderNumberDigits - 4
    End Sub

    ''' <summary>
    ''' Shows the row holding the config-ID-matches-initial-name option by giving it a height of 30.
    ''' Only match type 4 calls this, from UpdateMatchFolder and rdoPromptUserForPath_Checked.
    ''' </summary>
    Private Sub ShowConfigOpt()
        Me.rdoConfigIdMatchesInitialName.IsEnabled = True
        Me.rowConfig.Height = New System.Windows.GridLength(30)
    End Sub
    ''' <summary>
    ''' Collapses that row to zero height. If its radio was selected, the selection first moves to
    ''' rdoConfigSameId so no hidden choice stays selected; after load, that radio's handler then
    ''' stores ConfigurationType 0.
    ''' </summary>
    Private Sub HideConfigOpt()
        If rdoConfigIdMatchesInitialName.IsChecked Then
            rdoConfigSameId.IsChecked = True
        End If
        Me.rdoConfigIdMatchesInitialName.IsEnabled = False
        Me.rowConfig.Height = New System.Windows.GridLength(0)
    End Sub

    ''' <summary>
    ''' Selects the radio for MyFormat.MatchFolderType (0–5) and sets which folder inputs are usable
    ''' in that mode. Checking a radio also runs its Checked handler, which stores the same type and
    ''' repeats the Hide/ShowConfigOpt call. This per-mode enabling runs only from UpdateAllUi; the
    ''' radio handlers below change MatchFolderType and the config row but not these controls. A
    ''' value outside 0–5 matches no case and leaves the controls as they are.
    ''' </summary>
    Private Sub UpdateMatchFolder()
        Select Case MyFormat.MatchFolderType
            ' File-count mode is the only mode in which the folder number, the folder limit and
            ' the folder format are all editable.
            Case 0  'FileCountInFolder
                Me.rdoFileCountInFolder.IsChecked = True
                txtFolderNumber.IsEnabled = True
                txtFolderLimit.IsEnabled = True
                comboFolderFormat.IsEnabled = True
                checkUseCategories.IsEnabled = True
                checkRecategorizeOnRename.IsEnabled = True
                checkAllowNumberChange.IsEnabled = True
                checkUseGenericFileName.IsEnabled = True
                checkUseCanceledNumbers.IsEnabled = True
                txtFolderPath.IsEnabled = True
                btnSelectFolder.IsEnabled = True

                stackFolderFormat.Visibility = Windows.Visibility.Visible
                comboFolderFormat.Visibility = Windows.Visibility.Visible
                txtFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                comboFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                HideConfigOpt()
            ' The folder number and file limit are locked and the generic-file-name box is
            ' disabled, while the folder format stays editable.
            Case 1  'MatchAutoNumber
                Me.rdoMatchAutoNumber.IsChecked = True
                txtFolderNumber.IsEnabled = False
                txtFolderLimit.IsEnabled = False
                comboFolderFormat.IsEnabled = True
                checkUseCategories.IsEnabled = True
                checkRecategorizeOnRename.IsEnabled = True
                checkAllowNumberChange.IsEnabled = True
                checkUseGenericFileName.IsEnabled = False
                checkUseCanceledNumbers.IsEnabled = True
                txtFolderPath.IsEnabled = True
                btnSelectFolder.IsEnabled = True

                stackFolderFormat.Visibility = Windows.Visibility.Visible
                comboFolderFormat.Visibility = Windows.Visibility.Visible
                txtFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                comboFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                HideConfigOpt()
            ' Folder number, limit and format are all locked, and every check box stays available.
            Case 2  'MatchProjectTree
                Me.rdoMatchProjectTree.IsChecked = True
                txtFolderNumber.IsEnabled = False
                txtFolderLimit.IsEnabled = False
                comboFolderFormat.IsEnabled = False
                checkUseCategories.IsEnabled = True
                checkRecategorizeOnRename.IsEnabled = True
                checkAllowNumberChange.IsEnabled = True
                checkUseGenericFileName.IsEnabled = True
                checkUseCanceledNumbers.IsEnabled = True
                txtFolderPath.IsEnabled = True
                btnSelectFolder.IsEnabled = True

                stackFolderFormat.Visibility = Windows.Visibility.Visible
                comboFolderFormat.Visibility = Windows.Visibility.Visible
                txtFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                comboFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                HideConfigOpt()

            ' Category-path mode forces both Categorize and RecategorizeOnRename on in MyFormat
            ' and locks their boxes. It also disables the folder path and its picker.
            Case 3  'UseCategoryPath
                Me.rdoUseCategoryPath.IsChecked = True
                txtFolderNumber.IsEnabled = False
                txtFolderLimit.IsEnabled = False
                comboFolderFormat.IsEnabled = False
                MyFormat.Categorize = True
                checkUseCategories.IsEnabled = False
                MyFormat.RecategorizeOnRename = True
                checkRecategorizeOnRename.IsEnabled = False
                checkAllowNumberChange.IsEnabled = True
                checkUseGenericFileName.IsEnabled = True
                checkUseCanceledNumbers.IsEnabled = True
                txtFolderPath.IsEnabled = False
                btnSelectFolder.IsEnabled = False

                stackFolderFormat.Visibility = Windows.Visibility.Visible
                comboFolderFormat.Visibility = Windows.Visibility.Visible
                txtFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                comboFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                HideConfigOpt()

            ' Prompt-for-path mode forces AllowNumberChange off in MyFormat and disables the
            ' number-change box, the canceled-numbers box and the path inputs. It is the only mode
            ' that shows the config option row.
            Case 4  'PromptUserForPath
                Me.rdoPromptUserForPath.IsChecked = True
                txtFolderNumber.IsEnabled = False
                txtFolderLimit.IsEnabled = False
                comboFolderFormat.IsEnabled = False
                checkUseCategories.IsEnabled = True
                checkRecategorizeOnRename.IsEnabled = True
                MyFormat.AllowNumberChange = False
                checkAllowNumberChange.IsEnabled = False
                checkUseGenericFileName.IsEnabled = True
                checkUseCanceledNumbers.IsEnabled = False
                txtFolderPath.IsEnabled = False
                btnSelectFolder.IsEnabled = False

                stackFolderFormat.Visibility = Windows.Visibility.Visible
                comboFolderFormat.Visibility = Windows.Visibility.Visible
                txtFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                comboFolderNumberDigits.Visibility = Windows.Visibility.Collapsed
                ShowConfigOpt()

            ' The only mode that hides the folder format combo and shows the folder-number-digits
            ' selector in its place; the file limit stays editable.
            Case 5  'FileCountAndMatchNumber
                Me.rdoFileCountAndMatchNumber.IsChecked = True
                txtFolderNumber.IsEnabled = False
                txtFolderLimit.IsEnabled = True
                comboFolderFormat.IsEnabled = False
                checkUseCategories.IsEnabled = True
                checkRecategorizeOnRename.IsEnabled = True
                checkAllowNumberChange.IsEnabled = True
                checkUseGenericFileName.IsEnabled = False
                checkUseCanceledNumbers.IsEnabled = True
                txtFolderPath.IsEnabled = True
                btnSelectFolder.IsEnabled = True

                stackFolderFormat.Visibility = Windows.Visibility.Collapsed
                comboFolderFormat.Visibility = Windows.Visibility.Collapsed
                txtFolderNumberDigits.Visibility = Windows.Visibility.Visible
                comboFolderNumberDigits.Visibility = Windows.Visibility.Visible
                HideConfigOpt()
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds the folder format drop-down. In file-count mode it offers zero masks from 10 down
    ''' to 3 digits, 8 items from "0000000000" to "000". Otherwise each "0" or "#" in the format,
    ''' scanned right to left, yields one entry with that single character replaced by "*". For
    ''' "AB-00#" the entries are "AB-00*", "AB-0*#" and "AB-*0#", and a format with no such
    ''' characters gives an empty list. Called from UpdateAllUi and whenever the auto-number format
    ''' text changes.
    ''' </summary>
    Sub AddValsToFolderFormatComboBox()

        Dim strFmt As String = Me.comboFolderFormat.Text
        Dim strFmtVal As String = Me.txtAutoNumberFormat.Text

        ' Only the part returned by Application.GetStringInQuotes is scanned for placeholders.
        strFmtVal = Application.GetStringInQuotes(strFmtVal)

        Me.comboFolderFormat.Items.Clear()
        If Me.rdoFileCountInFolder.IsChecked Then
            For intCount As Integer = 10 To 3 Step -1
                Dim P3 As String = ""
                ' Appends "0" until the mask has intCount characters.
                Do Until P3.Length >= intCount
                    P3 = P3 & "0"
                Loop
                Me.comboFolderFormat.Items.Add(P3)
            Next
        Else

            For intCount As Integer = Len(strFmtVal) To 1 Step -1
                If Mid(strFmtVal, intCount, 1) = "0" Or Mid(strFmtVal, intCount, 1) = "#" Then
                    Dim strLeftPart As String
                    Dim strAddPart As String
                    If intCount > 1 Then
                        strLeftPart = Mid(strFmtVal, 1, intCount - 1)
                    Else
                        strLeftPart = ""
                    End If
                    strAddPart = strLeftPart & "*" & Mid(strFmtVal, intCount + 1)
                    Me.comboFolderFormat.Items.Add(strAddPart)
                End If
            Next
        End If

        ' Writes back the text saved before Items.Clear, so rebuilding the list does not change
        ' the folder format the combo shows.
        Me.comboFolderFormat.Text = strFmt

    End Sub

    ''' <summary>
    ''' Selects the entry whose index equals NumberChangeAllowed and enables the combo only when
    ''' AllowNumberChange is True. Setting SelectedIndex fires comboAllowNumChange_SelectionChanged,
    ''' which writes the index straight back.
    ''' </summary>
    Private Sub UpdateNumberChangeCombo()

        Log.Write("Format(" & MyFormat.Id & ", " & MyFormat.Description & ").UpdateNumberChangeCombo - setting index: " & MyFormat.NumberChangeAllowed)
        Me.comboAllowNumChange.SelectedIndex = MyFormat.NumberChangeAllowed

        If MyFormat.AllowNumberChange = True Then
            Me.comboAllowNumChange.IsEnabled = True
        Else
            Me.comboAllowNumChange.IsEnabled = False
        End If

    End Sub

    Private Sub DisableConfigNameOptions()
    End Sub

    Private Sub EnableConfigNameOptions()
    End Sub

    ''' <summary>
    ''' Loads three radio groups. ConfigurationType 0 is the only value that enables the prefix,
    ''' suffix and default-config-just-PN inputs. ConfigNameType 0 or 1 picks rename or no rename,
    ''' and the last group sets how aligned configurations are categorized. Their Checked handlers
    ''' test ILoaded, so nothing is written back here.
    ''' </summary>
    Private Sub UpdateConfigOptions()

        Select Case MyFormat.ConfigurationType

            Case 0
                'same id
                rdoConfigSameId.IsChecked = True

                txtConfigPrefix.IsEnabled = True
                txtConfigSuffix.IsEnabled = True
                checkDefaultConfigJustPN.IsEnabled = True

            Case 1
                'unique id
                rdoConfigUniqueId.IsChecked = True

                txtConfigPrefix.IsEnabled = False
                txtConfigSuffix.IsEnabled = False
                checkDefaultConfigJustPN.IsEnabled = False

            Case 2
                'id matches initial name
                rdoConfigIdMatchesInitialName.IsChecked = True

                txtConfigPrefix.IsEnabled = False
                txtConfigSuffix.IsEnabled = False
                checkDefaultConfigJustPN.IsEnabled = False

        End Select

        Select Case MyFormat.ConfigNameType

            Case 0
                'Rename
                rdoCofigDoRename.IsChecked = True
            Case 1
                'Do Not Rename
                rdoCofigDoNotRename.IsChecked = True

        End Select

        ' When the format does not categorize, "do not categorize" is selected and the whole group
        ' is disabled and collapsed. After load, checkUseCategories_Checked is what shows the
        ' group again.
        If MyFormat.Categorize Then

            If MyFormat.DontCategorizeAlignedConfiguration Then
                rdoCofigDoNotCategorize.IsChecked = True
            Else
                rdoCofigDoCategorize.IsChecked = True
            End If

        Else 'format does not categorize
            rdoCofigDoNotCategorize.IsChecked = True
            rdoCofigDoNotCategorize.IsEnabled = False
            rdoCofigDoCategorize.IsEnabled = False
            borderConfigCategories.Visibility = Windows.Visibility.Collapsed
            lblConfigCategories.Visibility = Windows.Visibility.Collapsed
            rdoCofigDoNotCategorize.Visibility = Windows.Visibility.Collapsed
            rdoCofigDoCategorize.Visibility = Windows.Visibility.Collapsed


        End If


    End Sub
    ''' <summary>
    ''' Loads the suffix position from DrawingSuffixType (0 or 1) and the part-number source from
    ''' DrawingPartNumberOption (0, 1 or 2 pick the FromID, FromFN or FromPrompt radio). The suffix
    ''' radio handlers store DrawingSuffixType without an ILoaded test, writing back the same value.
    ''' </summary>
    Private Sub UpdateDrawingRadio()

        Select Case MyFormat.DrawingSuffixType
            Case 0
                radioDrawingAddSuffixToFirst.IsChecked = True
            Case 1
                radioDrawingAddSuffixToSecond.IsChecked = True
        End Select

        Select Case MyFormat.DrawingPartNumberOption

            Case 0
                radioDrawingPnFromID.IsChecked = True
            Case 1
                radioDrawingPnFromFN.IsChecked = True
            Case 2
                radioDrawingPnFromPrompt.IsChecked = True

        End Select

    End Sub

    ''' <summary>
    ''' RenameType 0 checks the prompt radio, disables the three automatic choices and clears the
    ''' update-all-config-IDs box; RenameType 1 enables the automatic choices. Any other value
    ''' leaves these radios untouched.
    ''' </summary>
    Private Sub UpdateRenameRadios()

        Select Case MyFormat.RenameType

            Case 0
                radioRenamePromptUser.IsChecked = True

                radioRenameFileOnly.IsEnabled = False
                radioRenameFileAndConfig.IsEnabled = False
                radioRenameConfigOnly.IsEnabled = False

                checkRenameUpdateAllConfigIds.IsChecked = False
                checkRenameUpdateAllConfigIds.IsEnabled = False
            Case 1
                radioRenameAutoMatic.IsChecked = True

                radioRenameFileOnly.IsEnabled = True
                radioRenameFileAndConfig.IsEnabled = True
                radioRenameConfigOnly.IsEnabled = True


        End Select

        ' Runs after the RenameType block, so its settings for checkRenameUpdateAllConfigIds take
        ' precedence. With AutomaticRenameType 0 the box is enabled and checked from
        ' RenameReplaceIdAllConfigs even when RenameType is 0. Checking radioRenameFileOnly also
        ' runs its unguarded handler, which stores 0 and enables the box again.
        Select Case MyFormat.AutomaticRenameType

            Case 0
                radioRenameFileOnly.IsChecked = True

                checkRenameUpdateAllConfigIds.IsEnabled = True
                If MyFormat.RenameReplaceIdAllConfigs = True Then
                    checkRenameUpdateAllConfigIds.IsChecked = True
                Else
                    checkRenameUpdateAllConfigIds.IsChecked = False
                End If
            Case 1
                radioRenameFileAndConfig.IsChecked = True
                checkRenameUpdateAllConfigIds.IsChecked = False
                checkRenameUpdateAllConfigIds.IsEnabled = False
            Case 2
                radioRenameConfigOnly.IsChecked = True
                checkRenameUpdateAllConfigIds.IsChecked = False
                checkRenameUpdateAllConfigIds.IsEnabled = False
        End Select

    End Sub

    ''' <summary>
    ''' Same two-level pattern for Save As. ConfigSaveAsType 0 disables the two automatic choices
    ''' and 1 enables them, then AutomaticConfigSaveAsType picks which of them is checked. The
    ''' Checked handlers of these four radios have no ILoaded test and store the same codes back.
    ''' </summary>
    Private Sub UpdateSaveAsRadios()

        Select Case MyFormat.ConfigSaveAsType

            Case 0
                radioSaveAsPromptUser.IsChecked = True

                radioSaveAsUpdateActiveConfig.IsEnabled = False
                radioSaveAsDontUpdateConfig.IsEnabled = False


            Case 1
                radioSaveAsAutoMatic.IsChecked = True
                radioSaveAsUpdateActiveConfig.IsEnabled = True
                radioSaveAsDontUpdateConfig.IsEnabled = True

        End Select

        Select Case MyFormat.AutomaticConfigSaveAsType
            Case 0
                radioSaveAsUpdateActiveConfig.IsChecked = True

            Case 1
                radioSaveAsDontUpdateConfig.IsChecked = True

        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds EcFormats from the five boxes in the fixed order ECN, ECO, ECR, EON, ERN, all in
    ''' upper case. Entries that UpdateEcUi ignored are dropped and case is normalised, so
    ''' {"eco","XYZ"} becomes {"ECO"} once any EC box is toggled.
    ''' </summary>
    Private Sub UpdateFormatEcs()
        MyFormat.EcFormats.Clear()
        If Me.checkECN.IsChecked Then MyFormat.EcFormats.Add("ECN")
        If Me.checkECO.IsChecked Then MyFormat.EcFormats.Add("ECO")
        If Me.checkECR.IsChecked Then MyFormat.EcFormats.Add("ECR")
        If Me.checkEON.IsChecked Then MyFormat.EcFormats.Add("EON")
        If Me.checkERN.IsChecked Then MyFormat.EcFormats.Add("ERN")
    End Sub

    ''' <summary>
    ''' Runs on every Loaded event, which WPF raises again each time the control is reattached to
    ''' the visual tree. The ILoaded guard limits UpdateAllUi and the handler hook-up to one pass.
    ''' Category tree enablement and tab visibility are refreshed on every load.
    ''' </summary>
    Private Sub FormatProperties_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.Write("FormatProperties(" & MyFormat.Description & ").Loaded")
        If ILoaded = False Then

            Log.Write("FormatProperties(" & MyFormat.Description & ").Loaded: Updating All UI...")

            UpdateAllUi()

            Dim objComboBoxTextBox As System.Windows.Controls.TextBox
            Try

                ' Looks up the editable text box inside the combo's template by its standard part
                ' name; the template has been applied by the time Loaded fires. That box's
                ' LostKeyboardFocus is routed to comboFolderFormat_TexChanged, which validates the
                ' folder format when the user leaves the field.
                objComboBoxTextBox = comboFolderFormat.Template.FindName("PART_EditableTextBox", comboFolderFormat)
            Catch ex As Exception
                objComboBoxTextBox = Nothing
                Log.Write("ERROR: Unable to get comboFolderFormat's text box")
                Log.Write("Microsoft Returns: " & ex.Message)
            End Try

            If Not IsNothing(objComboBoxTextBox) Then
                ' Now that we have a reference to the editable textbox, you can
                ' register for its events, such as LostKeyboardFocus.
                AddHandler objComboBoxTextBox.LostKeyboardFocus, AddressOf comboFolderFormat_TexChanged
            End If
            ' Set only after UpdateAllUi and the hook-up, which is what lets the guarded handlers
            ' skip the population pass.
            ILoaded = True
            MyFormat.ILoaded = True
        End If
        ' The category tree is usable only while the use-categories box is checked.
        If Me.checkUseCategories.IsChecked Then
            Me.CatTree.IsEnabled = True
        Else
            Me.CatTree.IsEnabled = False
        End If
        ResetTabVisibility()
    End Sub

    ''' <summary>
    ''' The match-type radio handlers have no ILoaded test, so they also fire during
    ''' UpdateMatchFolder and store the same code. They set only MatchFolderType and the config row;
    ''' folder input enabling stays as UpdateMatchFolder left it.
    ''' </summary>
    Private Sub rdoFileCountInFolder_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoFileCountInFolder.Checked
        MyFormat.MatchFolderType = 0

        HideConfigOpt()
    End Sub

    Private Sub rdoFileCountAndMatchNumber_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoFileCountAndMatchNumber.Checked
        MyFormat.MatchFolderType = 5
        HideConfigOpt()
    End Sub

    Private Sub rdoMatchAutoNumber_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoMatchAutoNumber.Checked
        MyFormat.MatchFolderType = 1
        HideConfigOpt()
    End Sub

    ''' <summary>
    ''' Types 2, 3 and 4 also reselect the number-change combo from NumberChangeAllowed, without
    ''' changing whether it is enabled.
    ''' </summary>
    Private Sub rdoMatchProjectTree_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoMatchProjectTree.Checked
        MyFormat.MatchFolderType = 2
        comboAllowNumChange.SelectedIndex = MyFormat.NumberChangeAllowed
        HideConfigOpt()
    End Sub

    Private Sub rdoUseCategoryPath_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoUseCategoryPath.Checked
        MyFormat.MatchFolderType = 3
        comboAllowNumChange.SelectedIndex = MyFormat.NumberChangeAllowed
        HideConfigOpt()
    End Sub

    Private Sub rdoPromptUserForPath_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoPromptUserForPath.Checked
        MyFormat.MatchFolderType = 4
        comboAllowNumChange.SelectedIndex = MyFormat.NumberChangeAllowed
        ShowConfigOpt()
    End Sub

    ''' <summary>
    ''' Copies the selected index into NumberChangeAllowed with no ILoaded test, so selections made
    ''' in code by UpdateNumberChangeCombo and UpdateAllUi are stored too. A cleared selection is
    ''' stored as -1.
    ''' </summary>
    Private Sub comboAllowNumChange_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboAllowNumChange.SelectionChanged
        If IsNothing(comboAllowNumChange.SelectedIndex) = False Then
            MyFormat.NumberChangeAllowed = comboAllowNumChange.SelectedIndex
        End If
    End Sub

    ''' <summary>
    ''' Stores ConfigurationType 1 only after load; UpdateConfigOptions checks this radio earlier
    ''' without effect on MyFormat.
    ''' </summary>
    Private Sub rdoConfigUniqueId_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoConfigUniqueId.Checked
        If ILoaded = True Then
            MyFormat.ConfigurationType = 1
            EnableConfigNameOptions()
        End If
    End Sub

    Private Sub rdoConfigSameId_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoConfigSameId.Checked
        If ILoaded = True Then
            MyFormat.ConfigurationType = 0
            EnableConfigNameOptions()
        End If
    End Sub

    ''' <summary>
    ''' Stores ConfigNameType 1 after load; rdoCofigDoRename_Checked stores 0.
    ''' </summary>
    Private Sub rdoCofigDoNotRename_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoCofigDoNotRename.Checked
        If ILoaded = True Then
            MyFormat.ConfigNameType = 1
        End If
    End Sub

    ''' <summary>
    ''' DrawingSuffixType is stored even before load, since UpdateDrawingRadio and
    ''' LoadRadiosFromOpts check these radios. The example names are redrawn here only after load
    ''' because UpdateAllUi calls ResetDrawingNameExamples itself at the end.
    ''' </summary>
    Private Sub radioDrawingAddSuffixToFirst_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioDrawingAddSuffixToFirst.Checked
        MyFormat.DrawingSuffixType = 0
        If ILoaded = True Then
            ResetDrawingNameExamples()
        End If
    End Sub

    Private Sub radioDrawingAddSuffixToSecond_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioDrawingAddSuffixToSecond.Checked
        MyFormat.DrawingSuffixType = 1
        If ILoaded = True Then
            ResetDrawingNameExamples()
        End If
    End Sub

    ''' <summary>
    ''' Each EC box's Checked and Unchecked events rebuild the whole list rather than adding or
    ''' removing one entry, so after load the list mirrors all five boxes.
    ''' </summary>
    Private Sub CheckECN_Checked(sender As Object, e As RoutedEventArgs) Handles checkECN.Checked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckECN_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkECN.Unchecked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckECO_Checked(sender As Object, e As RoutedEventArgs) Handles checkECO.Checked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckECO_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkECO.Unchecked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckECR_Checked(sender As Object, e As RoutedEventArgs) Handles checkECR.Checked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckECR_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkECR.Unchecked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckEON_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkEON.Unchecked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckEON_Checked(sender As Object, e As RoutedEventArgs) Handles checkEON.Checked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckERN_Checked(sender As Object, e As RoutedEventArgs) Handles checkERN.Checked
        If ILoaded Then
            UpdateFormatEcs()
        End If
    End Sub

    Private Sub CheckERN_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkERN.Unchecked

        If ILoaded Then
            UpdateFormatEcs()
        End If

    End Sub

    ''' <summary>
    ''' These handlers have no ILoaded test and store the same RenameType when UpdateRenameRadios
    ''' checks them during load. They do not enable or disable the automatic sub-choices; only
    ''' UpdateRenameRadios does that.
    ''' </summary>
    Private Sub radioRenamePromptUser_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioRenamePromptUser.Checked
        MyFormat.RenameType = 0
    End Sub

    Private Sub radioRenameAutoMatic_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioRenameAutoMatic.Checked
        MyFormat.RenameType = 1
    End Sub

    ''' <summary>
    ''' Choosing file-only rename re-enables the update-all-config-IDs box, and
    ''' radioRenameFileOnly_Unchecked clears and disables it when another choice is taken.
    ''' </summary>
    Private Sub radioRenameFileOnly_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioRenameFileOnly.Checked
        MyFormat.AutomaticRenameType = 0
        checkRenameUpdateAllConfigIds.IsEnabled = True
    End Sub

    Private Sub radioRenameFileAndConfig_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioRenameFileAndConfig.Checked
        MyFormat.AutomaticRenameType = 1
    End Sub

    Private Sub radioRenameConfigOnly_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioRenameConfigOnly.Checked
        MyFormat.AutomaticRenameType = 2
    End Sub

    ''' <summary>
    ''' Save As radios store their codes directly, with no ILoaded test.
    ''' </summary>
    Private Sub radioSaveAsPromptUser_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioSaveAsPromptUser.Checked
        MyFormat.ConfigSaveAsType = 0
    End Sub

    Private Sub radioSaveAsAutoMatic_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioSaveAsAutoMatic.Checked
        MyFormat.ConfigSaveAsType = 1
    End Sub

    Private Sub radioSaveAsUpdateActiveConfig_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioSaveAsUpdateActiveConfig.Checked
        MyFormat.AutomaticConfigSaveAsType = 0
    End Sub

    Private Sub radioSaveAsDontUpdateConfig_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioSaveAsDontUpdateConfig.Checked
        MyFormat.AutomaticConfigSaveAsType = 1
    End Sub

    ''' <summary>
    ''' Opens the folder picker at the current base path. An empty result is treated as cancel and
    ''' changes nothing. Otherwise a trailing backslash is added if it is missing, so "D:\Data" is
    ''' stored as "D:\Data\".
    ''' </summary>
    Private Sub btnSelectFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectFolder.Click
        Dim myPn As String = MyMwPdmApi.SelectAFolder(MyFormat.BasePath, "Select the base path")
        If myPn <> "" Then
            If Microsoft.VisualBasic.Right(myPn, 1) <> "\" Then myPn = myPn & "\"
            MyFormat.BasePath = myPn
        End If
    End Sub

    ''' <summary>
    ''' The Boolean from SaveProperties gates what follows. Only on success is HasChanged cleared
    ''' and the owning options window asked to run CheckSaveAll, so a failed save leaves HasChanged
    ''' as it was. MyFormat.MyLabel must be set, because it is dereferenced before the Nothing test
    ''' on its parent window.
    ''' </summary>
    Private Sub btnApply_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnApply.Click

        If MyFormat.SaveProperties Then
            MyFormat.HasChanged = False
            If Not IsNothing(Me.MyFormat.MyLabel.ParentOptionWindow) Then
                Me.MyFormat.MyLabel.ParentOptionWindow.CheckSaveAll()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Shows how a configuration name is formed from the current prefix and suffix text. Prefix "-"
    ''' and suffix "_A" give "PartNumber-ConfigName_A", and empty boxes give "PartNumberConfigName".
    ''' </summary>
    Private Sub UpdateConfigPreviewLabel()

        Dim strPreUsed As String = txtConfigPrefix.Text
        Dim strSufUsed As String = txtConfigSuffix.Text
        lblConfigExample.Text = "PartNumber" & strPreUsed & "ConfigName" & strSufUsed

    End Sub

    ''' <summary>
    ''' Calls MyFormat.SetProperties, then copies MyFormat's values back into the text boxes. Those
    ''' assignments raise the guarded TextChanged handlers, which recompute NumberOk, FormatOk,
    ''' RootFolderOk, FolderNumberOk, FolderLimitOk and OutputRevOk. FolderFormatOk is reset by hand
    ''' because only TextInput and lost-focus handlers set it, and writing Text in code raises
    ''' neither.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        CancelClicked = True
        MyFormat.SetProperties()
        ReloadTextBoxes()

        CancelClicked = False
        ' HasChanged is cleared only after the reload and its handlers have run.
        MyFormat.HasChanged = False

        If Not IsNothing(Me.MyFormat.MyLabel.ParentOptionWindow) Then
            Me.MyFormat.MyLabel.ParentOptionWindow.LoadLinkedCategories(MyFormat)
            Me.MyFormat.MyLabel.ParentOptionWindow.CheckSaveAll()
        End If

        FolderFormatOk = True

    End Sub

    ''' <summary>
    ''' Refills the text boxes in this order on purpose. The format box comes before
    ''' comboFolderFormat.Text, so the list rebuild started by txtAutoNumberFormat_TextChanged is
    ''' done before the stored folder format is written.
    ''' </summary>
    Private Sub ReloadTextBoxes()
        Me.txtAutoNumber.Text = CStr(MyFormat.NumberVal)
        Me.txtAutoNumberFormat.Text = MyFormat.NumberFormat
        Me.txtFolderPath.Text = MyFormat.BasePath
        Me.txtFolderNumber.Text = MyFormat.FolderNumber
        Me.txtFolderLimit.Text = MyFormat.MaxFileCount
        Me.txtOutputRev.Text = MyFormat.RevToOutput
        Me.comboFolderFormat.Text = MyFormat.FolderNumberFormat
    End Sub

    ''' <summary>
    ''' Recursively unchecks a tree item and all its descendants. Every header must be a CheckBox
    ''' and every child a TreeViewItem, or the casts throw.
    ''' </summary>
    Private Sub ClearTreeBranch(ByVal tItem As System.Windows.Controls.TreeViewItem)
        ' Clear the checkbox for this branch.
        CType(tItem.Header, System.Windows.Controls.CheckBox).IsChecked = False

        ' Clear the checkboxes for all of the branch's children.
        For Each ChildItem As System.Windows.Controls.TreeViewItem In tItem.Items
            ClearTreeBranch(ChildItem)
        Next
    End Sub
    ''' <summary>
    ''' Hides the owning Options window's main grid and shows its grid for confirming a walk of the
    ''' category tree.
    ''' </summary>
    Private Sub btnExpandCategories_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExpandCategories.Click
        MyParentWindow.HideMainGrid()
        MyParentWindow.ShowConfirmWalkTreeGrid()
    End Sub

    Private Property CancelClicked() As Boolean = False

    ''' <summary>
    ''' Only a folder that is missing needs a valid name. An existing folder is accepted; a missing
    ''' one is accepted if Application.IsValidFolderName passes, otherwise RootFolderOk goes False
    ''' and the border turns red.
    ''' </summary>
    Private Sub txtFolderPath_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtFolderPath.TextChanged
        If ILoaded Then

            If My.Computer.FileSystem.DirectoryExists(txtFolderPath.Text) = False Then
                If Application.IsValidFolderName(txtFolderPath.Text) Then
                    txtFolderPath.BorderBrush = Nothing
                    RootFolderOk = True
                Else
                    txtFolderPath.BorderBrush = Brushes.Red
                    RootFolderOk = False
                End If
            Else
                txtFolderPath.BorderBrush = Nothing
                RootFolderOk = True
            End If
            PossiblyEnableApplyButton()
        End If
    End Sub

    ''' <summary>
    ''' The suffix controls are locked only when drawings prompt for a format and do not follow the
    ''' component. PromptUserForDrawingFormat True with DrawingFollowsComponent False disables them,
    ''' and every other combination enables them.
    ''' </summary>
    Sub UpdateDrawingOptionsEnabled()

        If MyFormat.PromptUserForDrawingFormat = True Then

            If MyFormat.DrawingFollowsComponent Then
                txtDrawingSuffixSeparator.IsEnabled = True
                radioDrawingAddSuffixToFirst.IsEnabled = True
                radioDrawingAddSuffixToSecond.IsEnabled = True
            Else
                txtDrawingSuffixSeparator.IsEnabled = False
                radioDrawingAddSuffixToFirst.IsEnabled = False
                radioDrawingAddSuffixToSecond.IsEnabled = False
            End If

        Else
            txtDrawingSuffixSeparator.IsEnabled = True
            radioDrawingAddSuffixToFirst.IsEnabled = True
            radioDrawingAddSuffixToSecond.IsEnabled = True

        End If

    End Sub


    ''' <summary>
    ''' After load, maps index 0–6 to 4–10 digits (index 2 gives 6). An index of -1 from a cleared
    ''' selection is ignored.
    ''' </summary>
    Private Sub comboFolderNumberDigits_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboFolderNumberDigits.SelectionChanged
        If Me.ILoaded Then
            If comboFolderNumberDigits.SelectedIndex >= 0 Then

                Select Case CInt(comboFolderNumberDigits.SelectedIndex)

                    Case 0
                        MyFormat.FolderNumberDigits = 4
                    Case 1
                        MyFormat.FolderNumberDigits = 5
                    Case 2
                        MyFormat.FolderNumberDigits = 6
                    Case 3
                        MyFormat.FolderNumberDigits = 7
                    Case 4
                        MyFormat.FolderNumberDigits = 8
                    Case 5
                        MyFormat.FolderNumberDigits = 9
                    Case 6
                        MyFormat.FolderNumberDigits = 10
                End Select

            End If
        End If

    End Sub

    ''' <summary>
    ''' Both number-assignment radios swap the normal and across-CAD grids, store
    ''' NumberAssignmentType 0 or 1, and recompute tab visibility. Before load, UpdateAllUi does the
    ''' swap itself.
    ''' </summary>
    Private Sub rdoNormal_Checked(sender As Object, e As RoutedEventArgs) Handles rdoNormal.Checked
        If ILoaded = True Then
            gridNormalAutoNumber.IsEnabled = True
            gridNormalAutoNumber.Visibility = Windows.Visibility.Visible
            gridAcrossCad.IsEnabled = False
            gridAcrossCad.Visibility = Windows.Visibility.Collapsed
            MyFormat.NumberAssignmentType = 0
            ResetTabVisibility()
        End If
    End Sub

    Private Sub rdoAcrossCad_Checked(sender As Object, e As RoutedEventArgs) Handles rdoAcrossCad.Checked
        If ILoaded = True Then
            gridNormalAutoNumber.IsEnabled = False
            gridNormalAutoNumber.Visibility = Windows.Visibility.Collapsed
            gridAcrossCad.IsEnabled = True
            gridAcrossCad.Visibility = Windows.Visibility.Visible
            MyFormat.NumberAssignmentType = 1
            ResetTabVisibility()
        End If
    End Sub

    ''' <summary>
    ''' In across-CAD mode it selects tab 0 and collapses the categories, configurations, drawings
    ''' and rename tabs, the hide-folder box and the output revision. Otherwise those are shown and
    ''' then hidden one by one according to options. Any tab about to be hidden while it is selected
    ''' first hands the selection to tab 0, so no collapsed tab is left as the selected one.
    ''' </summary>
    Private Sub ResetTabVisibility()
        If rdoAcrossCad.IsChecked Then

            tabMainControl.SelectedIndex = 0 ' show auto number tab
            tabCategories.Visibility = Windows.Visibility.Collapsed
            tabConfigurations.Visibility = Visibility.Collapsed
            tabDrawings.Visibility = Windows.Visibility.Collapsed
            tabRename.Visibility = Visibility.Collapsed
            checkHideFolderFromUserSelection.Visibility = Windows.Visibility.Collapsed
            stackOutputRev.Visibility = Windows.Visibility.Collapsed

        Else

            tabCategories.Visibility = Windows.Visibility.Visible
            checkHideFolderFromUserSelection.Visibility = Windows.Visibility.Visible
            stackOutputRev.Visibility = Windows.Visibility.Visible

            tabConfigurations.Visibility = Windows.Visibility.Visible
            tabRename.Visibility = Visibility.Visible
            gridRenameConfigs.Visibility = Windows.Visibility.Visible

            ' Both options are read as strings each time the tabs are recomputed. Any value other
            ' than exactly "1", empty included, counts as off.
            Dim SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS As String = MyMwPdmApi.GetOption("SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS")
            Dim USE_DATAENTR_LST_ON_RENAME As String = MyMwPdmApi.GetOption("USE_DATAENTR_LST_ON_RENAME")

            ' With configurations not saved as distinct records, both the configurations tab and
            ' the config part of the rename tab are hidden and disabled.
            If SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS <> "1" Then

                'go back to the auto number tab if configurations is being displayed
                If tabConfigurations.IsSelected Then tabMainControl.SelectedIndex = 0 ' show auto number tab

                tabConfigurations.IsEnabled = False
                tabConfigurations.Visibility = Windows.Visibility.Collapsed
                gridRenameConfigs.IsEnabled = False
                gridRenameConfigs.Visibility = Windows.Visibility.Collapsed
            End If


            If USE_DATAENTR_LST_ON_RENAME <> "1" Then

                'go back to the auto number tab if renaming  is being displayed
                If tabRename.IsSelected Then tabMainControl.SelectedIndex = 0 ' show auto number tab

                tabRename.IsEnabled = False
                tabRename.Visibility = Windows.Visibility.Collapsed
            End If

            ' The drawings tab depends on a global option rather than on this format.
            If Application.MyGlobalOpts.AlwaysShowFormatsWhenSavingADrawing Then
                tabDrawings.IsEnabled = True
                tabDrawings.Visibility = Windows.Visibility.Visible
            Else

                'go back to the auto number tab if drawings is being displayed
                If tabDrawings.IsSelected Then tabMainControl.SelectedIndex = 0 ' show auto number tab

                tabDrawings.IsEnabled = False
                tabDrawings.Visibility = Windows.Visibility.Collapsed
            End If

        End If


    End Sub

    ''' <summary>
    ''' Leaving file-only rename unchecks and disables the update-all-config-IDs box, even during
    ''' load, since this handler has no ILoaded test.
    ''' </summary>
    Private Sub radioRenameFileOnly_Unchecked(sender As Object, e As RoutedEventArgs) Handles radioRenameFileOnly.Unchecked
        checkRenameUpdateAllConfigIds.IsChecked = False
        checkRenameUpdateAllConfigIds.IsEnabled = False
    End Sub

    ''' <summary>
    ''' The prefix and suffix boxes refresh the preview only after load; UpdateAllUi builds it once
    ''' itself.
    ''' </summary>
    Private Sub txtConfigPrefix_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtConfigPrefix.TextChanged
        If ILoaded = True Then
            UpdateConfigPreviewLabel()
        End If
    End Sub

    Private Sub txtConfigSuffix_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtConfigSuffix.TextChanged
        If ILoaded = True Then
            UpdateConfigPreviewLabel()
        End If
    End Sub

    ''' <summary>
    ''' Selects the part-number radios from DrawingFollowsComponent and the suffix radio from
    ''' DrawingSuffixType, where any non-zero value selects the second-drawing option.
    ''' </summary>
    Private Sub LoadRadiosFromOpts()

        If MyFormat.DrawingFollowsComponent Then
            radioDrawingGetsComponentPartNumber.IsChecked = True
        Else
            radioDrawingGetsNewPartNumber.IsChecked = True
        End If

        If MyFormat.DrawingSuffixType = 0 Then
            radioDrawingAddSuffixToFirst.IsChecked = True
        Else
            radioDrawingAddSuffixToSecond.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' The grid of options for drawings that follow their component is usable only when
    ''' DrawingFollowsComponent is True.
    ''' </summary>
    Private Sub ResetDrawingGridDisabledEnabled()
        If MyFormat.DrawingFollowsComponent Then
            gridDrawingWithComponent.IsEnabled = True
        Else
            gridDrawingWithComponent.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' After load, the value is stored first and then the grid and examples are refreshed, because
    ''' both helpers read the value just stored.
    ''' </summary>
    Private Sub radioDrawingGetsNewPartNumber_Checked(sender As Object,
                                                      ByVal e As System.Windows.RoutedEventArgs) _
    Handles radioDrawingGetsNewPartNumber.Checked
        If ILoaded Then
            MyFormat.DrawingFollowsComponent = False
            ResetDrawingGridDisabledEnabled()
            ResetDrawingNameExamples()
        End If
    End Sub

    ''' <summary>
    ''' Builds example drawing file names from MyFormat.GetPartNumber,
    ''' MyFormat.DrawingSuffixSeparator and Application.DrawingExt. Following the component with
    ''' part number P100 and separator "-", suffix type 0 shows P100-01 and P100-02, and type 1
    ''' shows P100 and P100-01, each plus the extension. Not following shows a single P100 plus the
    ''' extension and collapses the second-drawing labels.
    ''' </summary>
    Sub ResetDrawingNameExamples()
        Dim strPn As String = MyFormat.GetPartNumber

        If MyFormat.DrawingFollowsComponent Then
            lblExampleFirstDraw.Visibility = Windows.Visibility.Visible
            lblExampleSecondDraw.Visibility = Windows.Visibility.Visible
            lblSecondDraw.Visibility = Windows.Visibility.Visible
            lblExampleDraw.Visibility = Windows.Visibility.Collapsed
            If MyFormat.DrawingSuffixType = 0 Then
                lblFirstDraw.Text = strPn & MyFormat.DrawingSuffixSeparator & "01" & Application.DrawingExt
                lblSecondDraw.Text = strPn & MyFormat.DrawingSuffixSeparator & "02" & Application.DrawingExt
            Else
                lblFirstDraw.Text = strPn & Application.DrawingExt
                lblSecondDraw.Text = strPn & MyFormat.DrawingSuffixSeparator & "01" & Application.DrawingExt
            End If
        Else
            lblExampleFirstDraw.Visibility = Windows.Visibility.Collapsed
            lblExampleSecondDraw.Visibility = Windows.Visibility.Collapsed
            lblSecondDraw.Visibility = Windows.Visibility.Collapsed
            lblExampleDraw.Visibility = Windows.Visibility.Visible
            lblFirstDraw.Text = strPn & Application.DrawingExt
        End If

    End Sub

    Private Sub radioDrawingGetsComponentPartNumber_Checked(sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles radioDrawingGetsComponentPartNumber.Checked
        If ILoaded Then
            MyFormat.DrawingFollowsComponent = True
            ResetDrawingGridDisabledEnabled()
            ResetDrawingNameExamples()
        End If
    End Sub

    Private Sub txtDrawingSuffixSeparator_TextChanged(sender As Object, e As TextChangedEventArgs) _
    Handles txtDrawingSuffixSeparator.TextChanged
        ' Redraws the examples after load. ResetDrawingNameExamples reads
        ' MyFormat.DrawingSuffixSeparator, not this box's text.
        If ILoaded Then
            ResetDrawingNameExamples()
        End If
    End Sub

    ''' <summary>
    ''' Normalises the box to the digits IsPositiveInteger extracts, so " 12a3 " becomes "123".
    ''' Writing Text raises this handler again with the normalised string, which maps to itself, so
    ''' nothing further changes. Input with no digits keeps its text, sets NumberOk False and turns
    ''' the border red.
    ''' </summary>
    Private Sub txtAutoNumber_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtAutoNumber.TextChanged
        If Me.ILoaded Then
            Dim strVal As String = ""
            If IsPositiveInteger(Me.txtAutoNumber, strVal) Then
                txtAutoNumber.Text = strVal
                NumberOk = True
                txtAutoNumber.BorderBrush = Nothing
            Else
                NumberOk = False
                txtAutoNumber.BorderBrush = Brushes.Red

            End If
            PossiblyEnableApplyButton()
        End If
    End Sub

    ''' <summary>
    ''' Keeps only the characters 0–9 in their order, so "A-12 3" gives "123". Input with no digits
    ''' gives an empty string, which IsPositiveInteger treats as failure.
    ''' </summary>
    Private Function GetOnlyDigits(strIn As String) As String
        Log.Write(Now.ToString & " GetOnlyDigits(" & strIn & ")")
        Dim OutPut As String = ""
        Dim intCount As Integer
        For intCount = 0 To strIn.Length - 1
            Dim S As String = strIn.Substring(intCount, 1)
            Select Case S
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    If OutPut = "" Then
                        OutPut = S
                    Else
                        OutPut = OutPut & S
                    End If
            End Select
        Next
        Log.Write(Now.ToString & " END GetOnlyDigits(" & strIn & "): " & OutPut)
        Return OutPut
    End Function

    ''' <summary>
    ''' After load, leaving the format box with disallowed characters fades the main grid and lists
    ''' every offending field in the wrong-characters overlay. FormatOk itself is set by the
    ''' TextChanged handler, not here.
    ''' </summary>
    Private Sub txtAutoNumberFormat_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtAutoNumberFormat.LostFocus
        If ILoaded Then
            If Application.HasNotAllowedCharacters(txtAutoNumberFormat.Text, "*,""") Then

                Dim woOpts As List(Of String) = OptsWithWrongChars()
                FadeMainGrid()
                ShowWrongCharsGrid(woOpts)
            End If
        End If
    End Sub

    Private Sub comboFolderFormat_TextInput(sender As Object, e As Input.TextCompositionEventArgs) _
    Handles comboFolderFormat.TextInput
        ' Sets FolderFormatOk from the combo's text as the user types. Changes to the text made in
        ' code do not raise TextInput.
        If ILoaded Then
            If Application.HasNotAllowedCharacters(comboFolderFormat.Text, "*,""") Then
                FolderFormatOk = False
                comboFolderFormat.BorderBrush = Brushes.Red
            Else
                FolderFormatOk = True
                comboFolderFormat.BorderBrush = Nothing
            End If

            PossiblyEnableApplyButton()
        End If
    End Sub

    ''' <summary>
    ''' Disables the whole main grid and halves its opacity while an overlay is showing;
    ''' ShowMainGrid reverses both.
    ''' </summary>
    Private Sub FadeMainGrid()
        gridMain.IsEnabled = False
        gridMain.Opacity = 0.5
    End Sub

    Private Sub ShowMainGrid()
        gridMain.IsEnabled = True
        gridMain.Opacity = 1
    End Sub

    ''' <summary>
    ''' Adds one TextBlock per field name and shows the overlay. Its OK button becomes both the
    ''' default and the cancel button, so Enter or Esc dismisses it. HideWrongCharsGrid removes both
    ''' roles so a hidden button does not keep taking those keys.
    ''' </summary>
    Private Sub ShowWrongCharsGrid(optList As List(Of String))

        stackWrongChars.Children.Clear()

        For Each itm As String In optList
            Dim t As New TextBlock
            t.Text = itm
            stackWrongChars.Children.Add(t)
        Next
        gridWrongChars.IsEnabled = True
        gridWrongChars.Visibility = Windows.Visibility.Visible

        btnOkWrongChars.IsDefault = True
        btnOkWrongChars.IsCancel = True

    End Sub

    Private Sub HideWrongCharsGrid()

        gridWrongChars.IsEnabled = False
        gridWrongChars.Visibility = Windows.Visibility.Collapsed

        btnOkWrongChars.IsDefault = False
        btnOkWrongChars.IsCancel = False


    End Sub

    ''' <summary>
    ''' Method that gathers all the controls that have a caller defined  format that doesn't allow  
    ''' wrong characters.
    ''' </summary>
    ''' <returns></returns>
    Friend Function OptsWithWrongChars() As List(Of String)
        ' The folder path is tested with a different character-set argument than the two format
        ' fields. Each field is checked on its own, so the list holds zero to three names.
        Dim theList As New List(Of String)
        If Application.HasNotAllowedCharacters(txtAutoNumberFormat.Text, "*,""") Then
            theList.Add("AutoNumber Format")
        End If
        If Application.HasNotAllowedCharacters(txtFolderPath.Text, "\,:") Then
            theList.Add("Folder Path")
        End If
        If Application.HasNotAllowedCharacters(comboFolderFormat.Text, "*,""") Then
            theList.Add("Folder Format")
        End If
        Return theList
    End Function

    Private Sub txtFolderPath_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtFolderPath.LostFocus
        ' Checks run only for a folder that does not exist. Disallowed characters take priority
        ' and show the wrong-characters overlay listing all offending fields; otherwise an invalid
        ' name shows the message overlay. Both fade the main grid until their OK button is
        ' clicked.
        If ILoaded Then
            Dim hasWrongCharacter As Boolean = False 'used to display the chars not allowed grid
            If GARVAREN.Common.Files.FolderExists(txtFolderPath.Text) = False Then
                If Application.HasNotAllowedCharacters(txtFolderPath.Text, "\,:") Then
                    hasWrongCharacter = True
                ElseIf Application.IsValidFolderName(txtFolderPath.Text) = False Then
                    FadeMainGrid()
                    ShowCustomMessage("INVALID FOLDER PATH",
                                      "Attention: The folder path is not a valid folder name.  Please resolve before continuing")
                End If
            End If
            If hasWrongCharacter Then
                Dim woOpts As List(Of String) = OptsWithWrongChars()
                FadeMainGrid()
                ShowWrongCharsGrid(woOpts)
            End If

        End If
    End Sub

    Private Sub comboFolderFormat_LostFocus(sender As Object, e As RoutedEventArgs) Handles comboFolderFormat.LostFocus

    End Sub

    Private Sub btnOkWrongChars_Click(sender As Object, e As RoutedEventArgs) Handles btnOkWrongChars.Click
        HideWrongCharsGrid()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' General message overlay. It fills in the title and text, shows gridMsg, and makes btnOkMsg
    ''' the default and cancel button, so Enter or Esc closes it through btnOkMsg_Click.
    ''' </summary>
    Private Sub ShowCustomMessage(title As String, msg As String)
        lblMsgTitle.Text = title
        lblMsgMsg.Text = msg

        gridMsg.IsEnabled = True
        gridMsg.Visibility = Windows.Visibility.Visible

        btnOkMsg.IsDefault = True
        btnOkMsg.IsCancel = True

    End Sub

    Private Sub HideCustomMessage()

        gridMsg.IsEnabled = False
        gridMsg.Visibility = Windows.Visibility.Collapsed

        btnOkMsg.IsDefault = False
        btnOkMsg.IsCancel = False
    End Sub

    Private Sub btnOkMsg_Click(sender As Object, e As RoutedEventArgs) Handles btnOkMsg.Click
        HideCustomMessage()
        ShowMainGrid()
    End Sub

    ''' <summary>
    ''' Friend so other code can re-evaluate the buttons. Cancel is enabled on every call, while
    ''' Apply is enabled only when MyFormat.HasChanged is True and OkToSave passes; an edited format
    ''' with a blank output revision keeps Apply disabled.
    ''' </summary>
    Friend Sub PossiblyEnableApplyButton()
        Log.Write("------Possibly Enable Apply Button--------")
        btnCancel.IsEnabled = True
        If MyFormat.HasChanged = True And OkToSave() = True Then

            btnApply.IsEnabled = True
            Log.Write("Button should be enabled")

        Else
            btnApply.IsEnabled = False
            Log.Write("Button should not be enabled")

        End If
        Log.Write("------END Possibly Enable Apply Button: " & CStr(btnApply.IsEnabled) & "--------")

    End Sub

    ''' <summary>
    ''' After load, validates the trimmed format. Empty fails, disallowed characters fail (checked
    ''' on the untrimmed text), and otherwise at least one "0", "#" or "*" must appear, so "PN-"
    ''' fails and "PN-000" passes. The folder format list is then rebuilt because its entries come
    ''' from this text.
    ''' </summary>
    Private Sub txtAutoNumberFormat_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtAutoNumberFormat.TextChanged
        If ILoaded Then

            Dim strText As String = txtAutoNumberFormat.Text.Trim

            If strText.Length = 0 Then
                FormatOk = False
                Me.txtAutoNumberFormat.BorderBrush = Brushes.Red

            ElseIf Application.HasNotAllowedCharacters(txtAutoNumberFormat.Text, "*,""") Then
                FormatOk = False
                Me.txtAutoNumberFormat.BorderBrush = Brushes.Red

            Else
                If InStr(strText, "0") > 0 Or InStr(strText, "#") > 0 Or InStr(strText, "*") > 0 Then
                    FormatOk = True
                    Me.txtAutoNumberFormat.BorderBrush = Nothing
                Else
                    FormatOk = False
                    Me.txtAutoNumberFormat.BorderBrush = Brushes.Red
                End If
            End If
            AddValsToFolderFormatComboBox()
            PossiblyEnableApplyButton()
        End If
    End Sub

    Private Sub txtFolderNumber_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtFolderNumber.TextChanged
        If ILoaded Then
            Dim strVal As String = ""
            ' Same normalise-and-validate pattern as txtAutoNumber_TextChanged, driving
            ' FolderNumberOk.
            If IsPositiveInteger(Me.txtFolderNumber, strVal) Then
                txtFolderNumber.Text = strVal
                FolderNumberOk = True
                txtFolderNumber.BorderBrush = Nothing
            Else
                FolderNumberOk = False

                txtFolderNumber.BorderBrush = Brushes.Red

            End If
            PossiblyEnableApplyButton()
        End If
    End Sub

    Private Sub txtFolderLimit_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtFolderLimit.TextChanged
        If Me.ILoaded Then
            Dim strVal As String = ""
            ' Same pattern again, driving FolderLimitOk; "0" passes as well.
            If IsPositiveInteger(Me.txtFolderLimit, strVal) Then
                txtFolderLimit.Text = strVal
                FolderLimitOk = True
                txtFolderLimit.BorderBrush = Nothing

            Else
                FolderLimitOk = False
                txtFolderLimit.BorderBrush = Brushes.Red

            End If
            PossiblyEnableApplyButton()
        End If
    End Sub

    Private Sub txtOutputRev_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtOutputRev.TextChanged

        If Me.ILoaded Then
            ' Any non-blank revision text is accepted, and whitespace alone sets OutputRevOk
            ' False.
            If txtOutputRev.Text.Trim.Length > 0 Then
                OutputRevOk = True
                txtOutputRev.BorderBrush = Nothing

            Else
                OutputRevOk = False
                txtOutputRev.BorderBrush = Brushes.Red
            End If
            PossiblyEnableApplyButton()
        End If
    End Sub

    ''' <summary>
    ''' Returns False for empty, whitespace-only or digit-free text, leaving newVal as the original
    ''' untrimmed text. On success, newVal is the digits parsed as Int64, so "007" gives "7" and "12
    ''' 34" gives "1234"; "0" is also accepted. A digit run above Int64.MaxValue also returns
    ''' False, leaving newVal as the original untrimmed text.
    ''' </summary>
    Private Function IsPositiveInteger(ByVal txtBlock As System.Windows.Controls.TextBox, ByRef newVal As String) As Boolean
        Dim strVal As String = txtBlock.Text
        Dim JunkString As String
        Dim lngVal As Int64
        Log.Write(Now.ToString & " IsPositiveInteger(" & strVal & ")")
        newVal = strVal
        strVal = strVal.Trim
        If strVal.Length = 0 Then
            Return False
        End If
        JunkString = GetOnlyDigits(strVal)
        If JunkString.Length = 0 Then
            Return False
        Else
            If Not Int64.TryParse(JunkString, lngVal) Then
                Return False
            End If
            newVal = lngVal.ToString
            Log.Write(Now.ToString & " END IsPositiveInteger(" & strVal & "): TRUE: " & newVal)
            Return True
        End If

    End Function


    Private Sub comboFolderFormat_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles comboFolderFormat.LostKeyboardFocus
    End Sub

    ''' <summary>
    ''' Despite its name, FormatProperties_Loaded wires this to the LostKeyboardFocus of the combo's
    ''' inner text box, so it validates when focus leaves the folder format text. A failure sets
    ''' FolderFormatOk False, turns the border red and opens the wrong-characters overlay.
    ''' </summary>
    Private Sub comboFolderFormat_TexChanged(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        If Me.ILoaded Then

            If Application.HasNotAllowedCharacters(comboFolderFormat.Text, "*,""") Then
                comboFolderFormat.BorderBrush = Brushes.Red
                FolderFormatOk = False
                Dim woOpts As List(Of String) = OptsWithWrongChars()
                FadeMainGrid()
                ShowWrongCharsGrid(woOpts)
            Else
                comboFolderFormat.BorderBrush = Nothing
                FolderFormatOk = True
            End If
            PossiblyEnableApplyButton()
        End If
    End Sub

    ''' <summary>
    ''' After load, checking the box enables the category tree if one was supplied and shows the
    ''' configuration-categorize group that UpdateConfigOptions hides for non-categorizing formats.
    ''' The radio already chosen in that group is left as it is.
    ''' </summary>
    Private Sub checkUseCategories_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles checkUseCategories.Checked
        If Me.ILoaded Then
            If IsNothing(Me.CatTree) = False Then Me.CatTree.IsEnabled = True
            rdoCofigDoNotCategorize.IsEnabled = True
            rdoCofigDoCategorize.IsEnabled = True
            borderConfigCategories.Visibility = Windows.Visibility.Visible
            lblConfigCategories.Visibility = Windows.Visibility.Visible
            rdoCofigDoNotCategorize.Visibility = Windows.Visibility.Visible
            rdoCofigDoCategorize.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub checkUseCategories_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles checkUseCategories.Unchecked
        If Me.ILoaded Then
            ' Unchecking reverses the Checked handler, disabling the tree and hiding the
            ' configuration-categorize group.
            If IsNothing(Me.CatTree) = False Then Me.CatTree.IsEnabled = False
            rdoCofigDoNotCategorize.IsEnabled = False
            rdoCofigDoCategorize.IsEnabled = False
            borderConfigCategories.Visibility = Windows.Visibility.Collapsed
            lblConfigCategories.Visibility = Windows.Visibility.Collapsed
            rdoCofigDoNotCategorize.Visibility = Windows.Visibility.Collapsed
            rdoCofigDoCategorize.Visibility = Windows.Visibility.Collapsed

        End If
    End Sub

    ''' <summary>
    ''' The configuration rename and categorize radios store their codes only after load; before
    ''' that, UpdateConfigOptions sets them from MyFormat.
    ''' </summary>
    Private Sub rdoCofigDoRename_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoCofigDoRename.Checked
        If Me.ILoaded Then
            Me.MyFormat.ConfigNameType = 0
        End If
    End Sub

    Private Sub rdoCofigDoCategorize_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoCofigDoCategorize.Checked
        If Me.ILoaded Then
            Me.MyFormat.DontCategorizeAlignedConfiguration = False
        End If
    End Sub

    Private Sub rdoCofigDoNotCategorize_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoCofigDoNotCategorize.Checked
        If Me.ILoaded Then
            Me.MyFormat.DontCategorizeAlignedConfiguration = True
        End If
    End Sub

    ''' <summary>
    ''' The three drawing part-number radios store DrawingPartNumberOption 0, 1 or 2, only after
    ''' load.
    ''' </summary>
    Private Sub radioDrawingPnFromID_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioDrawingPnFromID.Checked
        If Me.ILoaded Then
            MyFormat.DrawingPartNumberOption = 0
        End If
    End Sub

    Private Sub radioDrawingPnFromFN_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioDrawingPnFromFN.Checked
        If Me.ILoaded Then
            MyFormat.DrawingPartNumberOption = 1
        End If
    End Sub

    Private Sub radioDrawingPnFromPrompt_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radioDrawingPnFromPrompt.Checked
        If Me.ILoaded Then
            MyFormat.DrawingPartNumberOption = 2
        End If
    End Sub

    Private Sub checkAllowNumberChange_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles checkAllowNumberChange.Checked

    End Sub

    ''' <summary>
    ''' Stores ConfigurationType 2 after load; HideConfigOpt moves selection away from this radio
    ''' whenever its row is hidden.
    ''' </summary>
    Private Sub rdoConfigIdMatchesInitialName_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdoConfigIdMatchesInitialName.Checked
        If ILoaded = True Then
            MyFormat.ConfigurationType = 2
            DisableConfigNameOptions()
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the owning Options window, which must have been passed to the constructor.
    ''' </summary>
    Private Sub btnCollapseCategories_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCollapseCategories.Click
        MyParentWindow.CollapseCategories()
    End Sub

    ''' <summary>
    ''' Keeps the reserved range ordered. Leaving the minimum field with a minimum above the maximum
    ''' raises the maximum to match, so 500 and 200 become 500 and 500.
    ''' </summary>
    Private Sub MinNumReserved_LostFocus(sender As Object, e As RoutedEventArgs)
        If Me.ILoaded Then
            If MyFormat.MinimumNumberReserved > MyFormat.MaxmimumNumberReserved Then
                MyFormat.MaxmimumNumberReserved = MyFormat.MinimumNumberReserved
            End If
        End If
    End Sub

    ''' <summary>
    ''' The mirror rule: leaving the maximum field with a maximum below the minimum lowers the
    ''' minimum, so 500 and 200 become 200 and 200.
    ''' </summary>
    Private Sub MaxReserved_LostFocus(sender As Object, e As RoutedEventArgs)
        If Me.ILoaded Then
            If MyFormat.MinimumNumberReserved > MyFormat.MaxmimumNumberReserved Then
                MyFormat.MinimumNumberReserved = MyFormat.MaxmimumNumberReserved
            End If
        End If
    End Sub
End Class
