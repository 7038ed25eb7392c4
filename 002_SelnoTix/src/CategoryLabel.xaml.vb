Imports System.ComponentModel
Imports System.Windows.Controls
''' <summary>
''' Interaction logic for CategoryLabel.xaml
''' </summary>
Partial Public Class CategoryLabel
    Inherits UserControl

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        
        ' Add any initialization after the InitializeComponent() call.
    End Sub

End Class
