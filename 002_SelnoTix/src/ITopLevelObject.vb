''' <summary>
''' An entry of the top level of the format tree: a binder or a format without a binder.
''' </summary>
Friend Interface ITopLevelObject
    ReadOnly Property ID As Long
    Property name As String
    Property IsFormat As Boolean
    Property IsBinder As Boolean
    Event Changed As EventHandler
End Interface
