' One test for each job of module Various, called through Tools.dll as a program calls it.
Public Class VariousTests

    ' A new temporary folder holding the named files.
    Private Shared Function NewFolder(ByVal ParamArray files As String()) As String
        ' A GUID in "N" format gives a unique folder name of 32 hex digits without hyphens, so
        ' tests never share or collide on a folder.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each name As String In files
            ' Each file holds its own name as text, so no created file is empty.
            System.IO.File.WriteAllText(Path.Combine(folder, name), name)
        Next
        Return folder
    End Function

    Private Shared Sub SetCulture(ByVal name As String)
        ' The culture stays on this thread until it is set again, so each test that depends on
        ' language or number format sets its own.
        Thread.CurrentThread.CurrentCulture = New CultureInfo(name)
    End Sub

    <Fact>
    Public Sub LstrAndRstrCutFromLeftAndRight()
        Assert.Equal("ab", LSTR("abcd", 2))
        Assert.Equal("cd", RSTR("abcd", 2))
        ' Nothing and a count of zero or less both give an empty string instead of throwing.
        Assert.Equal("", LSTR(Nothing, 2))
        Assert.Equal("", RSTR(Nothing, 2))
        Assert.Equal("", LSTR("abcd", 0))
        Assert.Equal("", RSTR("abcd", -1))
    End Sub

    <Fact>
    Public Sub DateTextsShowOneDate()
        Dim d As New Date(2019, 1, 2, 20, 57, 53)
        Assert.Equal("02.01.2019 20:57:53", DT19(d))
        Assert.Equal("2019-01-02 20:57:53", CD19(d))
        Assert.Equal("2019-01-02", CD10(d))
        Assert.Equal("02.01.2019", ND10("2019-01-02"))
        ' DTL with 10 keeps the first ten characters of the DT19 text, which is the date part.
        Assert.Equal("02.01.2019", DTL(DT19(d), 10))
    End Sub

    <Fact>
    Public Sub CutPathDropsFolders()
        ' The count drops that many trailing folders and keeps the trailing slash; without a
        ' trailing slash the last segment still counts as a folder, so "/a/b/c" less 2 gives
        ' "/a/".
        Assert.Equal("/a/b/", CutPath(1, "/a/b/c/"))
        Assert.Equal("/a/", CutPath(2, "/a/b/c"))
        ' A count of zero returns the path unchanged when it already ends in a slash, and
        ' otherwise adds the slash.
        Assert.Equal("/a/b/c/", CutPath(0, "/a/b/c/"))
        Assert.Equal("/a/b/c/", CutPath(0, "/a/b/c"))
    End Sub

    <Fact>
    Public Sub SplitPathGivesFolderAndFile()
        Dim folder As String = Nothing, file As String = Nothing
        ' The folder keeps its trailing separator, and a bare name gives an empty folder.
        SplitPath("/tmp/docs/file.txt", folder, file)
        Assert.Equal("/tmp/docs/", folder)
        Assert.Equal("file.txt", file)
        SplitPath("file.txt", folder, file)
        Assert.Equal("", folder)
        Assert.Equal("file.txt", file)
    End Sub

    <Fact>
    Public Sub IsPathAndIsFileTellWhatExists()
        Dim folder As String = NewFolder("a.txt")
        Dim file As String = Path.Combine(folder, "a.txt")
        Assert.True(IsPath(folder))
        Assert.True(IsFile(file))
        Assert.False(IsPath(Path.Combine(folder, "missing")))
        Assert.False(IsFile(Path.Combine(folder, "missing.txt")))
        ' Empty and Nothing paths return False rather than throwing.
        Assert.False(IsPath(""))
        Assert.False(IsFile(Nothing))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub NzSubstitutesMissingValues()
        Assert.Equal("x", NZ(Nothing, "x"))
        ' DBNull counts as missing, just like Nothing.
        Assert.Equal(0, NZ(DBNull.Value, 0))
        Assert.Equal(5, NZ(5, 0))
    End Sub

    <Fact>
    Public Sub LzPadsWithoutCutting()
        ' The number is padded with zeros to the width, and a wider number is kept whole.
        Assert.Equal("03", LZ(2, 3))
        Assert.Equal("123", LZ(2, 123))
    End Sub

    <Fact>
    Public Sub GetUserLanguageGivesTheLetter()
        ' Each entry is "culture:letter"; es-ES expecting E shows that an unlisted language gets
        ' the same letter as English.
        For Each pair As String In {"en-US:E", "de-CH:G", "fr-CH:F", "it-CH:I", "es-ES:E"}
            SetCulture(pair.Split(":"c)(0))
            Assert.Equal(pair.Split(":"c)(1)(0), GetUserLanguage())
        Next
    End Sub

    <Fact>
    Public Sub GetUserNameGivesTheLoginName()
        Assert.Equal(Environment.UserName.ToUpper(), GetUserName())
    End Sub

    <Fact>
    Public Sub GetUserFileFindsALanguageVariant()
        Dim folder As String = NewFolder("help.f.pdf", "help.i.pdf")
        Assert.Equal(Path.Combine(folder, "help.i.pdf"), GetUserFile(Path.Combine(folder, "help.i.pdf")))
        ' No German variant exists, so the existing French one is returned; with no variant at
        ' all, the requested path comes back unchanged.
        Assert.Equal(Path.Combine(folder, "help.f.pdf"), GetUserFile(Path.Combine(folder, "help.g.pdf")))
        Assert.Equal(Path.Combine(folder, "none.g.pdf"), GetUserFile(Path.Combine(folder, "none.g.pdf")))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Pdf4ProgramFindsTheHelpFile()
        Dim folder As String = NewFolder("App.f.pdf", "App.g.pdf")
        SetCulture("de-CH")
        Assert.Equal(Path.Combine(folder, "App.g.pdf"), PDF4Program(folder, "App"))
        SetCulture("it-CH")
        ' With no Italian file, it-CH falls back to the French file.
        Assert.Equal(Path.Combine(folder, "App.f.pdf"), PDF4Program(folder, "App"))
        Assert.Equal("", PDF4Program("", "App"))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub HelpStartsTheCulturesFileElseTheGermanOne()
        ' Mono starts no document here, so executable scripts stand in for the PDF files.
        Dim folder As String = NewFolder()
        Dim log As String = Path.Combine(folder, "log")
        For Each name As String In {"App.F.pdf", "App.g.pdf"}
            ' Each script appends its own file name to the log, so the log records which file Help
            ' started.
            System.IO.File.WriteAllText(Path.Combine(folder, name), "#!/bin/sh" & vbLf & "basename ""$0"" >> '" & log & "'" & vbLf)
            ' WaitForExit makes sure the execute bit is set before Help tries to start the file.
            Process.Start("chmod", "+x '" & Path.Combine(folder, name) & "'").WaitForExit()
        Next
        SetCulture("fr-CH")
        Help(Path.Combine(folder, "App"))
        SetCulture("it-CH")
        Help(Path.Combine(folder, "App"))
        Dim waited As Integer = 0
        ' The started processes run asynchronously, so the test polls every 100 ms for two log
        ' lines, for up to 10 seconds.
        While (Not System.IO.File.Exists(log) OrElse System.IO.File.ReadAllLines(log).Length < 2) AndAlso waited < 10000
            Thread.Sleep(100)
            waited += 100
        End While
        Dim started As String() = System.IO.File.ReadAllLines(log)
        ' The two processes may write in either order, so sorting makes the comparison independent
        ' of order.
        Array.Sort(started)
        Assert.Equal({"App.F.pdf", "App.g.pdf"}, started)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub SizesReadAsText()
        ' en-US fixes "." as the decimal mark; decimal sizes divide by 1000 (500 gives 0.5 KB),
        ' binary sizes by 1024 (1048576 gives 1 MiB).
        SetCulture("en-US")
        Assert.Equal("0.5 KB", DecimalBytes2String(500))
        Assert.Equal("1.5 MB", DecimalBytes2String(1500000))
        Assert.Equal("5 GB", DecimalBytes2String(5000000000))
        Assert.Equal("1 MiB", BinaryBytes2String(1048576))
        Assert.Equal("5 GiB", BinaryBytes2String(5368709120))
    End Sub

    <Fact>
    Public Sub FillTextPadsToTheWidth()
        Dim f As New Font(FontFamily.GenericMonospace, 10)
        ' The width of one blank serves as the tolerance for the padded width.
        Dim blank As Single = MeasureString(" ", f).Width
        Dim t1 As String = "Name"
        ' FillText changes t1 in place, putting blanks between the text and the separator until
        ' the text nears the target width.
        FillText(f, t1, ":", 200)
        Assert.StartsWith("Name ", t1)
        Assert.EndsWith(" :", t1)
        Assert.InRange(MeasureString(t1, f).Width, 200 - 2 * blank, 200 + 2 * blank)
        t1 = "A text that is already wide"
        ' Text already wider than the target gets the separator appended with no blanks.
        FillText(f, t1, ":", 10)
        Assert.Equal("A text that is already wide:", t1)
    End Sub

    <Fact>
    Public Sub Quote39DoublesSingleQuotes()
        Assert.Equal("O''Hara", Quote39("O'Hara"))
        Assert.Equal("Hara", Quote39("Hara"))
        ' Nothing passes through as Nothing instead of becoming an empty string.
        Assert.Null(Quote39(Nothing))
    End Sub

    <Fact>
    Public Sub GetStartFolderReturnsTheStoredFolder()
        ' Needs a display (xvfb-run -s -noreset): the function creates its folder dialog before it reads the file.
        Dim product As String = "ToolsTestProduct"
        Dim folder As String = Path.Combine(Path.GetTempPath(), product)
        ' The stored-folder file sits in LocalUserAppDataPath with its last two folders dropped,
        ' named after the product with ".txt".
        Dim fn As String = CutPath(2, System.Windows.Forms.Application.LocalUserAppDataPath) & product & ".txt"
        ' The line ending is written but is not part of the expected result.
        System.IO.File.WriteAllText(fn, folder & vbLf)
        Try
            Assert.Equal(folder, GetStartFolder("Please choose the folder", product))
        Finally
            System.IO.File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub CreateUdlWritesAUnicodeLinkFile()
        Dim folder As String = NewFolder()
        Dim udl As String = Path.Combine(folder, "db.udl")
        ' &1 and &2 are replaced by the following arguments, in order.
        CreateUDL(udl, "Provider=SQLOLEDB;Initial Catalog=&1;Data Source=&2", "Shop", "Server1")
        Dim bytes As Byte() = System.IO.File.ReadAllBytes(udl)
        ' 255, 254 is the UTF-16 little-endian byte order mark; the text after it is decoded as
        ' Unicode.
        Assert.Equal(New Byte() {255, 254}, bytes.Take(2).ToArray())
        Assert.Equal("[oledb]" & vbCrLf & "; Everything after this line is an OLE DB initstring" & vbCrLf &
                     "Provider=SQLOLEDB;Initial Catalog=Shop;Data Source=Server1",
                     System.Text.Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub AhvNumbersAreFormattedAndChecked()
        ' Thirteen digits are grouped 3.4.4.2.
        Assert.Equal("756.1234.5678.97", Form4SSN("7561234567897"))
        Assert.True(Validate4SSN("756.1234.5678.97"))
        Assert.False(Validate4SSN("756.1234.5678.98"))
        Assert.False(Validate4SSN("757.1234.5678.97"))
        ' Validation accepts only the dotted form, and a changed prefix or last digit also fails.
        Assert.False(Validate4SSN("7561234567897"))
        ' Input that is not thirteen digits is returned unformatted.
        Assert.Equal("12345", Form4SSN("12345"))
    End Sub

End Class
