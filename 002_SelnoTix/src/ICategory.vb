Imports System.ComponentModel

''' <summary>
''' A category of the PDM's category tree, as shown in the format options.
''' </summary>
Friend Interface ICategory
    Inherits INotifyPropertyChanged
    Property Name As String
    Property SubTree As Long
    Sub OnPropertyChanged(PropertyName As String)
End Interface
