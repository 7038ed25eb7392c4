Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows a list of texts as one comma-separated line.
''' </summary>
Public Class TextListDisplayConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        ' A null list shows as an empty line rather than as nothing.
        If IsNothing(value) Then Return ""
        ' String.Join turns each item into text with ToString, so {"A", "B"} shows as "A, B".
        Return String.Join(", ", CType(value, IEnumerable).Cast(Of Object))
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' The joined line is never split back into a list.
        Return Binding.DoNothing
    End Function
End Class
