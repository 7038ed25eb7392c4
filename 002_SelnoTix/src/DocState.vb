''' <summary>
''' The state of a PDM document, from its localized STATE value.
''' </summary>
Friend Enum DocState
    Unknown
    _New
    CheckedIn
    CheckedOut
    Released
    Obsolete
    Invalid
End Enum
