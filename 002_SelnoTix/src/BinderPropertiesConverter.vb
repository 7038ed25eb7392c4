Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows the property of a format that the ConverterParameter names after "OpenProperly" (Block, Separator, SeparatorCharacter, ElementOrder); a property the format hasn't shows as empty.
''' </summary>
Public Class BinderPropertiesConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        If IsNothing(value) Then Return ""
        Dim prop = value.GetType.GetProperty(System.Convert.ToString(parameter).Replace("OpenProperly", ""))
        Return If(IsNothing(prop), "", System.Convert.ToString(prop.GetValue(value)))
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
