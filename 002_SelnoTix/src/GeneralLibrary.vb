''' <summary>
''' Shared helpers. They find the 32-bit Program Files folder and the Dalderio shared folder beneath
''' it, count a character in a string, test whether a number is even, and check for or remove
''' substrings. Most of them write trace start and end entries through SharedCode.Log with their
''' arguments and result.
''' </summary>
Friend Class GeneralLibrary

    Friend Shared Function GetProgramFilesX86Dir() As String
        SharedCode.Log.TraceStart("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim myProgramFilesX86Dir As String = ""
        ' A 64-bit process has IntPtr.Size 8. A 32-bit process on 64-bit Windows sees
        ' PROCESSOR_ARCHITEW6432 set. In either case the x86 folder lives in ProgramFiles(x86),
        ' while on 32-bit Windows it is ProgramFiles.
        If (8 = IntPtr.Size) Or (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))) Then
            myProgramFilesX86Dir = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        Else
            myProgramFilesX86Dir = Environment.GetEnvironmentVariable("ProgramFiles")
        End If
        SharedCode.Log.TraceEnd("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, myProgramFilesX86Dir)
        Return myProgramFilesX86Dir
    End Function


    Friend Shared Function GetDaldeRioSharedFolder() As String
        SharedCode.Log.TraceStart("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' On 64-bit Windows this is typically C:\Program Files (x86)\Common Files\Dalderio\Shared.
        ' Path.Combine throws if the variable read above is missing.
        Dim mySharedFolder As String = IO.Path.Combine(GetProgramFilesX86Dir(), "Common Files", "Dalderio", "Shared")
        SharedCode.Log.TraceEnd("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, mySharedFolder)
        Return mySharedFolder
    End Function

    Friend Shared Function CountCharacter(myString As String, _
                                    myChar As Char) As Long

        SharedCode.Log.TraceStart("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, myString & "|" & myChar.ToString)

        CountCharacter = 0
        Dim i As Integer
        ' Compares one character at a time. For example, "a,b,c" with ',' gives 2. A Nothing
        ' string throws on Length.
        For i = 0 To myString.Length - 1
            If Convert.ToChar(myString.Substring(i, 1)) = myChar Then
                CountCharacter += 1
            End If
        Next
        SharedCode.Log.TraceEnd("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, myString & "|" & myChar.ToString & "|" & CountCharacter)
        Return CountCharacter

    End Function
    Friend Shared Function IsEven(i As Long) As Boolean
        SharedCode.Log.TraceStart("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, i)
        IsEven = False
        ' VB Mod keeps the sign of the dividend, so -3 Mod 2 is -1 and gives False, while -4 gives
        ' True.
        If i Mod 2 = 0 Then
            IsEven = True
        End If
        SharedCode.Log.TraceEnd("SelnoTix.GeneralLibrary", System.Reflection.MethodBase.GetCurrentMethod.ToString, i & "|" & IsEven.ToString)
        Return IsEven
    End Function

    ''' <summary>
    ''' Returns a boxed Boolean and stops at the first match. An empty array gives False, and an
    ''' empty string in the array matches any s.
    ''' </summary>
    Friend Shared Function StringContainsValueInArray(s As String, a As String()) As Object
        StringContainsValueInArray = False
        For Each value As String In a
            If s.Contains(value) Then
                StringContainsValueInArray = True
                Exit For
            End If
        Next
        Return StringContainsValueInArray
    End Function
    Friend Shared Function RemoveCharactersInString(s As String, a As String()) As String
        RemoveCharactersInString = s
        For Each value As String In a
            ' Removals run in array order on the already-shortened text. For example, "abXc" with
            ' {"X","bc"} becomes "abc" and then "a". The result comes back through the function
            ' name.
            RemoveCharactersInString = RemoveCharactersInString.Replace(value, "")
        Next
    End Function

End Class
