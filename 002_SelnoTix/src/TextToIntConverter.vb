Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Checks the radio button whose ConverterParameter is the bound number; a checked button writes its number back.
''' </summary>
Public Class TextToIntConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        Return System.Convert.ToString(value) = System.Convert.ToString(parameter)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        If CBool(value) Then Return CInt(parameter)
        Return Binding.DoNothing
    End Function
End Class
