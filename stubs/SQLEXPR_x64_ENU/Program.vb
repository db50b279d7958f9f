' Stand-in for SQLEXPR_x64_ENU.exe, the SQL Express 2008 R2 (64 bit) setup program, which can't be
' had here: it prints each switch it was started with, a line each, and exits with 0.
Module Program

    Sub Main(ByVal args As String())
        For Each switch As String In args
            Console.WriteLine("SQLEXPR_x64_ENU stand-in: " & switch)
        Next
    End Sub

End Module
