Imports SharedCode

Public Class Application2

    ''' <summary>
    ''' Construction shows two message boxes around one debug log write, so it blocks twice on user
    ''' input.
    ''' </summary>
    Public Sub New()
        MsgBox("1")
        Log.WriteDebug("Test 1")
        MsgBox("2")
    End Sub

End Class
