' When focus leaves the linked-number box, the selected binder's pending linked number is compared
' with its committed one. A higher value is committed at once; a lower one stays pending and
' raises LinkedNumberDecreasing so a listener can decide. Nothing happens if no binder is selected
' or the values match.
Imports System.Windows
Imports SelnoTix.SharedCode
Public Class AutoNumberBinderProperties


    Private Sub TxtLinkedNumber_LostFocus(sender As Object, e As RoutedEventArgs)
        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)

        Dim oDataContext As DC_Options = DirectCast(Me.DataContext, DC_Options)

        If Not IsNothing(oDataContext.SelectedBinder) Then
            Dim oBinder As AutoNumberBinder = oDataContext.SelectedBinder

            If Not oBinder.PendingLinkedNumber = oBinder.LinkedNumber Then
                'Value change event.
                If oBinder.PendingLinkedNumber < oBinder.LinkedNumber Then
                    'Raise event. Let UI respond.
                    OnLinkedNumberDecreasing(EventArgs.Empty)
                Else
                    'Commit value change.
                    oBinder.LinkedNumber = oBinder.PendingLinkedNumber
                End If
            End If
        End If

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
    End Sub

    Public Event LinkedNumberDecreasing As EventHandler 'Raised when value decreased.

    Private Sub OnLinkedNumberDecreasing(ByVal e As System.EventArgs)

        Try
            ' Any exception from a handler is caught and dropped, so the focus handler still
            ' reaches its trace-end call.
            RaiseEvent LinkedNumberDecreasing(Me, e)
        Catch
        End Try

    End Sub

End Class
