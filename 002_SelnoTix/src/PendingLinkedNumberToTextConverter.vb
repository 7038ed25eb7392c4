''' <summary>
''' A binder's pending linked number as text, as TextToLongConverter.
''' </summary>
Public Class PendingLinkedNumberToTextConverter
    Inherits TextToLongConverter
End Class
