''' <summary>
''' Runs the built MergeTlogs.exe under Mono in a temporary folder, as a user does.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, and the program runs with
    ''' it as its working directory, so relative input and output paths resolve inside it.
    ''' </summary>
    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' Input logs go in a logs subfolder, so the working folder's own file list holds only
        ' outputs and command files.
        Directory.CreateDirectory(Path.Combine(m_sDir, "logs"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the logs and every output the run wrote.
        Directory.Delete(m_sDir, True)
    End Sub

    ' Arguments are split by Mono as a shell would, so paths with backslashes go in single quotes.
    Private Function Run(ByVal sArgs As String, ByRef sOutput As String) As Integer
        ' The program path is wrapped in double quotes so a location with spaces stays one
        ' argument; sArgs is appended unchanged.
        Dim psi As New ProcessStartInfo("mono", """" & GetType(CmdLineArgs).Assembly.Location & """ " & sArgs)
        psi.WorkingDirectory = m_sDir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        ' MONO_IOMAP=all lets Mono resolve the Windows-style backslash paths the tests pass.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Output is read to the end before WaitForExit, so a full pipe buffer cannot stall the
            ' child while the test waits for it to exit.
            sOutput = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Function LogPath(ByVal sName As String) As String
        Return Path.Combine(m_sDir, "logs", sName)
    End Function

    <Theory>
    <InlineData("")>
    <InlineData("/?")>
    Public Sub HelpPrintsUsage(ByVal sArgs As String)
        Dim sOut As String = ""
        ' Both no arguments and /? must exit with 0 and print the usage text.
        Assert.Equal(0, Run(sArgs, sOut))
        Assert.Contains("MERGETLOGS [CMDFILE=textfile]", sOut)
    End Sub

    <Fact>
    Public Sub TextMergeAppendsTrimmedNonBlankLines()
        ' After trimming, one.tlg has two non-blank lines and two.tlg has one, matching the counts
        ' in parentheses; skip.txt falls outside the *.tlg mask.
        File.WriteAllText(LogPath("one.tlg"), "  a1  " & vbCrLf & vbCrLf & "b1" & vbCrLf)
        File.WriteAllText(LogPath("two.tlg"), "a2" & vbLf & "   " & vbLf)
        File.WriteAllText(LogPath("skip.txt"), "x")
        ' merged.tlg already holds old, so the merge must append rather than overwrite.
        File.WriteAllText(Path.Combine(m_sDir, "merged.tlg"), "old" & vbLf)
        Dim sOut As String = ""

        Assert.Equal(0, Run("'.\logs\*.tlg' merged.tlg", sOut))

        Assert.Contains("Merged Tlog " & LogPath("one.tlg") & " into merged.tlg (2)", sOut)
        Assert.Contains("Merged Tlog " & LogPath("two.tlg") & " into merged.tlg (1)", sOut)
        ' Files are merged in the order the folder lists them.
        Assert.Contains(String.Join("|", File.ReadAllLines(Path.Combine(m_sDir, "merged.tlg"))), {"old|a1|b1|a2", "old|a2|a1|b1"})
    End Sub

    <Fact>
    Public Sub BinaryMergePadsEachFileTo256ByteBlocks()
        Dim abShort() As Byte = Enumerable.Repeat(CByte(7), 100).ToArray()
        Dim abFull() As Byte = Enumerable.Repeat(CByte(9), 256).ToArray()
        ' New Byte(155) has indexes 0 to 155, so 156 zero bytes bring the 100-byte file up to 256.
        Dim abPadded() As Byte = abShort.Concat(New Byte(155) {}).ToArray()
        File.WriteAllBytes(LogPath("short.dat"), abShort)
        File.WriteAllBytes(LogPath("full.dat"), abFull)
        Dim sOut As String = ""

        ' FORMAT is given in lower case here, while the error case below shows an unknown format
        ' echoed in upper case.
        Assert.Equal(0, Run("'.\logs\*.dat' out.bin FORMAT=ars", sOut))

        Assert.Contains("Merged Tlog " & LogPath("short.dat") & " into out.bin (3)", sOut)
        Assert.Contains("Merged Tlog " & LogPath("full.dat") & " into out.bin (8)", sOut)
        ' The output is compared as Base64 strings so Assert.Contains can accept either folder
        ' order.
        Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(Path.Combine(m_sDir, "out.bin"))),
                        {Convert.ToBase64String(abPadded.Concat(abFull).ToArray()), Convert.ToBase64String(abFull.Concat(abPadded).ToArray())})
    End Sub

    <Fact>
    Public Sub CommandFileSettingsOverrideTheCommandLine()
        File.WriteAllText(LogPath("one.tlg"), "a1")
        File.WriteAllLines(Path.Combine(m_sDir, "cmd.txt"),
                           {"INPUTPATH=.\logs\*.tlg", "OUTPUTFILE = cf.tlg", "", "# OUTPUTFILE=hash.tlg", "; OUTPUTFILE=semi.tlg", "' OUTPUTFILE=quote.tlg"})
        Dim sOut As String = ""

        Assert.Equal(0, Run("CMDFILE=cmd.txt OUTPUTFILE=line.tlg", sOut))

        ' The command file's OUTPUTFILE wins over OUTPUTFILE=line.tlg, so only cf.tlg is created,
        ' and the hash, semi and quote lines are skipped as comments.
        Assert.Equal({"cf.tlg", "cmd.txt"}, Directory.GetFiles(m_sDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal({"a1"}, File.ReadAllLines(Path.Combine(m_sDir, "cf.tlg")))
    End Sub

    ' Mono passes an argument with a space to the program in double quotes, as typed on Windows.
    <Fact>
    Public Sub QuotedPathsWithSpacesAreMerged()
        Directory.CreateDirectory(Path.Combine(m_sDir, "my logs"))
        File.WriteAllText(Path.Combine(m_sDir, "my logs", "one.tlg"), "a1")
        File.WriteAllLines(Path.Combine(m_sDir, "cmd.txt"), {"INPUTPATH="".\my logs\*.tlg"" OUTPUTFILE=""cf out.tlg"""})
        Dim sOut As String = ""

        ' Single quotes keep each spaced path one argument, while the command-file run relies on
        ' the parser's own double-quote handling.
        Assert.Equal(0, Run("'.\my logs\*.tlg' 'line out.tlg'", sOut))
        Assert.Equal(0, Run("CMDFILE=cmd.txt", sOut))

        Assert.Equal({"a1"}, File.ReadAllLines(Path.Combine(m_sDir, "line out.tlg")))
        Assert.Equal({"a1"}, File.ReadAllLines(Path.Combine(m_sDir, "cf out.tlg")))
    End Sub

    <Theory>
    <InlineData("'.\nodir\*.tlg' out.tlg", "Error ! Invalid input path .\nodir\*.tlg")>
    <InlineData("'.\logs\*.xyz' out.tlg", "Error ! File not found .\logs\*.xyz")>
    <InlineData("'.\logs\*.tlg' out.tlg FORMAT=foo", "Error ! Invalid format FOO")>
    <InlineData("CMDFILE=none.txt", "Error ! Could not find file")>
    <InlineData("'.\logs\*.tlg' OUTPUTFILE=", "Error ! ")>
    Public Sub ErrorsEndWithMessageAndExitCode1(ByVal sArgs As String, ByVal sMessage As String)
        ' Each case runs with one.tlg present, so only the argument under test can fail; the last
        ' case checks just the error prefix for an empty OUTPUTFILE.
        File.WriteAllText(LogPath("one.tlg"), "a1")
        Dim sOut As String = ""
        Assert.Equal(1, Run(sArgs, sOut))
        Assert.Contains(sMessage, sOut)
    End Sub

End Class
