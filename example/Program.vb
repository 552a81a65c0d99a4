' Prints a few of Tools' results for each command-line argument: a path or an AHV number.
Module Program
    Sub Main(ByVal args As String())
        For Each arg As String In args
            Dim folder As String = "", file As String = ""
            SplitPath(arg, folder, file)
            Console.WriteLine(arg & ": folder """ & folder & """, file """ & file & """, is a file: " & IsFile(arg))
            If IsFile(arg) Then
                Console.WriteLine("  size " & DecimalBytes2String(FileLen(arg)))
            Else
                Console.WriteLine("  as AHV number " & Form4SSN(arg) & ", valid: " & Validate4SSN(Form4SSN(arg)))
            End If
        Next
    End Sub
End Module
