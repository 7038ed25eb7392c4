''' <summary>
''' Why the format list is shown: only to look (JustShow), or to pick the format for a save as, a
''' rename or a drawing (Adw).
''' </summary>
Friend Enum SaveType
    JustShow = 0
    SaveAs = 1
    Rename = 2
    Adw = 3
End Enum
