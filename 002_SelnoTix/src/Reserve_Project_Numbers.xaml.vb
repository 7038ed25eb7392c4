''' <summary>
''' Interaction logic for ReserveProjectNumbers.xaml
''' </summary>
Public Class ReserveProjectNumbers
End Class
