''' <summary>
''' The columns of the AUTONUMBER table, by name. Id, the value 0, is the table's identity and is
''' never written.
''' </summary>
Friend Enum AutoNumberFields
    ''' <summary>
    ''' Members without an explicit value each take one more than the member above, so
    ''' NumberAssignmentType is 1; inserting, removing or reordering a member shifts the value of
    ''' every member after it.
    ''' </summary>
    Id = 0
    NumberAssignmentType
    Description
    NumberVal
    NumberFormat
    MatchFolderType
    FolderNumber
    FolderNumberFormat
    FolderNumberDigits
    BasePath
    MaxFileCount
    UseGenericFileName
    AllowNumberChange
    NumberChangedAllowed
    Categorize
    CategorizeOnType
    CategorizeOnRename
    DrawingFollowsComponent
    DrawingFollowsComponent2
    DrawingSuffixType
    DrawingSuffixSeparator
    ConfigurationType
    ConfigurationPrefix
    ConfigurationSuffix
    RenameType
    AutomaticRenameType
    ConfigSaveAsType
    AutomaticConfigSaveAsType
    PromptUserForDrawingFormat
    UseParentCategory
    Binder
    IsEcFormat
    EcFormats
    HiddenInUI
    FolderHiddenInUi
    UpdateConfigBOMNumber
    DontCategorizeAlignedConfigurations
    Lock
    EnableSkippedNumbers
    RenameReplaceIdAllConfigs
    OutputRevision
    RevToOutput
    UpdateDescOnRecategorize
    ConfigNameType
    DrawNameType
    DefaultConfigJustPN
    AllowReservation
    MinReservation
    ''' <summary>
    ''' With Id at 0, MaxReservation ends the list at 48; a member appended after it would take 49
    ''' and leave every earlier value unchanged.
    ''' </summary>
    MaxReservation
End Enum
