' Converts enum values to display text for WPF bindings and back, preferring each member's
' DescriptionAttribute text and falling back to the member name. Convert and ConvertBack wrap the
' two shared reflection helpers, GetEnumDescription and GetEnumFromDescription, and swallow their
' exceptions so the binding never sees one. ConvertBack produces an
' AssemblyDuplicationFallBackOptions value whatever enum Convert was given. InverseBoolConverter
' negates a Boolean in both directions and passes through anything CBool cannot read.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Data
Imports SharedCode


Public Class EnumConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
        As Object Implements IValueConverter.Convert
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Nothing input yields an empty string rather than Nothing.
        Dim enumvalue As String = ""
        If Not IsNothing(value) Then
            ' A non-enum value fails the implicit conversion to [Enum], and a value with no named
            ' member (such as an undefined number) makes GetField return Nothing; both throw here
            ' and end up on the ToString fallback.
            Try
                enumvalue = EnumConverter.GetEnumDescription(value)
            Catch ex As Exception
                enumvalue = ""
            End Try
            ' An empty Description also lands here, so a member declared with Description("")
            ' shows its name instead.
            If enumvalue = "" Then
                Try
                    enumvalue = value.ToString
                Catch ex As Exception
                End Try
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, enumvalue)
        Return enumvalue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
                                culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' NotSet survives only when value is Nothing or the lookup throws; an unmatched
        ' description instead yields the enum's zero value returned by GetEnumFromDescription.
        Dim enumvalue As AssemblyDuplicationFallBackOptions = AssemblyDuplicationFallBackOptions.NotSet
        If Not IsNothing(value) Then
            Try
                enumvalue = CType(EnumConverter.GetEnumFromDescription(Of AssemblyDuplicationFallBackOptions)(value.ToString), AssemblyDuplicationFallBackOptions)
            Catch ex As Exception
            End Try
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Return enumvalue
    End Function

    ''' <summary>
    ''' Returns the member whose Description equals desc ignoring case (both sides are upper-cased),
    ''' or the default of T when nothing matches or T is not an enum. The loop does not stop on a
    ''' hit, so if two members share a description the later field wins. A member without a
    ''' Description attribute is never matched, even by its own name.
    ''' </summary>
    Friend Shared Function GetEnumFromDescription(Of T)(ByVal desc As String)
        Log.TraceStart("EnumConverter", System.Reflection.MethodBase.GetCurrentMethod.ToString, desc.ToString)
        Dim _result As T
        _result = CType(Nothing, T)
        Dim _Type As Type = GetType(T)
        If _Type.IsEnum Then
            ' GetFields also returns the enum's instance value field, which carries no attribute
            ' and is skipped by the length check; GetValue(Nothing) works because the members are
            ' static.
            For Each Field As FieldInfo In _Type.GetFields
                Dim _DescriptionAttribute() As System.ComponentModel.DescriptionAttribute =
                        DirectCast(Field.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute),
                                                             False), System.ComponentModel.DescriptionAttribute())
                If _DescriptionAttribute.Length > 0 Then
                    If _DescriptionAttribute(0).Description.ToUpper = desc.ToUpper Then
                        _result = CType(Field.GetValue(Nothing), T)
                        Log.WriteDebug("Enum found: " & Field.Name, "EnumConverter",
                               System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    End If
                End If
            Next
        End If
        Log.TraceEnd("EnumConverter", System.Reflection.MethodBase.GetCurrentMethod.ToString, desc.ToString)
        Return _result
    End Function

    ''' <summary>
    ''' Reads the DescriptionAttribute of the constant's field; a member with Description("Keep
    ''' both") yields "Keep both", one without the attribute yields its name.
    ''' </summary>
    Friend Shared Function GetEnumDescription(ByVal EnumConstant As [Enum]) As String
        Log.TraceStart("EnumConverter", System.Reflection.MethodBase.GetCurrentMethod.ToString, EnumConstant.ToString)
        Dim Attrib() As System.ComponentModel.DescriptionAttribute =
                DirectCast(EnumConstant.GetType.GetField(EnumConstant.ToString).GetCustomAttributes(
                    GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
        Dim _description As String = EnumConstant.ToString
        If Attrib.Length > 0 Then
            _description = Attrib(0).Description
        End If
        Log.TraceEnd("EnumConverter", System.Reflection.MethodBase.GetCurrentMethod.ToString, EnumConstant.ToString & "|" & _description)
        Return _description
    End Function


End Class


''' <summary>
''' Both directions return the negation of CBool(value), so Nothing becomes True, "False" becomes
''' True, and a value CBool rejects, such as "abc", comes back unchanged.
''' </summary>
Public Class InverseBoolConverter
    Implements IValueConverter


    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert
        Try
            If CBool(value) = True Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return value
        End Try

    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        Try
            If CBool(value) = True Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return value
        End Try
    End Function

End Class
