Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows a number as text; text that is not a whole number is not written back.
''' </summary>
Public Class TextToLongConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        Return System.Convert.ToString(value)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        Dim l As Long
        If Long.TryParse(System.Convert.ToString(value), l) Then Return l
        Return Binding.DoNothing
    End Function
End Class
