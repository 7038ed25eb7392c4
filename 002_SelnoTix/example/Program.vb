''' <summary>
''' Does the PDM host's part and no more: creates SelnoTix.Application and calls the member named
''' first on the command line (method or property, instance or Shared) with the other arguments,
''' then prints the result.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: SelnoTix.Example <member> [arguments...]")
            Return 2
        End If
        Try
            Dim app As New SelnoTix.Application()
            Dim kind = If(GetType(SelnoTix.Application).GetProperty(args(0)) Is Nothing, CallType.Method, CallType.Get)
            Console.WriteLine(CallByName(app, args(0), kind, args.Skip(1).Cast(Of Object).ToArray()))
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.GetBaseException().GetType().Name & ": " & ex.GetBaseException().Message)
            Return 1
        End Try
    End Function
End Module
