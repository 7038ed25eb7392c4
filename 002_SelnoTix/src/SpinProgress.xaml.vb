' Loads the SpinnerRotate storyboard when the control initializes, sets it to loop forever, and
' starts or stops it on request.
Imports System.Windows.Media.Animation

Partial Public Class SpinProgress

    Private Property MyStoryboard As Storyboard

    Private Sub SpinProgress_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        MyStoryboard = Resources("SpinnerRotate")
        MyStoryboard.RepeatBehavior = RepeatBehavior.Forever
    End Sub

    Public Sub StartStoryboard()
        ' Passing True makes the storyboard controllable, which the Stop call relies on.
        MyStoryboard.Begin(Me, True)
    End Sub

    Public Sub EndStoryboard()
        MyStoryboard.Stop(Me)
    End Sub

End Class
