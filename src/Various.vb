' General helpers used across the program: string slicing and zero padding, three date layouts,
' path trimming and splitting, lookup of language-suffixed help files, byte-size text, text
' measuring and padding for a drawing font, doubling of SQL quotes, a remembered start folder,
' writing a UDL file, and checking and formatting a dotted 13-digit number. The functions keep no
' shared fields and build on each other. LSTR and RSTR go through NZ so that Nothing acts as an
' empty string, and CutPath, DT19 and the folder logic rely on them and on LZ. The help lookups
' share GetUserLanguage's one-letter codes and try the fixed order e, f, g, i. GetStartFolder
' keeps state between runs in a text file two folder levels above the user's local application
' data path.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Module Various

    Public Function LSTR(ByVal str As String, ByVal length As Integer) As String
        ' liefert die dargestellte Anzahl von Zeichen des Argumentes von links
        If length < 1 Then Return ""
        ' Left returns the whole string when length exceeds it, so LSTR("abc", 10) gives "abc".
        Return Left(NZ(str, ""), length)
    End Function

    Public Function RSTR(ByVal str As String, ByVal length As Integer) As String
        ' liefert die dargestellte Anzahl von Zeichen des Argumentes von rechts
        If length < 1 Then Return ""
        Return Right(NZ(str, ""), length)
    End Function

    ''' <summary>
    ''' Builds "dd.mm.yyyy hh:mm:ss". Each part except the year is padded to two digits through LZ,
    ''' so the day 7 becomes "07". The dt argument must convert to a Date for Day, Month and the
    ''' other functions.
    ''' </summary>
    Public Function DT19(ByVal dt As Object) As String
        Dim str As String

        str = Various.LZ(2, Day(dt)) & "." & Various.LZ(2, Month(dt)) & "." & Year(dt) &
            " " & Various.LZ(2, Hour(dt)) & ":" & Various.LZ(2, Minute(dt)) & ":" & Various.LZ(2, Second(dt))

        Return str
    End Function

    Public Function DTL(ByVal dt As String, ByVal length As Int16) As String
        Return Various.LSTR(dt, length)
    End Function

    ''' <summary>
    ''' Example with cut 2 and "C:\a\b\c\": the trailing separator is dropped, each pass cuts back
    ''' to the last separator ("C:\a\b", then "C:\a"), and the separator is re-added, giving
    ''' "C:\a\". With cut 0 the path is only normalised to exactly one trailing separator.
    ''' </summary>
    Public Function CutPath(ByVal cut As Integer, ByVal path As String) As String
        ' liefert das in cut Backslash abgekürzte path

        Dim i As Integer
        Dim k As Integer
        Dim c As Char
        Dim newpath As String

        ' Dropping a trailing separator first makes each pass remove one whole folder name rather
        ' than an empty segment.
        If RSTR(path, 1) = System.IO.Path.DirectorySeparatorChar Then
            newpath = LSTR(path, Len(path) - 1)
        Else
            newpath = path
        End If


        For i = cut To 1 Step -1
            For k = Len(newpath) To 1 Step -1
                c = Mid(newpath, k, 1)
                ' Reaching a drive colon stops all further cutting. With cut 2, "C:\a" becomes
                ' "C:" on the first pass and returns "C:\" on the second.
                If c = ":" Then
                    newpath = LSTR(newpath, k) & System.IO.Path.DirectorySeparatorChar
                    Return newpath
                ElseIf c = System.IO.Path.DirectorySeparatorChar Then
                    ' The found separator is removed too, and Exit For moves on to the next level.
                    ' A string with no separator or colon passes unchanged.
                    newpath = LSTR(newpath, k - 1)
                    Exit For
                End If
            Next
        Next

        ' An empty result stays empty instead of becoming a lone separator.
        If newpath <> "" Then
            newpath = newpath & System.IO.Path.DirectorySeparatorChar
        End If
        Return newpath

    End Function

    Public Sub SplitPath(ByVal pathfile As String, ByRef path As String, ByRef file As String)
        ' returns the path and the file part. It is actually using system methods
        Try
            path = System.IO.Path.GetDirectoryName(pathfile) & System.IO.Path.DirectorySeparatorChar
            ' For a root like "C:\" or a bare file name the directory part is Nothing or empty,
            ' which concatenates to the bare separator; both give an empty path.
            If path = System.IO.Path.DirectorySeparatorChar Then
                path = ""
            End If
        Catch ex As Exception
            path = ""
        End Try
        Try
            ' The file part is computed independently, so an exception in the directory part still
            ' leaves a file name.
            file = System.IO.Path.GetFileName(pathfile)
        Catch ex As Exception
            file = ""
        End Try
    End Sub

    ''' <summary>
    ''' Nothing or an empty string gives False without touching the file system, and any exception
    ''' from the check is also reported as False.
    ''' </summary>
    Public Function IsPath(ByVal path As String) As Boolean
        Try
            If IsNothing(path) OrElse path.Length = 0 Then
                Return False
            End If
            Return Directory.Exists(path)
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same contract as IsPath, but for files: Nothing, empty input or an exception all give False.
    ''' </summary>
    Public Function IsFile(ByVal file As String) As Boolean
        Try
            If IsNothing(file) OrElse file.Length = 0 Then
                Return False
            End If
            Return System.IO.File.Exists(file)
        Catch ex As System.Exception
            Return False
        End Try
    End Function ' IsFile(ByVal file As String) as Boolean

    ''' <summary>
    ''' Nothing and DBNull are treated alike, so database fields and unset strings can both be
    ''' defaulted in one call.
    ''' </summary>
    Public Function NZ(ByVal test As Object, ByVal substitute As Object) As Object
        ' returns a substitute if test yields nothing or DBNull

        If IsNothing(test) Then
            Return substitute
        ElseIf IsDBNull(test) Then
            Return substitute
        Else
            Return test
        End If
    End Function

    Public Function LZ(ByVal fill As Byte, ByVal nr As Int32) As String

        ' gibt Parameter nr als Zeichenkette mit führenden Nullen auf die Länge fill zurück
        ' Aufrufbeispiele: LZ(1,3)->"3"  LZ(2,3)->"03"  LZ(3,3.7)->"004" LZ(4, "123")->"0123"

        Dim reply As String = CStr(nr)
        ' Padding only lengthens the text, so a longer number is kept whole: LZ(2, 123) gives
        ' "123".
        While Len(reply) < fill
            reply = "0" & reply
        End While
        Return reply

    End Function

    ''' <summary>
    ''' Only the first two letters of the current culture name matter. "de-CH" maps to "G", and any
    ''' culture outside the four listed maps to "E". The letters returned are upper case.
    ''' </summary>
    Public Function GetUserLanguage() As Char
        Dim iso As String = Thread.CurrentThread.CurrentCulture.Name

        Select Case iso.Substring(0, 2)
            Case "en"
                Return "E"
            Case "de"
                Return "G"
            Case "fr"
                Return "F"
            Case "it"
                Return "I"
            Case Else
                Return "E"
        End Select

    End Function

    Public Function GetUserName() As String
        ' The principal policy must be set before reading CurrentPrincipal, or the cast to
        ' WindowsPrincipal on the next line would not find a Windows identity.
        System.AppDomain.CurrentDomain.SetPrincipalPolicy(System.Security.Principal.PrincipalPolicy.WindowsPrincipal)
        Dim u As String = UCase(CType(System.Threading.Thread.CurrentPrincipal, System.Security.Principal.WindowsPrincipal).Identity.Name)
        Dim v As String

        Dim s As String() = u.Split("\"c)
        For Each v In s
            u = v
        Next
        u = u.ToUpper
        Return u
    End Function

    ''' <summary>
    ''' If the given name exists it is returned unchanged. Otherwise the second-to-last dot part is
    ''' treated as a language letter and swapped in the order e, f, g, i: for "manual.x.pdf" the
    ''' candidates are manual.e.pdf, manual.f.pdf, manual.g.pdf and manual.i.pdf, and the first that
    ''' exists wins.
    ''' </summary>
    Public Function GetUserFile(ByVal file As String) As String
        ' file could be natural language based: chooses from eg 'file.e.doc'
        Dim i As Integer

        If IsFile(file) Then
            Return file
        Else
            Dim t As String() = file.Split("."c)
            Try
                Dim ext As String = "." & t(t.Length - 1)
                Dim lang As String = t(t.Length - 2).ToLower

                Dim path As String = ""
                ' Rebuilds every part before the language letter, each followed by its dot, so
                ' names containing further dots keep them.
                For i = 1 To t.Length - 2
                    path = path & t(i - 1) & "."
                Next

                Dim q As String = "e,f,g,i"
                Dim s As String() = q.Split(",")
                For Each q In s
                    If IsFile(path & q & ext) Then
                        Return path & q & ext
                    End If
                Next
            Catch ex As Exception
            End Try
            ' Also reached when no candidate exists, or when a name without a dot makes the index
            ' t.Length - 2 fail.
            Return file
        End If
    End Function

    ''' <summary>
    ''' Returns path\appname.&lt;letter&gt;.pdf, preferring the user's language. When that file is
    ''' missing, the letters e, f, g and i are tried in turn. If none exists, exp still holds the
    ''' last candidate, the ".i.pdf" name.
    ''' </summary>
    Public Function PDF4Program(ByVal path As String, ByVal appname As String) As String ' it is used to conventions 
        Dim lang As String = GetUserLanguage()
        Dim exp As String

        path = path.Trim
        Try
            ' An empty path makes Substring throw, and the catch then returns an empty string.
            If path.Substring(path.Length - 1, 1) <> System.IO.Path.DirectorySeparatorChar Then
                path = path & System.IO.Path.DirectorySeparatorChar
            End If
            appname = path & appname & "."
            ' GetUserLanguage returns an upper-case letter, and lowering it matches the lower-case
            ' candidate list.
            lang = lang.ToLower
            exp = appname & lang & ".pdf"

            If Not IsFile(exp) Then
                Dim s As String
                Dim q As String = "e,f,g,i"
                For Each s In q.Split(",")
                    exp = appname & s & ".pdf"
                    If IsFile(exp) Then
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            exp = ""
        End Try
        Return exp
    End Function

    ''' <summary>
    ''' Opens app.&lt;letter&gt;.pdf using GetUserLanguage's letter as returned. If starting it
    ''' throws, the ".g.pdf" file is opened instead.
    ''' </summary>
    Public Sub Help(ByVal app As String) ' it is used to conventions 
        Try
            Process.Start(app & "." & GetUserLanguage() & ".pdf")
        Catch ex As Exception
            Process.Start(app & ".g.pdf")
        End Try
    End Sub

    Public Function DecimalBytes2String(ByVal size As Int64) As String
        Dim d As Decimal
        Dim e As String

        ' Everything below one million is shown in KB, so 500 bytes becomes "0.5 KB". 1,500,000
        ' falls into the MB branch and gives "1.5 MB".
        If size < 1000.0 * 1000 Then
            d = CDec(size / 1000)
            e = " KB"
        ElseIf size < 1000.0 * 1000 * 1000 Then
            d = CDec(size / (1000.0 * 1000))
            e = " MB"
        ElseIf size < 1000.0 * 1000 * 1000 * 1000 Then
            d = CDec(size / (1000.0 * 1000 * 1000))
            e = " GB"
        ElseIf size < 1000.0 * 1000 * 1000 * 1000 * 1000 Then
            d = CDec(size / (1000.0 * 1000 * 1000 * 1000))
            e = " TB"
        ElseIf size < 1000.0 * 1000 * 1000 * 1000 * 1000 * 1000 Then
            d = CDec(size / (1000.0 * 1000 * 1000 * 1000 * 1000))
            e = " PB"
        ElseIf size < 1000.0 * 1000 * 1000 * 1000 * 1000 * 1000 * 1000 Then
            d = CDec(size / (1000.0 * 1000 * 1000 * 1000 * 1000 * 1000))
            e = " EB"
        ElseIf size < 1000.0 * 1000 * 1000 * 1000 * 1000 * 1000 * 1000 * 1000 Then
            d = CDec(size / (1000.0 * 1000 * 1000 * 1000 * 1000 * 1000 * 1000))
            e = " ZB"
        Else
            d = CDec(size / (1000.0 * 1000 * 1000 * 1000 * 1000 * 1000 * 1000 * 1000))
            e = " YB"
        End If
        ' Math.Round uses banker's rounding by default, and concatenating the number uses the
        ' current culture's decimal separator.
        e = Math.Round(d, 1) & e

        Return e
    End Function

    Public Function BinaryBytes2String(ByVal size As Int64) As String
        Dim d As Decimal
        Dim e As String

        ' Same scheme as DecimalBytes2String with powers of 1024. For example, 1,572,864 bytes is
        ' below 1024^3 and gives "1.5 MiB".
        If size < 1024.0 * 1024 Then
            d = CDec(size / 1024)
            e = " KiB"
        ElseIf size < 1024.0 * 1024 * 1024 Then
            d = CDec(size / (1024.0 * 1024))
            e = " MiB"
        ElseIf size < 1024.0 * 1024 * 1024 * 1024 Then
            d = CDec(size / (1024.0 * 1024 * 1024))
            e = " GiB"
        ElseIf size < 1024.0 * 1024 * 1024 * 1024 * 1024 Then
            d = CDec(size / (1024.0 * 1024 * 1024 * 1024))
            e = " TiB"
        ElseIf size < 1024.0 * 1024 * 1024 * 1024 * 1024 * 1024 Then
            d = CDec(size / (1024.0 * 1024 * 1024 * 1024 * 1024))
            e = " PiB"
        ElseIf size < 1024.0 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024 Then
            d = CDec(size / (1024.0 * 1024 * 1024 * 1024 * 1024 * 1024))
            e = " EiB"
        ElseIf size < 1024.0 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024 Then
            d = CDec(size / (1024.0 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024))
            e = " ZiB"
        Else
            d = CDec(size / (1024.0 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024))
            e = " YiB"
        End If
        e = Math.Round(d, 1) & e

        Return e
    End Function

    Public Sub FillText(ByRef f As System.Drawing.Font, ByRef t1 As String, ByVal t2 As String, ByVal ep2 As Single)
        ' to fill t1 starting at the end of t1, with blanks until the easypoint ep2 reaches the end of t2
        Dim s1, s2, s3 As SizeF
        Dim width As Single

        ' Example: if t1 is 40 wide, t2 is 30, a space is 5 and ep2 is 100, six spaces are added
        ' until the estimated width reaches 70. Appending t2 then ends it near 100. If t1 is
        ' already too wide, t2 is appended with no spaces.
        s1 = MeasureString(t1, f)
        s2 = MeasureString(t2, f)
        s3 = MeasureString(" ", f)
        width = s1.Width
        While width < ep2 - s2.Width
            t1 = t1 & " "
            ' The width is estimated by adding one space's width per step instead of re-measuring
            ' the growing string.
            width = width + s3.Width
        End While
        t1 = t1 & t2
    End Sub

    ''' <summary>
    ''' A 1x1 bitmap exists only to supply a Graphics object for measuring. The font is rebuilt from
    ''' f's name and size alone, so style settings of f do not enter the measurement.
    ''' </summary>
    Public Function MeasureString(ByVal t As String, ByRef f As System.Drawing.Font) As System.Drawing.SizeF
        ' Die Größe einer Textfläche
        ' Schriftart und Größe für den Text
        Dim font As New System.Drawing.Font(f.Name, f.Size)

        ' Erstellen eines temporären Bildes
        Dim bmp As New System.Drawing.Bitmap(1, 1)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)

        ' Größe für den übergebenen Text ermitteln
        Dim strsize As System.Drawing.SizeF = g.MeasureString(t, font)

        ' Ressourcen freigeben
        g.Dispose()
        bmp.Dispose()
        font.Dispose()

        Return strsize
    End Function

    Public Function Quote39(ByVal sql As String) As String

        ' Text without a single quote is returned as is. Otherwise each quote is doubled for use
        ' inside a SQL string literal, for example it's becomes it''s.
        If InStr(1, sql, "'") = 0 Then
            Return sql
        Else
            Quote39 = ""
            For i As Integer = 1 To Len(sql)
                Dim c As String = Mid(sql, i, 1)
                Quote39 = Quote39 & c
                If c = "'"c Then Quote39 = Quote39 & c
            Next i
        End If

    End Function ' Quote39(ByVal sql As String) As String

    Public Function GetStartFolder(ByVal msg As String, ByVal product As String) As String
        Dim start As String = ""
        ' CutPath(2, …) climbs two levels above the user's local application data folder.
        ' CutPath(0, …) then only ensures a trailing separator before the product file name is
        ' added.
        Dim path As String = CutPath(2, Application.LocalUserAppDataPath)
        Dim fn As String = CutPath(0, path) & product & ".txt"
        Dim dlg As FolderBrowserDialog

        dlg = New FolderBrowserDialog
        dlg.Description = product
        dlg.ShowNewFolderButton = False

        ' The first line of the file is reused only if it ends with the product name, compared
        ' case-insensitively. Otherwise the file is deleted and the user is asked again.
        If IsFile(fn) Then ' already exist
            Using reader As StreamReader = New StreamReader(fn)
                start = reader.ReadLine
            End Using
            Try
                If RSTR(start, dlg.Description.Length).ToLower = dlg.Description.ToLower Then
                    Return start
                End If
            Catch ex As Exception
            End Try
            IO.File.Delete(fn)
        End If
        MsgBox(msg)
        If dlg.ShowDialog() = DialogResult.OK Then
            start = dlg.SelectedPath
            ' The chosen folder must exist and contain the separator plus the product name, or the process
            ' is ended at once. On Cancel, start keeps its old value and is still written.
            If Not IsPath(start) OrElse Not start.ToLower.Contains(System.IO.Path.DirectorySeparatorChar & dlg.Description.ToLower) Then
                Process.GetCurrentProcess.Kill()
            End If
        End If

        ' Create or overwrite the file. 
        Using fs As FileStream = File.Create(fn)
            fs.Close()
        End Using

        My.Computer.FileSystem.WriteAllText(fn, start, True)

        Return start
    End Function

    Public Sub CreateUDL(ByVal udl As String, ByVal param As String, Optional ByVal catalog As String = "", Optional ByVal source As String = "")
        Dim s As String
        Dim w() As Byte

        ' "&1" and "&2" in the connection template are placeholders for the catalog and the data
        ' source.
        param = param.Replace("&1", catalog)
        param = param.Replace("&2", source)

        Dim stream As FileStream = New FileStream(udl, FileMode.Create, FileAccess.Write)

        Dim writer As BinaryWriter
        writer = New BinaryWriter(stream)
        ' The two bytes 255 and 254 form the little-endian UTF-16 byte order mark, matching the
        ' Encoding.Unicode bytes written after them.
        writer.Write(CByte(255))
        writer.Write(CByte(254))

        s = "[oledb]" & vbCrLf
        w = Encoding.Unicode.GetBytes(s)
        writer.Write(w)

        s = "; Everything after this line is an OLE DB initstring" & vbCrLf
        w = Encoding.Unicode.GetBytes(s)
        writer.Write(w)

        ' The connection string is written without a trailing line break.
        s = param
        w = Encoding.Unicode.GetBytes(s)
        writer.Write(w)

        writer.Close()
        stream.Close()
    End Sub

    ''' <summary>
    ''' Month and day are zero-padded to two digits (month 3 becomes "03"), while the year is used
    ''' as converted.
    ''' </summary>
    Public Function CD10(ByVal dt As Date) As String
        ' date as yyyy-mm-dd
        Dim s As String

        Dim y As String = CStr(dt.Year)
        Dim m As String = CStr(dt.Month)
        Dim d As String = CStr(dt.Day)
        If m.Length = 1 Then
            m = "0" & m
        End If
        If d.Length = 1 Then
            d = "0" & d
        End If

        s = y & "-" & m & "-" & d

        Return s
    End Function

    Public Function ND10(ByVal cd As String) As String
        ' yyyy-mm-dd as dd.mm.yyyy
        Dim s As String
        ' The input needs at least three dash-separated parts, or indexing t(2) throws. The parts
        ' are only reordered, not checked.
        Dim t As String() = cd.Split("-"c)

        s = t(2) & "." & t(1) & "." & t(0)

        Return s
    End Function

    Public Function CD19(ByVal dt As Date) As String
        ' Concerted date 2019-01-02 20:57:53
        Dim s As String

        ' Tools.CD10 supplies the date part. The time follows after one space, with each part
        ' padded to two digits.
        s = Tools.CD10(dt)

        Dim h As String = CStr(dt.Hour)
        Dim m As String = CStr(dt.Minute)
        Dim o As String = CStr(dt.Second)
        If h.Length = 1 Then
            h = "0" & h
        End If
        If m.Length = 1 Then
            m = "0" & m
        End If
        If o.Length = 1 Then
            o = "0" & o
        End If

        s = s & " " & h & ":" & m & ":" & o

        Return s
    End Function

    ''' <summary>
    ''' Accepts only four dot-separated groups of 3, 4, 4 and 2 characters with the first group
    ''' "756", which together must form a numeric 13-digit string.
    ''' </summary>
    Public Function Validate4SSN(ByVal ssn As String) As Boolean
        Dim teile() As String = ssn.Split("."c)
        If teile.Length <> 4 Then
            Return False
        End If
        If teile(0) <> "756" Then
            Return False
        End If
        If teile(1).Length <> 4 Then
            Return False
        End If
        If teile(2).Length <> 4 Then
            Return False
        End If
        If teile(3).Length <> 2 Then
            Return False
        End If
        ssn = teile(0) & teile(1) & teile(2) & teile(3)
        If Not IsNumeric(ssn) Then
            Return False
        End If

        ' Extrahiere die eine Prüfsumme
        Dim sum As Integer = 0
        Dim chk As Integer = Integer.Parse(ssn(ssn.Length - 1).ToString())

        ' Vorbereitung der Prüfsumme
        For i As Integer = ssn.Length - 2 To 0 Step -1
            Dim digit As Integer = Integer.Parse(ssn(i).ToString())
            ' Over the first twelve digits, even zero-based positions weigh 1 and odd positions
            ' weigh 3. The last digit is the check digit, and a weighted sum of 87 requires a
            ' check digit of 3 to reach a multiple of 10.
            sum += If((i Mod 2) = 0, digit, digit * 3)
        Next

        ' Ende der Prüfsumme
        Return ((sum + chk) Mod 10) = 0
    End Function

    Public Function Form4SSN(ByVal ssn As String) As String
        Dim t As String = ssn.Replace(".", "") ' demutation if .
        If t.Length <> 13 Then
            Return ssn
        End If
        Return t.Substring(0, 3) & "." & t.Substring(3, 4) & "." & t.Substring(7, 4) & "." & t.Substring(11, 2)
    End Function
End Module
