''' <summary>
''' Concrete part document that only forwards its id through ModelDoc.
''' </summary>
Class PartDoc
    Inherits ModelDoc

    Sub New(ByVal dUid As Long)
        MyBase.New(dUid)
    End Sub


End Class
