''' <summary>
''' A PDM document with the values the revision and check-out jobs read and set.
''' </summary>
Friend Interface IDocument
    ReadOnly Property Unique_Id As Long
    Property State As DocState
    Property SState As String
    Property Revision As String
    Property CheckedOutBy As String
    Property FileName As String
End Interface
