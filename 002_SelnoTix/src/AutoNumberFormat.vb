Imports System.ComponentModel
Imports SharedCode
''' <summary>
''' Holds the settings of one automatic numbering scheme. Most setters raise PropertyChanged only
''' when the value really changes. They mark UnsavedChanges only while Loaded is True, so values
''' assigned while the object is being filled do not count as user edits.
''' </summary>
Friend Class AutoNumberFormat
    Implements ITopLevelObject, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed here is what bound screens match against, so it has to be the property name.
    ''' </summary>
    Public Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

#Region " Properties"
    Private Property _id As Int64 = 0
    ''' <summary>
    ''' database uid
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Id() As Int64 Implements ITopLevelObject.ID
        Get
            Return _id
        End Get
        Set(ByVal value As Int64)
            ' No equality check and no unsaved tracking: every assignment raises PropertyChanged.
            _id = value
            OnPropertyChanged("Id")
        End Set
    End Property
    ''' <summary>
    ''' the type used to to get the starting
    ''' value of the nubmer
    ''' </summary>
    ''' <remarks></remarks>
    Friend Loaded As Boolean = False
    Private Property _numberAssignmentType As Integer = 0
    Public Property NumberAssignmentType() As Integer
        Get
            Return _numberAssignmentType
        End Get
        Set(ByVal value As Integer)
            If value <> _numberAssignmentType Then
                _numberAssignmentType = value
                OnPropertyChanged("NumberAssignmentType")
                If Loaded = True Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Name, Image, IsFormat, IsBinder, BinderName, EcFormats and IsSelected raise on every
    ''' assignment and never mark unsaved changes.
    ''' </summary>
    Private Property _name As String = ""
    ''' <summary>
    ''' name of the number assignment type
    ''' </summary>
    Public Property Name() As String Implements ITopLevelObject.name
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property
    Private Property _myImage As String = ""
    ''' <summary>
    ''' the image associated with the number assignment type
    ''' </summary>
    Public Property Image() As String
        Get
            Return _myImage
        End Get
        Set(ByVal value As String)
            _myImage = value
            OnPropertyChanged("MyImage")
        End Set
    End Property
    Private Property _isFormat As Boolean = True
    ''' <summary>
    ''' if true then the type is autonumbered, if false then just
    ''' shows up as a link to a part number in a folder
    ''' </summary>
    Public Property IsFormat() As Boolean Implements ITopLevelObject.IsFormat
        Get
            Return _isFormat
        End Get
        Set(ByVal value As Boolean)
            _isFormat = value
            OnPropertyChanged("IsFormat")
        End Set
    End Property
    Private Property _isBinder As Boolean = False
    ''' <summary>
    ''' true for componets linked to a binder
    ''' </summary>
    Public Property IsBinder() As Boolean Implements ITopLevelObject.IsBinder
        Get
            Return _isBinder
        End Get
        Set(ByVal value As Boolean)
            _isBinder = value
            OnPropertyChanged("IsBinder")
        End Set
    End Property
    ''' <summary>
    ''' format of the number
    ''' </summary>
    Private Property _numberFormat As String = "000000"
    Public Property NumberFormat() As String
        Get
            Return _numberFormat
        End Get
        Set(ByVal value As String)

            ' A blank or whitespace value is not stored. It only sets FormatOk to False, so the
            ' previous format stays in effect.
            If _numberFormat <> value Then
                'check if format is valid or not
                Dim t As String = value
                'check if the value is nothing
                If String.IsNullOrEmpty(t) Or String.IsNullOrWhiteSpace(t) Then
                    FormatOk = False
                    Exit Property
                End If
                t = t
                If String.IsNullOrEmpty(t) Or String.IsNullOrWhiteSpace(t) Then
                    FormatOk = False
                    Exit Property
                End If

                If t <> _numberFormat Then
                    FormatOk = True

                    ' The new format is stored before the examples are rebuilt, because those
                    ' helpers are handed this object and read from it.
                    _numberFormat = t
                    OnPropertyChanged("NumberFormat")
                    If Loaded Then
                        UtilityMethods.LoadExampleInfo(Me, "")
                        UtilityMethods.ResetDrawingExamples(Me)
                        UnsavedChanges = True
                    End If
                    ' The folder format list follows the number format even while Loaded is False,
                    ' so it matches the format as loaded.
                    LoadFolderFormatList()
                End If  'If t <> _numberFormat ..
            End If 'if _numberFormat <> value Then
        End Set
    End Property

    ''' <summary>
    ''' is the format ok or not
    ''' </summary>
    Private Property _formatOk As Boolean = True
    ''' <summary>
    ''' FormatOk, FolderOk, FolderFormatOk and SmallerNumber are status flags for the screen.
    ''' Changing them never marks unsaved changes.
    ''' </summary>
    Public Property FormatOk() As Boolean
        Get
            Return _formatOk
        End Get
        Set(ByVal value As Boolean)

            If _formatOk <> value Then
                _formatOk = value
                OnPropertyChanged("FormatOk")

            End If 'if _FormatOK <> value then
        End Set
    End Property

    Private Property _folderOk As Boolean = True
    ''' <summary>
    ''' is the folder ok or not
    ''' </summary>
    Public Property FolderOk() As Boolean
        Get
            Return _folderOk
        End Get
        Set(ByVal value As Boolean)

            If _folderOk <> value Then
                _folderOk = value
                OnPropertyChanged("FolderOk")

            End If 'if _FolderOk <> value then
        End Set
    End Property

    Private Property _folderFormatOk As Boolean = True
    ''' <summary>
    ''' is the folder thats specified using this
    ''' format ok or not
    ''' </summary>
    Public Property FolderFormatOk() As Boolean
        Get
            Return _folderFormatOk
        End Get
        Set(ByVal value As Boolean)

            If _folderFormatOk <> value Then
                _folderFormatOk = value
                OnPropertyChanged("FolderFormatOk")

            End If 'if _folderFormatOk <> value then
        End Set

    End Property

    Private Property _smallerNumber As Boolean = False
    ''' <summary>
    ''' is the folder number smaller than the max number 
    ''' in the format
    ''' </summary>
    Public Property SmallerNumber() As Boolean
        Get
            Return _smallerNumber

        End Get
        Set(ByVal value As Boolean)

            If _smallerNumber <> value Then
                _smallerNumber = value
                OnPropertyChanged("SmallerNumber")
            End If 'if _smallerNumber <> value then.
        End Set
    End Property

    Private Property _numberVal As Long = 0
    ''' <summary>
    ''' next number value
    ''' </summary>
    Public Property NumberVal() As Long
        Get
            Return _numberVal
        End Get
        Set(ByVal value As Long)

            ' Negative values are ignored without any flag being set. Zero is accepted.
            If _numberVal <> value And value >= 0 Then
                _numberVal = value
                OnPropertyChanged("NumberVal")
                If Loaded Then
                    UtilityMethods.LoadExampleInfo(Me, "")
                    UtilityMethods.ResetDrawingExamples(Me)
                    UnsavedChanges = True
                End If
            End If 'If _numberVal <> value And value >= 0
        End Set
    End Property

    Private Property _matchFolderType As Integer = 1
    ''' <summary>
    ''' the type of match folder
    ''' 0 = files are placed in a subfolder under the base parent folder
    ''' 1 = files are placed within the folder that matches a wildcard
    '''     folder name.
    ''' 2 = files are placed in a folder that exactly matches.
    ''' 3 = files are placed in a folder and then categorized.
    ''' 4 = see body
    ''' 5 = see body
    ''' </summary>
    Public Property MatchFolderType() As Integer
        Get
            Return _matchFolderType
        End Get
        Set(ByVal value As Integer)

            If _matchFolderType <> value Then
                _matchFolderType = value
                OnPropertyChanged("MatchFolderType")
                ' The folder format list is rebuilt before the Loaded check, so it also follows a
                ' value assigned during loading.
                LoadFolderFormatList()
                'make changes based on new number type
                If Loaded Then

                    ' The dependent settings are forced only during user edits. Values loaded from
                    ' storage are kept as stored. Every type except 4 turns ConfigurationType 2
                    ' into 1. Type 4 instead turns off number changes and skipped numbers. Each of
                    ' those assignments goes through its own setter, so it raises its own
                    ' notification and unsaved flag.
                    Select Case value
                        Case 0 'create a new folder service type
                            If ConfigurationType = 2 Then
                                ConfigurationType = 1
                            End If
                        Case 1 'also match part
                            UseGenericFileName = False
                            If ConfigurationType = 2 Then
                                ConfigurationType = 1
                            End If
                        Case 2 'simple match part number

                            If ConfigurationType = 2 Then
                                ConfigurationType = 1
                            End If
                        Case 3 'Categorize
                            Categorize = True
                            RecategorizeOnRename = True
                            If ConfigurationType = 2 Then
                                ConfigurationType = 1
                            End If
                        Case 4 'always use just the part number
                            AllowNumberChange = False
                            EnableSkippedNumbers = False
                        Case 5 'single parent folder
                            UseGenericFileName = False
                            If ConfigurationType = 2 Then
                                ConfigurationType = 1
                            End If
                    End Select

                    ' The example is rebuilt after the dependent settings above are applied, so it
                    ' reflects them. Drawing examples are not reset here.
                    UtilityMethods.LoadExampleInfo(Me, "")
                    UnsavedChanges = True

                End If
            End If
        End Set
    End Property

    Private Property _folderNumber As Integer = 1
    ''' <summary>
    ''' number of the folder if a folder is created
    ''' </summary>
    Public Property FolderNumber() As Integer
        Get
            Return _folderNumber
        End Get
        Set(ByVal value As Integer)

            ' Zero and negative folder numbers are ignored, so the stored value stays at 1 or
            ' above.
            If _folderNumber <> value And value > 0 Then
                _folderNumber = value
                OnPropertyChanged("FolderNumber")
                If Loaded Then
                    UtilityMethods.LoadExampleInfo(Me, "")
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _folderNumberDigits As Integer = 5
    ''' <summary>
    ''' number of digits to be used with new folder.
    ''' </summary>
    Public Property FolderNumberDigits() As Integer
        Get
            Return _folderNumberDigits
        End Get
        Set(ByVal value As Integer)
            ' Zero and negative digit counts are ignored, so the stored value stays at 1 or above.
            If _folderNumberDigits <> value And value > 0 Then
                _folderNumberDigits = value
                OnPropertyChanged("FolderNumberDigits")
                If Loaded Then
                    UtilityMethods.LoadExampleInfo(Me, "")
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The x's in the format stand for folder number digits, and "*" marks where the files are
    ''' separated. The default 000*00 puts three digits before the split and two after.
    ''' </summary>
    Private Property _folderNumberFormat As String = "000*00"
    ''' <summary>
    ''' image of xxx*xx where the x's represent the 
    ''' digits that refer to folder numbers and the *
    ''' delineates where the files are separated.
    ''' </summary>
    Public Property FolderNumberFormat() As String
        Get
            Return _folderNumberFormat
        End Get
        Set(ByVal value As String)
            ' Blank values are ignored, so the stored format is never empty through this setter.
            If Not (String.IsNullOrEmpty(value) Or String.IsNullOrWhiteSpace(value)) Then
                If _folderNumberFormat <> value Then
                    Dim v As String = value
                    If Not (String.IsNullOrEmpty(v) Or String.IsNullOrWhiteSpace(v)) Then
                        _folderNumberFormat = v
                        OnPropertyChanged("FolderNumberFormat")
                        If Loaded Then
                            UtilityMethods.LoadExampleInfo(Me, "")
                            UnsavedChanges = True
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    Private Property FormatListLoaded As Boolean = False
    Private Property _folderNumberFormatList As ObjectModel.ObservableCollection(Of String) = New ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' list of folder formats used to create
    ''' list of folder numbers used when the drop down
    ''' menus are clicked.
    ''' </summary>
    Public ReadOnly Property FolderNumberFormatList() As ObjectModel.ObservableCollection(Of String)
        Get
            ' The list is filled on first read. After that, only the NumberFormat and
            ' MatchFolderType setters refill it. The same collection instance is cleared and
            ' refilled, so screens bound to it stay attached.
            If FormatListLoaded = False Then
                LoadFolderFormatList()
            End If
            Return _folderNumberFormatList
        End Get
    End Property

    ''' <summary>
    ''' The default comes from the global options when the instance is created. FolderOk keeps its
    ''' default of True until BasePath is assigned a different value.
    ''' </summary>
    Private Property _basePath As String = Application.MyGlobalOpts.DefaultRootFolder
    ''' <summary>
    ''' path on the display
    ''' </summary>
    Public Property BasePath() As String
        Get
            Return _basePath
        End Get
        Set(ByVal value As String)

            ' The path is stored even when it is invalid, so the user can keep editing it.
            ' FolderOk reports the result.
            If _basePath <> value Then
                _basePath = value
                ' Directory.Exists is checked on every change. It returns False for a path that
                ' names a file or that cannot be accessed.
                If String.IsNullOrEmpty(_basePath) Or String.IsNullOrWhiteSpace(_basePath) Then
                    FolderOk = False

                ElseIf System.IO.Directory.Exists(_basePath) = False Then
                    FolderOk = False

                Else
                    FolderOk = True
                End If
                OnPropertyChanged("BasePath")
                If Loaded Then
                    UtilityMethods.LoadExampleInfo(Me, "")
                    UnsavedChanges = True

                End If
            End If
        End Set
    End Property

    Private Property _maxFileCount As Integer = 250
    ''' <summary>
    ''' max file count allowed in a folder.
    ''' </summary>
    Public Property MaxFileCount() As Integer
        Get
            Return _maxFileCount
        End Get
        Set(ByVal value As Integer)

            ' Zero and negative counts are ignored.
            If _maxFileCount <> value And value > 0 Then
                _maxFileCount = value
                OnPropertyChanged("MaxFileCount")
                If Loaded Then
                    UtilityMethods.LoadExampleInfo(Me, "")
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _useGenericFileName As Boolean = False
    ''' <summary>
    ''' if true then just use the file name for the number assignment
    ''' </summary>
    Public Property UseGenericFileName() As Boolean
        Get
            Return _useGenericFileName
        End Get
        Set(ByVal value As Boolean)
            If value <> _useGenericFileName Then
                _useGenericFileName = value
                OnPropertyChanged("UseGenericFileName")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property
    Private Property _allowNumberChange As Boolean
    ''' <summary>
    ''' if true then allow user to change the number upon 
    ''' checkin.
    ''' </summary>
    Public Property AllowNumberChange() As Boolean
        Get
            Return _allowNumberChange
        End Get
        Set(ByVal value As Boolean)
            If _allowNumberChange <> value Then
                _allowNumberChange = value
                OnPropertyChanged("AllowNumberChange")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _numberChangeAllowed As Integer = -1
    ''' <summary>
    ''' how should changed numbers be handled IF allowed
    ''' -1 = not set yet
    ''' 0 = make file number match part number
    ''' 1 = make part number match file number
    ''' 2 = make filenumber skip some numbers
    ''' </summary>
    Public Property NumberChangeAllowed() As Integer
        Get
            Return _numberChangeAllowed
        End Get
        Set(ByVal value As Integer)
            If _numberChangeAllowed <> value Then
                _numberChangeAllowed = value
                OnPropertyChanged("NumberChangedAllowed")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property
    Private Property _categorize As Boolean = False
    ''' <summary>
    ''' categorize the file in enterprise vault?
    ''' </summary>
    Public Property Categorize() As Boolean
        Get
            Return _categorize
        End Get
        Set(ByVal value As Boolean)

            If _categorize <> value Then
                _categorize = value
                OnPropertyChanged("Categorize")
                ' Turning categorizing off empties the current LinkedCategories list in place and
                ' raises LinkedCategoriesCleared. This happens even while Loaded is False. No
                ' PropertyChanged is raised for LinkedCategories, so listeners must use the event.
                If value = False Then
                    LinkedCategories.Clear()
                    OnLinkedCategoriesCleared(EventArgs.Empty)
                End If
                If Loaded Then
                    UnsavedChanges = True

                End If

            End If
        End Set
    End Property

    Private Property _recategorizeOnRename As Boolean = False
    ''' <summary>
    ''' recategorize the item if the file name changes?
    ''' </summary>
    Public Property RecategorizeOnRename() As Boolean
        Get
            Return _recategorizeOnRename
        End Get
        Set(ByVal value As Boolean)
            If _recategorizeOnRename <> value Then
                _recategorizeOnRename = value
                OnPropertyChanged("RecategorizeOnRename")
                If Loaded Then
                    ' Only during edits: turning this off also turns off the description update,
                    ' since that update depends on rename recategorizing.
                    If value = False Then
                        UpdateDescriptionOnRenameRecategorize = False
                    End If

                    UnsavedChanges = True
                End If
            End If
        End Set

    End Property

    Private Property _updateDescriptionOnRenameRecategorize As Boolean = False
    ''' <summary>
    ''' if true then update the tag with the component name on rename/recategorize.
    ''' </summary>
    Public Property UpdateDescriptionOnRenameRecategorize() As Boolean
        Get
            Return _updateDescriptionOnRenameRecategorize
        End Get
        Set(ByVal value As Boolean)
            If _updateDescriptionOnRenameRecategorize <> value Then
                _updateDescriptionOnRenameRecategorize = value
                OnPropertyChanged("UpdateDescriptionOnRenameRecategorize")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _drawingFollowsComponent As Boolean = False
    ''' <summary>
    ''' drawing name is the component name plus a 'DW Number' 
    ''' </summary>
    Public Property DrawingFollowsComponent() As Boolean
        Get
            Return _drawingFollowsComponent
        End Get
        Set(ByVal value As Boolean)
            If _drawingFollowsComponent <> value Then
                _drawingFollowsComponent = value
                OnPropertyChanged("DrawingFollowsComponent")
                ' Turning this off also turns off DrawingFollowsComponent2, even while Loaded is
                ' False.
                If value = False Then
                    DrawingFollowsComponent2 = False
                End If
                If Loaded Then
                    UtilityMethods.ResetDrawingExamples(Me)

                    UnsavedChanges = True
                End If

            End If
        End Set
    End Property

    Private Property _drawingFollowsComponent2 As Boolean = False
    ''' <summary>
    ''' drawing name is the parent component name plus a 'DW Number' 
    ''' </summary>
    Public Property DrawingFollowsComponent2() As Boolean
        Get
            Return _drawingFollowsComponent2
        End Get
        Set(ByVal value As Boolean)
            If _drawingFollowsComponent2 <> value Then
                _drawingFollowsComponent2 = value
                OnPropertyChanged("DrawingFollowsComponent2")
                ' Turning this on forces DrawingSuffixType to 1 (parent assembly name form), even
                ' while Loaded is False.
                If value = True Then
                    DrawingSuffixType = 1
                End If
                If Loaded Then

                    UtilityMethods.ResetDrawingExamples(Me)

                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property


    Private Property _drawingSuffixType As Integer = 1
    ''' <summary>
    ''' How is the drawing "Suffix" determined
    ''' 0 = <Component File Name>+DW+<sequential number>
    ''' 1 = <Parent Assembly File Name>+DW+<Component File Name>+<sequential number>
    ''' </summary>
    Public Property DrawingSuffixType() As Integer
        Get
            Return _drawingSuffixType
        End Get
        Set(ByVal value As Integer)
            If _drawingSuffixType <> value Then
                _drawingSuffixType = value
                OnPropertyChanged("DrawingSuffixType")
                If Loaded Then

                    UtilityMethods.ResetDrawingExamples(Me)
                    UnsavedChanges = True
                End If
            End If

        End Set
    End Property

    Private Property _configurationType As Integer = 1
    ''' <summary>
    ''' type of default configuration to be used
    ''' 0 = configurations are turned off
    '''     (for now configurations won't be modified by autonumber
    '''      at all in this instance).
    ''' 1 = config name = <file name without extension>-<Part Number>
    '''     when the file is checked in. Config name's description
    '''     will be auto assigned to the file's description.
    '''     The checkin config name is
    '''     generally left at "Default" unless overridden by the
    '''     user or RenameType is set
    '''     to 1 (config name match part number) or 2 (config name
    '''     matching the first detected config). See RenameType
    '''     below.
    ''' 2 = config name = <file name without extension>-<Part Number>
    '''     when the file is checked in. The description of the
    '''     checked in config will be the same as the configuration
    '''     name and the description of all the other configurations
    '''     if any are set to "Same as Config name"
    ''' </summary>
    Public Property ConfigurationType() As Integer
        Get
            Return _configurationType
        End Get
        Set(ByVal value As Integer)
            If _configurationType <> value Then
                _configurationType = value
                OnPropertyChanged("ConfigurationType")
                If Loaded Then
                    ' Only during edits: any configuration type other than 0 clears
                    ' DefaultConfigJustPn.
                    If value <> 0 Then
                        DefaultConfigJustPn = False
                    End If
                    UnsavedChanges = True

                End If
            End If
        End Set
    End Property

    Private Property _configurationPrefix As String = ""
    ''' <summary>
    ''' the prefix used to create the config name.
    ''' So configprefix-partnumber-confnamesuffix of the file.
    ''' generally for a file abc.sldprt        
    '''   config name cannot be 'Default', 'Rev', 
    '''   'Preview', abc (same as filename),  
    '''   or contain a forward slash "/" or backward
    '''   slash "\".
    '''   With no prefix or suffix the config name will become:
    '''   abc-12345678 where 12345678 is the part number
    '''   the default configuration will be modified to become
    '''   12345678.
    ''' </summary>
    Public Property ConfigurationPrefix() As String
        Get
            Return _configurationPrefix
        End Get
        Set(ByVal value As String)

            If _configurationPrefix <> value Then
                _configurationPrefix = value
                OnPropertyChanged("ConfigurationPrefix")
                ' The preview is refreshed whether or not Loaded is set, so it matches the prefix
                ' as loaded.
                UtilityMethods.ResetConfigPreview(Me)
                If Loaded Then


                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property


    Private Property _configurationSuffix As String = ""
    ''' <summary>
    ''' the suffix used to create the config name.
    ''' So configprefix-partnumber-confnamesuffix of the file.
    ''' generally for a file abc.sldprt        
    '''   config name cannot be 'Default', 'Rev', 
    '''   'Preview', abc (same as filename),  
    '''   or contain a forward slash "/" or backward
    '''   slash "\".
    '''   With no prefix or suffix the config name will become:
    '''   abc-12345678 where 12345678 is the part number
    '''   the default configuration will be modified to become
    '''   12345678.
    ''' </summary>
    Public Property ConfigurationSuffix() As String
        Get
            Return _configurationSuffix
        End Get
        Set(ByVal value As String)
            If _configurationSuffix <> value Then
                _configurationSuffix = value
                OnPropertyChanged("ConfigurationSuffix")
                ' The preview is refreshed whether or not Loaded is set, so it matches the suffix
                ' as loaded.
                UtilityMethods.ResetConfigPreview(Me)
                If Loaded Then


                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _renameType As Integer = 0
    ''' <summary>
    ''' When a file is renamed what should be changed
    ''' 0 = file name only.
    ''' 1 = file name + in memory/open configurations
    ''' 2 = File name and saved configurations
    ''' 3 = file name and all in memory/open configurations
    ''' 4 = Rename all configurations (does not change the 
    '''     default configuration).
    ''' 5 = Rename all configurations (does not change the 
    '''     default configuration) AND in memory configurations that 
    '''     match the original file name (if the part number is in the
    '''     original file name).
    ''' </summary>
    Public Property RenameType() As Integer
        Get
            Return _renameType
        End Get
        Set(ByVal value As Integer)

            If _renameType <> value Then
                _renameType = value
                OnPropertyChanged("RenameType")
                If Loaded Then
                    UnsavedChanges = True

                End If
            End If

        End Set
    End Property

    Private Property _automaticRenameType As Integer = 1
    ''' <summary>
    ''' When a file is renamed automatically what should be changed
    ''' 0 = file name only.
    ''' 1 = file name + in memory/open configurations
    ''' 2 = File name and saved configurations
    ''' 3 = file name and all in memory/open configurations
    ''' 4 = Rename all configurations (does not change the 
    '''     default configuration).
    ''' 5 = Rename all configurations (does not change the 
    '''     default configuration) AND in memory configurations that 
    '''     match the original file name (if the part number is in the
    '''     original file name).
    ''' </summary>
    Public Property AutomaticRenameType() As Integer
        Get
            Return _automaticRenameType
        End Get
        Set(ByVal value As Integer)

            If _automaticRenameType <> value Then
                _automaticRenameType = value
                OnPropertyChanged("AutomaticRenameType")
                If Loaded Then
                    ' Only during edits: any automatic rename type other than 0 clears
                    ' RenameReplaceIdAllConfigs.
                    If value <> 0 Then
                        RenameReplaceIdAllConfigs = False
                    End If
                    UnsavedChanges = True

                End If
            End If

        End Set
    End Property

    Private Property _configSaveAsType As Integer = 0
    ''' <summary>
    ''' When a file is saved as what should happen:
    ''' 0 = do nothing (user will do this on their own)
    ''' 1 = Make the new config name the same as the file name 
    '''     + All the configs the part number
    ''' 2 = make the newconfig name the same as the file name 
    '''     + All the configs the file name.
    ''' 3 = make the new config the same as the part number
    '''     + All the configs the part number
    ''' 4 = make the new config the same as the part number
    '''     + All the configs the file name.
    ''' </summary>
    Public Property ConfigSaveAsType() As Integer
        Get
            ' The getter always returns 0 whatever was stored. The setter still raises
            ' notification and marks unsaved changes.
            Return 0 'no longer used
        End Get
        Set(ByVal value As Integer)

            If _configSaveAsType <> value Then
                _configSaveAsType = value
                OnPropertyChanged("ConfigSaveAsType")
                If Loaded Then

                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _automaticConfigSaveAsType As Integer = 0
    ''' <summary>
    ''' When a file is automatically saved as what should happen:
    ''' 0 = do nothing (user will do this on their own)
    ''' 1 = Make the new config name the same as the file name 
    '''     + All the configs the part number
    ''' 2 = make the newconfig name the same as the file name 
    '''     + All the configs the file name.
    ''' 3 = make the new config the same as the part number
    '''     + All the configs the part number
    ''' 4 = make the new config the same as the part number
    '''     + All the configs the file name.
    ''' </summary>
    Public Property AutomaticConfigSaveAsType() As Integer
        Get
            Return _automaticConfigSaveAsType
        End Get
        Set(ByVal value As Integer)

            If _automaticConfigSaveAsType <> value Then
                _automaticConfigSaveAsType = value
                OnPropertyChanged("AutomaticConfigSaveAsType")
                If Loaded Then

                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _drawingSuffixSeparator As String = "-"
    ''' <summary>
    ''' character sequence (normally "-" but can also be "_"
    ''' that links the number to the drawing suffix, normally DW.
    ''' Thus PartNumber-DW-2 or possibly PartNumber-DW2
    ''' </summary>
    Public Property DrawingSuffixSeparator() As String
        Get
            Return _drawingSuffixSeparator
        End Get
        Set(ByVal value As String)

            ' Blank separators are ignored, so the separator never becomes empty through this
            ' setter (default "-").
            If _drawingSuffixSeparator <> value Then
                Dim v As String = value
                If Not (String.IsNullOrEmpty(v) Or String.IsNullOrWhiteSpace(v)) Then
                    If v <> _drawingSuffixSeparator Then
                        _drawingSuffixSeparator = v
                        OnPropertyChanged("DrawingSuffixSeparator")
                        If Loaded Then
                            UtilityMethods.ResetDrawingExamples(Me)
                            UnsavedChanges = True
                        End If
                    End If

                End If

            End If
        End Set
    End Property

    Private Property _promptUserForDrawingFormat As Boolean = False
    ''' <summary>
    ''' should the user be prompted for the drawing suffix 
    ''' format upon checkin or auto detected if possible
    ''' </summary>
    Public Property PromptUserForDrawingFormat() As Boolean
        Get
            Return _promptUserForDrawingFormat
        End Get
        Set(ByVal value As Boolean)
            If _promptUserForDrawingFormat <> value Then
                _promptUserForDrawingFormat = value
                OnPropertyChanged("PromptUserForDrawingFormat")
                If Loaded Then

                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _useParentCategory As Boolean = False
    ''' <summary>
    ''' force the use of only the parent category for
    ''' the folder (if selected) and the categorization
    ''' of the part
    ''' </summary>

    Public Property UseParentCategory() As Boolean
        Get
            Return _useParentCategory
        End Get
        Set(ByVal value As Boolean)
            If _useParentCategory <> value Then
                _useParentCategory = value
                OnPropertyChanged("UseParentCategory")
                If Loaded Then

                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _binderName As String = ""
    ''' <summary>
    ''' name of the parent binder for components.
    ''' </summary>
    Public Property BinderName() As String
        Get
            Return _binderName
        End Get
        Set(ByVal value As String)
            _binderName = value
            OnPropertyChanged("BinderName")
        End Set
    End Property

    Private Property _isEcFormat As Boolean = False
    ''' <summary>
    ''' is the format an applicable EC format for applying the EC numbering
    ''' to. False if it is never applicable.
    ''' </summary>
    Public Property IsEcFormat() As Boolean
        Get
            Return _isEcFormat
        End Get
        Set(ByVal value As Boolean)
            If _isEcFormat <> value Then
                _isEcFormat = value
                OnPropertyChanged("IsEcFormat")
                If Loaded Then
                    UnsavedChanges = True

                End If
            End If
        End Set
    End Property

    Private Property _hiddenInUi As Boolean = False
    ''' <summary>
    ''' if true then don't display the format when using
    ''' normal number selection
    ''' </summary>
    Public Property HiddenInUi() As Boolean
        Get
            Return _hiddenInUi
        End Get
        Set(ByVal value As Boolean)
            If _hiddenInUi <> value Then
                _hiddenInUi = value
                OnPropertyChanged("HiddenInUi")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _outputRevision As Boolean = False
    Public Property OutputRevision() As Boolean
        Get
            Return _outputRevision
        End Get
        Set(ByVal value As Boolean)
            If _outputRevision <> value Then
                _outputRevision = value
                OnPropertyChanged("OutputRevision")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The default is read from MyMwPdmApi.FirstRev when the instance is created.
    ''' </summary>
    Private Property _revToOutput As String = MyMwPdmApi.FirstRev
    Public Property RevToOutput() As String
        Get
            Return _revToOutput
        End Get
        Set(ByVal value As String)
            If _revToOutput <> value Then
                _revToOutput = value
                OnPropertyChanged("RevToOutput")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property
    Private Property _folderHiddenInUi As Boolean = False
    ''' <summary>
    ''' if true then don't display the folder ui control for the format
    ''' </summary>
    Public Property FolderHiddenInUi() As Boolean
        Get
            Return _folderHiddenInUi
        End Get
        Set(ByVal value As Boolean)
            If _folderHiddenInUi <> value Then
                _folderHiddenInUi = value
                OnPropertyChanged("FolderHiddenInUi")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _ecFormats As New List(Of String)
    ''' <summary>
    ''' list of associated EC formats for the number format
    ''' </summary>
    Public Property EcFormats() As List(Of String)
        Get
            Return _ecFormats
        End Get
        Set(ByVal value As List(Of String))
            _ecFormats = value
            OnPropertyChanged("EcFormats")
        End Set
    End Property

    Private Property _updateConfigBomNumber As Integer = 0
    ''' <summary>
    ''' UpdateConfigBomNumber
    ''' 0 = Leave the property alone
    ''' 1 = Set config Bom number to part number (or blank if not in database)
    ''' 2 = Set config Bom number to part number IF part number is empty
    ''' 3 = Set config Bom number to file name
    ''' 4 = Set config Bom number to file name IF config Bom is empty.
    ''' </summary>
    Public Property UpdateConfigBomNumber() As Integer
        Get
            Return _updateConfigBomNumber
        End Get
        Set(ByVal value As Integer)
            If _updateConfigBomNumber <> value Then
                _updateConfigBomNumber = value
                OnPropertyChanged("UpdateConfigBomNumber")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _dontCategorizeAlignedConfiguration As Boolean = False
    ''' <summary>
    ''' if true then don't perform categorize for aligned configuration checkin
    ''' </summary>
    Public Property DontCategorizeAlignedConfiguration() As Boolean
        Get
            Return _dontCategorizeAlignedConfiguration
        End Get
        Set(ByVal value As Boolean)
            If _dontCategorizeAlignedConfiguration <> value Then
                _dontCategorizeAlignedConfiguration = value
                OnPropertyChanged("DontCategorizeAlignedConfiguration")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing Lock raises notification but never marks unsaved changes.
    ''' </summary>
    Private Property _lock As Boolean = False
    ''' <summary>
    ''' if true then cannot be deleted by the user
    ''' </summary>
    Public Property Lock() As Boolean
        Get
            Return _lock
        End Get
        Set(ByVal value As Boolean)
            If _lock <> value Then
                _lock = value
                OnPropertyChanged("Lock")

            End If
        End Set
    End Property

    Private Property _enableSkippedNumbers As Boolean = False
    ''' <summary>
    ''' if true then enable numbers to be skipped and
    ''' stored in a deleted numbers table
    ''' </summary>
    Public Property EnableSkippedNumbers() As Boolean
        Get
            Return _enableSkippedNumbers
        End Get
        Set(ByVal value As Boolean)
            If _enableSkippedNumbers <> value Then
                _enableSkippedNumbers = value
                OnPropertyChanged("EnableSkippedNumbers")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _allowNumberReservation As Boolean = False
    ''' <summary>
    ''' allow numbers to be reserved as long as skipped numbers
    ''' are allowed
    ''' </summary>
    Public Property AllowNumberReservation() As Boolean
        Get
            Return _allowNumberReservation
        End Get
        Set(ByVal value As Boolean)
            If _allowNumberReservation <> value Then
                _allowNumberReservation = value
                OnPropertyChanged("AllowNumberReservation")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property

    Private Property _minimumNumberReserved As Integer = 25
    ''' <summary>
    ''' minimum number that numbers must be reserved
    ''' manually or automatically
    ''' </summary>
    Public Property MinimumNumberReserved() As Integer
        Get
            Return _minimumNumberReserved
        End Get
        Set(ByVal value As Integer)
            ' Zero and negative values are ignored. The minimum and maximum are checked
            ' independently of each other.
            If _minimumNumberReserved <> value AndAlso value > 0 Then
                _minimumNumberReserved = value
                OnPropertyChanged("MinimumNumberReserved")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property
    Private Property _maximumNumberReserved As Integer = 250
    ''' <summary>
    ''' minimum number that numbers can be reserved
    ''' manually 
    ''' </summary>
    Public Property MaxmimumNumberReserved() As Integer
        Get
            Return _maximumNumberReserved
        End Get
        Set(ByVal value As Integer)
            ' Zero and negative values are ignored. This limit is not compared with
            ' MinimumNumberReserved.
            If _maximumNumberReserved <> value AndAlso value > 0 Then
                _maximumNumberReserved = value
                OnPropertyChanged("MaxmimumNumberReserved")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If

        End Set
    End Property

    Private Property _renameReplaceIdAllConfigs As Boolean = False
    ''' <summary>
    ''' upon rename automatically replace the file name with the
    ''' part number in all configurations.
    ''' </summary>
    Public Property RenameReplaceIdAllConfigs() As Boolean
        Get
            Return _renameReplaceIdAllConfigs
        End Get
        Set(ByVal value As Boolean)
            If _renameReplaceIdAllConfigs <> value Then
                _renameReplaceIdAllConfigs = value
                OnPropertyChanged("RenameReplaceIdAllConfigs")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If
        End Set
    End Property



    Private Property _nextFullFileNameSample As String = ""
    ''' <summary>
    ''' sample shown of the next file
    ''' </summary>
    Public Property NextFullFileNameSample() As String
        Get
            Return _nextFullFileNameSample

        End Get
        Set(ByVal value As String)
            _nextFullFileNameSample = value
            OnPropertyChanged("NextFullFileNameSample")

        End Set
    End Property

    Private Property _modifiedFullFileNameSample As String = ""
    ''' <summary>
    ''' sample shown of the next file with the part number
    ''' </summary>
    Public Property ModifiedFullFileNameSample() As String
        Get
            Return _modifiedFullFileNameSample
        End Get
        Set(ByVal value As String)
            _modifiedFullFileNameSample = value
            OnPropertyChanged("ModifiedFullFileNameSample")

        End Set
    End Property


    Private Property _exampleDescription As String = "Match AutoNumber (Places files in a sub-folder based on the file number)."
    ''' <summary>
    ''' description of what this format does
    ''' </summary>
    Public Property ExampleDescription() As String
        Get
            Return _exampleDescription
        End Get
        Set(ByVal value As String)
            _exampleDescription = value
            OnPropertyChanged("ExampleDescription")

        End Set
    End Property

    Private Property _exampleFirstDrawing As String = ""
    ''' <summary>
    ''' expample of the first drawing name
    ''' </summary>
    Public Property ExampleFirstDrawing() As String
        Get
            'if there is no drawing then return
            'one
            If _exampleFirstDrawing = "" Then
                UtilityMethods.ResetDrawingExamples(Me)
            End If
            Return _exampleFirstDrawing

        End Get
        Set(ByVal value As String)
            _exampleFirstDrawing = value
            OnPropertyChanged("ExampleFirstDrawing")
        End Set
    End Property


    Private Property _exampleSecondDrawing As String = ""
    ''' <summary>
    ''' expample of the second drawing name
    ''' </summary>
    Public Property ExampleSecondDrawing() As String
        Get
            'if there is no drawing then return
            'one
            If _exampleSecondDrawing = "" Then
                UtilityMethods.ResetDrawingExamples(Me)
            End If
            Return _exampleSecondDrawing

        End Get
        Set(ByVal value As String)
            _exampleSecondDrawing = value
            OnPropertyChanged("ExampleSecondDrawing")
        End Set
    End Property


    Private Property _exampleOnlyDrawing As String = ""
    ''' <summary>
    ''' expample of the drawing name if the part number is the same as
    ''' the drawing name
    ''' </summary>
    Public Property ExampleOnlyDrawing() As String
        Get
            'if there is no drawing then return
            'one
            If _exampleOnlyDrawing = "" Then
                UtilityMethods.ResetDrawingExamples(Me)
            End If
            Return _exampleOnlyDrawing

        End Get
        Set(ByVal value As String)
            _exampleOnlyDrawing = value
            OnPropertyChanged("ExampleOnlyDrawing")
        End Set
    End Property


    Private Property _linkedCategories As New List(Of String)
    ''' <summary>
    ''' list of linked categories for the format.
    ''' </summary>
    Public Property LinkedCategories() As List(Of String)
        Get
            Return _linkedCategories
        End Get
        Set(ByVal value As List(Of String))
            ' This replaces the list object. The Categorize setter clears whichever list is held
            ' at that moment.
            _linkedCategories = value
            OnPropertyChanged("LinkedCategories")
        End Set
    End Property

    Private Property _ConfigNameType As Integer = 0
    ''' <summary>
    ''' Default configuration colum name type used for strategy
    ''' 0 = Drawing suffix else file name, see body
    ''' 1 = drawing suffix else detect BOM format
    ''' 2 = Drawing suffix else file name always constituent
    ''' </summary>
    Public Property ConfigNameType() As Integer
        Get
            Return _ConfigNameType
        End Get
        Set(ByVal value As Integer)
            If _ConfigNameType <> value Then
                _ConfigNameType = value
                OnPropertyChanged("ConfigNameType")
                If Loaded Then
                    UnsavedChanges = True

                End If
            End If
        End Set
    End Property

    Private Property _DrawingPartNumberOption As Short = 0
    ''' <summary>
    ''' Option upon checkin to make the drawing number the part number
    ''' 0 = Don't use the part number
    ''' 1 = use the part number if if the file name is not in the BOM
    ''' 2 = always use the part number
    ''' </summary>
    Public Property DrawingPartNumberOption As Short
        Get
            Return _DrawingPartNumberOption
        End Get
        Set(ByVal value As Short)
            If _DrawingPartNumberOption <> value Then
                _DrawingPartNumberOption = value
                OnPropertyChanged("DrawingPartNumberOption")
                If Loaded Then
                    UtilityMethods.ResetDrawingExamples(Me)
                    UnsavedChanges = True

                End If
            End If
        End Set
    End Property

    Private Property _defaultConfigJustPn As Boolean = False
    ''' <summary>
    ''' if true then make the default configuration configuration name into the PN
    ''' </summary>
    Public Property DefaultConfigJustPn As Boolean
        Get
            Return _defaultConfigJustPn
        End Get
        Set(ByVal value As Boolean)
            If _defaultConfigJustPn <> value Then
                _defaultConfigJustPn = value
                OnPropertyChanged("DefaultConfigJustPn")
                If Loaded Then
                    UnsavedChanges = True
                End If
            End If

        End Set
    End Property

    Private Property _isSelected As Boolean = False
    Public Property IsSelected() As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property


    Private Property _configPreview As String = "PartNumber-ConfigName"
    ''' <summary>
    ''' the config name based on the configuration and
    ''' the filename of the edited template or the part
    ''' number.
    ''' </summary>
    Public Property ConfigPreview As String
        Get
            Return _configPreview
        End Get
        Set(value As String)

            _configPreview = value
            OnPropertyChanged("ConfigPreview")

        End Set
    End Property

    ''' <summary>
    ''' Status for the screen only. Changing it never marks unsaved changes.
    ''' </summary>
    Private Property _parentBinderIsNotLinked As Boolean = True
    ''' <summary>
    ''' if true then it has a parent binder but the parent binder
    ''' is not linked to this object
    ''' </summary>
    Public Property ParentBinderIsNotLinked() As Boolean
        Get
            Return _parentBinderIsNotLinked
        End Get
        Set(ByVal value As Boolean)
            If _parentBinderIsNotLinked <> value Then
                _parentBinderIsNotLinked = value
                OnPropertyChanged("ParentBinderIsNotLinked")
            End If
        End Set
    End Property

    Private Property _unsavedChanges As Boolean = False
    ''' <summary>
    ''' if true then there are unsaved changes
    ''' </summary>
    Public Property UnsavedChanges() As Boolean
        Get
            Return _unsavedChanges
        End Get
        Set(ByVal value As Boolean)
            ' Changed and Reloaded fire only when the flag actually flips. Changed is raised once
            ' when the first unsaved edit arrives, not once per edit. Reloaded is raised when the
            ' flag is set back to False.
            If value <> _unsavedChanges Then
                _unsavedChanges = value
                OnPropertyChanged("UnsavedChanges")
                If _unsavedChanges Then
                    OnChanged(EventArgs.Empty)
                Else
                    OnReloaded(EventArgs.Empty)
                End If
            End If

        End Set
    End Property

    Private Property _reservedNumber As ReservedNumbers

    Public ReadOnly Property ReservedNumber As ReservedNumbers
        Get
            ' The reserved numbers object is created on first read from the Id at that moment. It
            ' is not rebuilt if Id changes afterwards.
            If IsNothing(_reservedNumber) = True Then
                _reservedNumber = New ReservedNumbers(Id)
            End If

            Return _reservedNumber
        End Get

    End Property

#End Region
#Region " Constructors"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' creates a new number format from the user id on an existing format
    ''' </summary>
    ''' <param name="uid"></param>
    Public Sub New(uid As Long)
        ' Assigns the field directly, so no PropertyChanged is raised and nothing is marked
        ' unsaved.
        _id = uid

    End Sub

#End Region

#Region " Methods"

    ''' <summary>
    ''' loads the folder format list
    ''' </summary>
    Private Sub LoadFolderFormatList()
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, Id.ToString)

        ' The flag is set before filling so that the FolderNumberFormatList getter does not start
        ' another load. The list is cleared first, so any MatchFolderType other than 0 or 1 leaves
        ' it empty.
        FormatListLoaded = True
        _folderNumberFormatList.Clear()

        'remove the quotes in the format given by the user
        Dim Fmt As String

        Fmt = NumberFormat
        Fmt = Application.GetStringInQuotes(Fmt)

        ' Type 0 offers zero-only folder formats from ten digits down to three. That gives eight
        ' entries: 0000000000, 000000000, down to 000.
        If MatchFolderType = 0 Then 'create a new folder
            'set for any number of zero's down to 3
            For i As Integer = 10 To 3 Step -1
                Dim t As String = ""
                Do Until t.Length >= i
                    t &= "0"
                Loop
                _folderNumberFormatList.Add(t)

            Next
        ElseIf MatchFolderType = 1 Then 'based on a match of the file name e.g. xxxxxxx* where the x's are the same as the number format
            'make a list from length to 1 of the possible format types
            For i As Integer = Len(Fmt) To 1 Step -1
                If Mid(Fmt, i, 1) = "0" Or Mid(Fmt, i, 1) = "#" Then
                    Dim t As String
                    If i > 1 Then
                        t = Mid(Fmt, 1, i - 1)
                    Else
                        t = ""
                    End If
                    t &= "*"
                    t &= Mid(Fmt, i + 1)
                    _folderNumberFormatList.Add(t)
                End If
            Next
        End If

        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, Id.ToString)
        ' The property change is raised after the refill, so bindings to the property itself
        ' refresh as well as bindings to the collection.
        OnPropertyChanged("FolderNumberFormatList")

    End Sub
#End Region

#Region " Events"
    ''' <summary>
    ''' event that is fired upon change
    ''' in a setting
    ''' </summary>
    Public Event Changed As EventHandler Implements ITopLevelObject.Changed
    Private Sub OnChanged(ByVal e As System.EventArgs)
        ' Exceptions from handlers are swallowed, so a failing listener cannot break the setter
        ' that raised the event. Handlers after the one that threw are not called for this event.
        Try
            RaiseEvent Changed(Me, e)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' normally reloads the information from the database
    ''' </summary>
    Public Event Reloaded As EventHandler

    Private Sub OnReloaded(ByVal e As System.EventArgs)
        ' Exceptions from handlers are swallowed, so a failing listener cannot break the setter
        ' that raised the event. Handlers after the one that threw are not called for this event.
        Try
            RaiseEvent Reloaded(Me, e)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' fired when the linked categories are cleared
    ''' </summary>
    Public Event LinkedCategoriesCleared As EventHandler
    Private Sub OnLinkedCategoriesCleared(ByVal e As System.EventArgs)
        Try
            ' Exceptions from handlers are swallowed, so clearing categories always completes.
            ' Handlers after the one that threw are not called.
            RaiseEvent LinkedCategoriesCleared(Me, e)
        Catch ex As System.Exception
        End Try
    End Sub

#End Region

End Class
