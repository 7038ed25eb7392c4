''' <summary>
''' Abstract layer shared by PartDoc and AssemblyDoc; it only forwards the id to Document.
''' </summary>
MustInherit Class ModelDoc
    Inherits Document

    Sub New(ByVal dUid As Long)
        MyBase.New(dUid)
    End Sub
End Class
