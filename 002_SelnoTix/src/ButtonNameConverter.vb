Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows a binder or format of the tree by its name.
''' </summary>
Public Class ButtonNameConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        ' TypeOf is False for Nothing, so Nothing skips this line; an ITopLevelObject is shown by
        ' its name member.
        If TypeOf value Is ITopLevelObject Then Return CType(value, ITopLevelObject).name
        ' Anything else shows its ToString text, and Nothing shows as empty text.
        Return If(IsNothing(value), "", value.ToString)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' Binding.DoNothing leaves the bound source unchanged, so the name display never writes
        ' back.
        Return Binding.DoNothing
    End Function
End Class
