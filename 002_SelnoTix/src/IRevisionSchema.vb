''' <summary>
''' A revision schema: the simple revision list or the advanced, phased schema. Callers tell the
''' two apart by their type.
''' </summary>
Friend Interface IRevisionSchema
End Interface
