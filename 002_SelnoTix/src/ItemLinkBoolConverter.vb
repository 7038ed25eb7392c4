Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows an element only while the bound flag is True.
''' </summary>
Public Class ItemLinkBoolConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        ' CBool turns a Nothing value into False, so an unset flag collapses the element and frees
        ' its layout space rather than only hiding it.
        Return If(CBool(value), Visibility.Visible, Visibility.Collapsed)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' Only Visible maps back to True, so both Hidden and Collapsed give False.
        Return CType(value, Visibility) = Visibility.Visible
    End Function
End Class
