' Prints a few of Tools' results for each command-line argument: a path or an AHV number.
Module Program
    Sub Main(ByVal args As String())
        For Each arg As String In args
            Dim folder As String = "", file As String = ""
            SplitPath(arg, folder, file)
            Dim exists As Boolean = IsFile(arg)
            Console.WriteLine(arg & ": folder """ & folder & """, file """ & file & """, is a file: " & exists)
            If exists Then
                Console.WriteLine("  size " & DecimalBytes2String(FileLen(arg)))
            Else
                Dim ahv As String = Form4SSN(arg)
                Console.WriteLine("  as AHV number " & ahv & ", valid: " & Validate4SSN(ahv))
            End If
        Next
    End Sub
End Module
