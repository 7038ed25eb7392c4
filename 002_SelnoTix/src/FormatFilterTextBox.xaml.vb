Imports System.ComponentModel
Imports System.Windows.Controls
''' <summary>
''' Interaction logic for FormatFilterTextBox.xaml
''' </summary>
Partial Public Class FormatFilterTextBox
    Inherits UserControl

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
