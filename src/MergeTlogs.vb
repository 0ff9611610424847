' Command-line tool that appends every file matching an input path to one output file. Main calls
' GetCmdLineArgs to fill the module fields from the command line and an optional command file.
' ValidateParameters then derives the input directory and normalises the format, and only after
' that is a merge routine chosen. ProcessTlogFiles copies non-blank text lines, while
' ProcessTlogFilesA copies raw bytes padded to 256-byte blocks. Any exception ends the run with
' its message printed and exit code 1.
Imports System.IO
Imports Microsoft.VisualBasic
Imports System

Module MergeTlogs
    ''' <summary>
    ''' Passed to Dir to list the inputs, and ValidateParameters takes the directory part from it.
    ''' </summary>
    Dim m_sInputPath As String = ""
    ''' <summary>
    ''' Set by ValidateParameters, and file names returned by Dir are concatenated directly onto it.
    ''' </summary>
    Dim m_sInputDir As String = ""
    Dim m_sOutputFile As String = ""
    Dim m_sFormat As String = "" 'Trovato
    Dim m_bVerbose As Boolean = False

    Sub Main()

        Dim sCommandLine As String

        ' Upper-casing here is only for the help check; GetCmdLineArgs reads Command() again, so
        ' values keep their case.
        sCommandLine = Trim(UCase(Command()))
        Select Case sCommandLine
            Case "?", "-?", "/?", ""
                Usage()
                Exit Sub
        End Select

        ' The order matters because the merge routines rely on m_sInputDir and m_sFormat as
        ' ValidateParameters leaves them.
        Try

            ' Obtain Parameters
            GetCmdLineArgs()

            ' Validate
            ValidateParameters()

            If m_sFormat = "ARS" Then
                ProcessTlogFilesA()
            Else
                ProcessTlogFiles()
            End If

        Catch ex As Exception
            Console.Write("Error ! {0}", ex.Message)
            Environment.ExitCode = 1
        End Try

    End Sub

    Public Sub GetCmdLineArgs()

        Dim CmdLine As String
        Dim iArgCount As Integer
        Dim arrArgs() As CmdLineArgs
        Dim ex As Exception
        Dim CmdFile As String


        CmdLine = Command()
        If CmdLine = "" Then Exit Sub

        arrArgs = ParseCommandLine(CmdLine)

        ' Check for input/output files
        For iArgCount = 1 To UBound(arrArgs)
            Debug.WriteLine(arrArgs(iArgCount).Param & "=" & arrArgs(iArgCount).Value)
            ' Names are compared upper-cased, so inputpath= also works. P1 and P2 are the first
            ' two positional words.
            Select Case UCase(arrArgs(iArgCount).Param)
                Case "P1", "INPUTPATH"
                    m_sInputPath = arrArgs(iArgCount).Value
                Case "P2", "OUTPUTFILE"
                    m_sOutputFile = arrArgs(iArgCount).Value
                Case "FORMAT"
                    m_sFormat = arrArgs(iArgCount).Value
                Case "CMDFILE"
                    CmdFile = arrArgs(iArgCount).Value
            End Select
        Next iArgCount
        ' The command file is read after the command line, so its settings replace any given
        ' there. A CMDFILE entry inside the file is not followed.
        If CmdFile > "" Then
            Try
                arrArgs = ParseCommandFile(CmdFile)
            Catch ex
                Throw New Exception(ex.Message)
            End Try

            For iArgCount = 1 To UBound(arrArgs)
                Debug.WriteLine(arrArgs(iArgCount).Param & "=" & arrArgs(iArgCount).Value)
                Select Case UCase(arrArgs(iArgCount).Param)
                    Case "P1", "INPUTPATH"
                        m_sInputPath = arrArgs(iArgCount).Value
                    Case "P2", "OUTPUTFILE"
                        m_sOutputFile = arrArgs(iArgCount).Value
                    Case "FORMAT"
                        m_sFormat = arrArgs(iArgCount).Value
                End Select
            Next

        End If

    End Sub

    Public Sub ValidateParameters()

        Dim di As DirectoryInfo
        Dim lPos As Integer
        Dim lWork As Integer

        ' Determine if the directory exists
        ' Determine which part of m_sInputPath is the path
        ' Find last slash
        lPos = 0
        ' Finds the last backslash, the only separator considered. The directory keeps its
        ' trailing backslash because file names are concatenated onto it: C:\logs\*.tlg gives
        ' C:\logs\, and a bare *.tlg gives .\.
        lWork = InStr(m_sInputPath, "\")
        Do While lWork > 0
            lPos = lWork
            lWork = InStr(lWork + 1, m_sInputPath, "\")
        Loop

        If lPos = 0 Then
            m_sInputDir = ".\"
        Else
            m_sInputDir = Mid(m_sInputPath, 1, lPos)
        End If

        ' Test full directory path
        di = New DirectoryInfo(m_sInputDir)
        If Not (di.Exists) Then
            Throw New Exception("Invalid input path " & m_sInputPath)
        End If

        ' Resolve relative paths
        m_sInputDir = di.FullName

        ' Validate format parameter
        m_sFormat = UCase(m_sFormat)
        ' An empty format defaults to TROVATO, and any value other than ARS or TROVATO is rejected
        ' before anything is written.
        Select Case m_sFormat
            Case "ARS", "TROVATO"
            Case ""
                m_sFormat = "TROVATO"
            Case Else
                Throw New Exception("Invalid format " & m_sFormat)
        End Select

    End Sub

    Public Sub ProcessTlogFiles()

        Dim fsOutput As FileStream
        Dim iCount As Integer
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sWork As String
        Dim sFileName As String

        Console.WriteLine()

        ' Get First File Path
        sFileName = Dir(m_sInputPath)

        ' Dir returns only the name of the first match, or an empty string when nothing matches.
        ' Dir() with no argument continues the same listing until it returns an empty string,
        ' which ends the loop.
        If sFileName = "" Then
            Throw New Exception("File not found " & m_sInputPath)
        End If

        Try

            ' Append mode adds to an existing output file instead of replacing it, and
            ' FileShare.None blocks other access during the merge.
            fsOutput = New FileStream(m_sOutputFile, FileMode.Append, FileAccess.Write, FileShare.None)
            sw = New StreamWriter(fsOutput)

            Do

                sr = File.OpenText(m_sInputDir & sFileName)
                Do While sr.Peek <> -1 'end of file
                    sWork = Trim(sr.ReadLine())
                    ' Lines are trimmed and blank ones are dropped. iCount counts the lines
                    ' written from the current file and is reset after each report.
                    If sWork > "" Then
                        iCount += 1
                        sw.WriteLine(sWork)
                    End If
                Loop
                sw.Flush()
                sr.Close()

                Console.WriteLine("Merged Tlog {0} into {1} ({2})", m_sInputDir & sFileName, m_sOutputFile, iCount)

                iCount = 0

                ' Get Next File Path
                sFileName = Dir()

            Loop Until sFileName <= ""

        Catch ex As Exception
            ' Streams are closed before the message is rethrown to Main, and errors from closing
            ' are ignored.
            Try
                If Not sr Is Nothing Then sr.Close()
                sw.Close()
            Catch exi As Exception
            End Try
            Throw New Exception(ex.Message)
        End Try

        sw.Close()

    End Sub

    Public Sub ProcessTlogFilesA()

        Const BlockInterval As Integer = 256
        Dim fsInput As FileStream
        Dim fsOutput As FileStream
        Dim iFileLen As Integer = 0
        Dim iLastBlockBytes As Integer
        Dim iWork As Integer
        Dim iTransactionCount As Integer
        Dim sFileName As String
        Dim br As BinaryReader
        Dim bw As BinaryWriter


        Console.WriteLine()

        ' Get First File Path
        sFileName = Dir(m_sInputPath)

        If sFileName = "" Then
            Throw New Exception("File not found " & m_sInputPath)
        End If

        Try

            fsOutput = New FileStream(m_sOutputFile, FileMode.Append, FileAccess.Write, FileShare.None)
            bw = New BinaryWriter(fsOutput)

            Do

                fsInput = New FileStream(m_sInputDir & sFileName, FileMode.Open, FileAccess.Read)
                br = New BinaryReader(fsInput)
                iFileLen = FileLen(m_sInputDir & sFileName)
                ' The reported count is the file length divided by 32, rounded down, while the
                ' bytes themselves are copied whole.
                iTransactionCount = iFileLen \ 32
                bw.Write(br.ReadBytes(iFileLen))
                fsInput.Close()

                ' Write filler blocks if needed
                iLastBlockBytes = iFileLen Mod BlockInterval
                ' Each input is padded with zeros to the next multiple of 256 of its own length. A
                ' 300-byte file leaves 44 bytes in its last block, so 212 zeros are written and it
                ' takes 512 bytes. A file that is already a multiple of 256 gets no padding.
                If iLastBlockBytes > 0 Then
                    For iWork = iLastBlockBytes To BlockInterval - 1
                        fsOutput.WriteByte(0)
                    Next
                End If

                bw.Flush()

                Console.WriteLine("Merged Tlog {0} into {1} ({2})", m_sInputDir & sFileName, m_sOutputFile, iTransactionCount)

                ' Get Next File Path
                sFileName = Dir()

            Loop Until sFileName <= ""

            fsOutput.Close()

        Catch ex As Exception
            Try
                If Not fsInput Is Nothing Then fsInput.Close()
                fsOutput.Close()
            Catch exi As Exception
            End Try
            Throw New Exception(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Printed when the command line is empty or is just a help switch.
    ''' </summary>
    Public Sub Usage()

        Console.WriteLine("Merges tlog files into a single file.")
        Console.WriteLine()
        Console.WriteLine("Usage:")
        Console.WriteLine("MERGETLOGS [INPUTPATH=]filepath [OUTPUTFILE]=filename [FORMAT=TROVATO|ARS]")
        Console.WriteLine("MERGETLOGS [CMDFILE=textfile]")
        Console.WriteLine()
        Console.WriteLine("  [INPUTPATH]=filepath   Path of the tlog files to be merged.")
        Console.WriteLine("                         The parameter name INPUTPATH need only be")
        Console.WriteLine("                         specified if a command file is used.")
        Console.WriteLine("  [OUTPUTFILE]=filename  File to append tlog data to.  The parameter name")
        Console.WriteLine("                         OUTPUTFILE need only be specified if a command")
        Console.WriteLine("                         file is used.")
        Console.WriteLine("  [FORMAT=TROVATO|ARS]   Specifies the tlog format.  TROVATO is the default.")
        Console.WriteLine()
        Console.WriteLine("  [CMDFILE=textfile]     Path to a text file containing command-line")
        Console.WriteLine("                         arguments.")
    End Sub

End Module
