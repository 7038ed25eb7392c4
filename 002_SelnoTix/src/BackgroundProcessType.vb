''' <summary>
''' The work the format options window runs in the background.
''' </summary>
Friend Enum BackgroundProcessType
    Load
    CopyFormat
    CollapseCategories
    ExpandCategories
    SaveAll
    SaveFormat
End Enum
