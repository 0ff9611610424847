''' <summary>
''' Checks how ParseCommandLine and ParseCommandFile turn text into Param/Value pairs. Named
''' KEY=VALUE entries keep their name, and bare values are numbered P1, P2 and so on. The inline
''' data pins down quoting, empty values and runs of spaces.
''' </summary>
Public Class CmdLineTests

    ' The parsed pairs after the empty placeholder at index 0, as Param=Value joined by " | ".
    Private Shared Function Pairs(ByVal arrArgs() As CmdLineArgs) As String
        Return String.Join(" | ", arrArgs.Skip(1).Select(Function(a) a.Param & "=" & a.Value))
    End Function

    ''' <summary>
    ''' Case four keeps a named key with an empty value. In case five, an '=' with no name before it
    ''' ends parsing, so OUTPUTFILE=y is dropped. Case six shows that two spaces yield an empty bare
    ''' value P2.
    ''' </summary>
    <Theory>
    <InlineData("a FORMAT = ARS b", "P1=a | FORMAT=ARS | P2=b")>
    <InlineData("INPUTPATH=""C:\my logs\*.tlg"" out", "INPUTPATH=C:\my logs\*.tlg | P1=out")>
    <InlineData("""C:\my logs\*.tlg"" out", "P1=C:\my logs\*.tlg | P2=out")>
    <InlineData("FORMAT=ARS OUTPUTFILE=", "FORMAT=ARS | OUTPUTFILE=")>
    <InlineData("FORMAT=ARS =x OUTPUTFILE=y", "FORMAT=ARS")>
    <InlineData("a  b", "P1=a | P2= | P3=b")>
    Public Sub ParseCommandLineSplitsNamedAndBareValues(ByVal sLine As String, ByVal sExpected As String)
        Assert.Equal(sExpected, Pairs(ParseCommandLine(sLine)))
    End Sub

    <Fact>
    Public Sub ParseCommandFileSkipsCommentsAndNumbersBareValuesPerLine()
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllLines(sFile, {"a b", "# c", "", "; d", "' e", "OUTPUTFILE=o f"})
        Try
            ' Bare-value numbering restarts on each line, so f on the last line is P1 again. Blank
            ' lines and lines starting with #, ; or ' add no pairs.
            Assert.Equal("P1=a | P2=b | OUTPUTFILE=o | P1=f", Pairs(ParseCommandFile(sFile)))
        Finally
            File.Delete(sFile)
        End Try
    End Sub

End Class
