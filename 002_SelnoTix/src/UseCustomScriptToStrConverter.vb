Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows a Boolean as TrueString or FalseString, and reads TrueString back as True.
''' </summary>
Public Class UseCustomScriptToStrConverter
    Implements IValueConverter

    ''' <summary>
    ''' Both texts can be set from XAML; the defaults match what Boolean.ToString gives.
    ''' </summary>
    Public Property TrueString As String = "True"
    Public Property FalseString As String = "False"

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        ' CBool turns a null source into False, so it shows FalseString.
        Return If(CBool(value), TrueString, FalseString)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' Only an exact match of TrueString reads back as True; FalseString and any other text
        ' give False.
        Return System.Convert.ToString(value) = TrueString
    End Function
End Class
