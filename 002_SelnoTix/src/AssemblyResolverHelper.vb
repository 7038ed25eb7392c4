''' <summary>
''' Maps a requested name to one of a fixed set of resolvers and returns the assembly that resolver
''' loads, or Nothing. ResolveThis first turns the name into an AsmNames member through GetAsmName.
''' ResolveFromEnum then creates the matching resolver and calls its Resolve. The useLogging flag is
''' passed down every step, so each one writes start and end trace entries only when the flag is
''' set.
''' </summary>
Friend Class AssemblyResolverHelper

#Region "enums"
    ''' <summary>
    ''' Member names are matched against assembly names. An underscore stands for a dot, so
    ''' GARVAREN_COMMON matches "GARVAREN.Common". Undefined means no resolver.
    ''' </summary>
    Private Enum AsmNames
        Undefined
        MwPdmApi
        NLog
        GARVAREN
        GARVAREN_COMMON
    End Enum
#End Region

#Region "private functions"
    Private Function ResolveFromEnum(aName As AsmNames, useLogging As Boolean) As System.Reflection.Assembly
        If useLogging Then
            SharedCode.Log.TraceStart([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, aName.ToString)
        End If
        Dim asm As System.Reflection.Assembly = Nothing
        Dim resolver As AssemblyResolver = Nothing
        ' Undefined has no Case, so resolver stays Nothing and the method returns Nothing without
        ' calling anything.
        Select Case aName
            Case AsmNames.MwPdmApi
                resolver = New DaldeRioPdmApi_AsmResolver
            Case AsmNames.NLog
                resolver = New NLog_AsmResolver
            Case AsmNames.GARVAREN
                resolver = New GARVAREN_AsmResolver
            Case AsmNames.GARVAREN_COMMON
                resolver = New GarvarenCommon_AsmResolver
        End Select

        If Not IsNothing(resolver) Then
            asm = resolver.Resolve(useLogging)
        End If
        If useLogging Then
            If IsNothing(asm) Then
                SharedCode.Log.TraceEnd([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, aName.ToString & "|Not Resolved")
            Else
                SharedCode.Log.TraceEnd([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, aName.ToString & "|Resolved")
            End If
        End If
        Return asm
    End Function
    Private Function GetAsmName(asmName As String, useLogging As Boolean) As AsmNames
        If useLogging Then
            SharedCode.Log.TraceStart([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, asmName.ToString)
        End If
        ' Starts as Undefined, so a name that matches no member reports Undefined.
        Dim result As AsmNames = AsmNames.Undefined
        Dim itms As List(Of AsmNames) = [Enum].GetValues(GetType(AsmNames)).Cast(Of AsmNames).ToList
        For Each itm As AsmNames In itms
            ' The first test compares both sides uppercased. The second replaces underscores with
            ' dots in the member name and compares that to the uppercased input, so
            ' "garvaren.common" becomes "GARVAREN.COMMON" and matches GARVAREN_COMMON. The first
            ' match in enum order wins.
            If itm.ToString.ToUpper = asmName.ToUpper Or itm.ToString.Replace("_", ".") = asmName.ToUpper Then
                result = itm
                Exit For
            End If
        Next
        If useLogging Then
            SharedCode.Log.TraceEnd([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, asmName.ToString & "|" & result.ToString)
        End If
        Return result
    End Function
#End Region

#Region "internal functions"
    Friend Function ResolveThis(asmName As String, useLogging As Boolean) As System.Reflection.Assembly
        If useLogging Then
            SharedCode.Log.TraceStart([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, asmName)
        End If
        Dim asm As System.Reflection.Assembly = Nothing

        Dim iName As AsmNames = GetAsmName(asmName, useLogging)
        ' Unknown names fall back to Undefined and skip resolution. The input "undefined" also
        ' matches the Undefined member and ends the same way.
        If iName <> AsmNames.Undefined Then
            asm = ResolveFromEnum(iName, useLogging)
        End If

        If useLogging Then
            If IsNothing(asm) Then
                SharedCode.Log.TraceEnd([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, asmName & "|Not Resolved")
            Else
                SharedCode.Log.TraceEnd([GetType].FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, asmName & "|Resolved")
            End If
        End If
        Return asm
    End Function

#End Region

End Class
