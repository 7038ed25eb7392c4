''' <summary>
''' The reservation dialog shown over the format list; its DataContext is a ReserveNumbersVM.
''' </summary>
Friend Class ReserveNumbersView
End Class
