Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Lists the items of a collection in alphabetical order of their names.
''' </summary>
Public Class SortAlphaConverter
    Implements IValueConverter

    ''' <summary>
    ''' Items are ordered by the text ButtonNameConverter gives each one, compared in the current
    ''' culture and ignoring case. A null source gives Nothing, and a new List is returned, so the
    ''' bound collection itself keeps its order.
    ''' </summary>
    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        If IsNothing(value) Then Return Nothing
        Return CType(value, IEnumerable).Cast(Of Object).OrderBy(Function(o) New ButtonNameConverter().Convert(o, GetType(String), Nothing, culture).ToString, StringComparer.CurrentCultureIgnoreCase).ToList
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' The sorted copy is for display only; returning Binding.DoNothing leaves the source as it
        ' was.
        Return Binding.DoNothing
    End Function
End Class
