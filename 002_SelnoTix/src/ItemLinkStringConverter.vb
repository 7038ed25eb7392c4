Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows the linked item as its text; Nothing shows as empty.
''' </summary>
Public Class ItemLinkStringConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        Return If(IsNothing(value), "", value.ToString)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
