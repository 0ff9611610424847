' Turns a command-line string, or a text file of such lines, into an array of name/value pairs.
' ParseCommandLine walks the string from left to right. It takes the single word just before each
' equal sign as a name, and the text after it, up to a space or a closing quote, as the value.
' Words with no equal sign go to ParseValuesOnly and are stored under generated names P1, P2 and
' so on. ParseCommandFile runs each non-comment line of a file through ParseCommandLine and joins
' the results. Returned arrays are read from index 1 and element 0 stays empty, so an empty input
' yields an array whose upper bound is 0.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System

''' <summary>
''' Sequential layout keeps the fields in declaration order. Param holds either the name typed
''' before an equal sign or a generated positional name such as P1.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure CmdLineArgs
    Public Param As String
    Public Value As String
End Structure
Module CmdLine

    ''' <summary>
    ''' Example: in.tlg OUTPUTFILE=x out gives P1=in.tlg, OUTPUTFILE=x and P2=out, traced through
    ''' the branches below.
    ''' </summary>
    Public Function ParseCommandLine(ByVal CommandLine As String) As CmdLineArgs()

        Dim ArgCount As Integer
        Dim Args(0) As CmdLineArgs
        Dim CmdLine, WorkString As String
        Dim EqualPos, ParamStartPos, ValueEndPos As Integer
        ' Both places that store positional words share this counter, so numbering continues
        ' across named pairs within one call.
        Dim iNoParamCount As Integer
        Dim iPos As Integer

        Debug.WriteLine("Begin ParseCommandLine(" & CommandLine & ")")
        ' Trimming means an all-space argument skips the loop and returns only the unused element
        ' 0.
        CmdLine = Trim(CommandLine)
        Debug.WriteLine("Trimmed CmdLine to:" & CmdLine)

        Do While (CmdLine > "")
            Debug.WriteLine("Begin Do While CmdLine > """"")
            Debug.WriteLine("Search for equal sign")
            ' With no equal sign left, everything remaining is positional, so it is stored and the
            ' loop ends.
            EqualPos = InStr(CmdLine, "=")
            Debug.WriteLine("EqualPos:" & EqualPos)
            If EqualPos = 0 Then
                Debug.WriteLine("Equal sign not found")
                'Equal sign was not found.  The rest of the string contains value only parameters
                Debug.WriteLine("Call ParseValuesOnly(" & CmdLine & ")")
                Dim sParseValuesOnlyValues() As String = ParseValuesOnly(CmdLine)
                Debug.WriteLine("Begin For loop from 1 to " & UBound(sParseValuesOnlyValues))
                For iPos = 1 To UBound(sParseValuesOnlyValues)
                    iNoParamCount = iNoParamCount + 1
                    Debug.WriteLine("Increment NoParamCount to:" & iNoParamCount)
                    ArgCount = ArgCount + 1
                    Debug.WriteLine("Increment ArgCount to:" & ArgCount)
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount).Param = "P" & iNoParamCount
                    Args(ArgCount).Value = sParseValuesOnlyValues(iPos)
                    Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)
                Next
                Debug.WriteLine("Exit Do")
                Exit Do
            ElseIf EqualPos = 1 Then
                'Equal sign found at first position.  Error
                Debug.WriteLine("Equal sign found at position 1")
                ' An equal sign at the very start has no name before it, so parsing stops and
                ' whatever is left of the string is dropped.
                Debug.WriteLine("Exit Do")
                Exit Do
            Else
                ' Spaces directly before the equal sign are removed one at a time, moving EqualPos
                ' left, so NAME =x is read as NAME=x.
                Debug.WriteLine("Equal sign found at position " & EqualPos)
                Debug.WriteLine("CmdLine:" & CmdLine)
                'Check for single space preceding equal sign
                Do While (InStr(EqualPos - 1, CmdLine, " ") = EqualPos - 1)
                    Debug.WriteLine(Chr(34) & " " & Chr(34) & " found at " & EqualPos - 1)
                    CmdLine = Mid(CmdLine, 1, EqualPos - 2) & Mid(CmdLine, EqualPos)
                    Debug.WriteLine("Remove " & Chr(34) & " " & Chr(34) & ", new CmdLine:" & CmdLine)
                    EqualPos = EqualPos - 1
                    Debug.WriteLine("Decrement EqualPos to:" & EqualPos)
                Loop

                'if found, parse value only parameters to the left
                ParamStartPos = 1
                Debug.WriteLine("ParamStartPos initially set to:" & ParamStartPos)
                Debug.WriteLine("Search for closest " & Chr(34) & " " & Chr(34) & " preceding equal sign at position " & EqualPos)
                ' Scans left from the equal sign for the nearest space, and the name is the single
                ' word after it, so a b NAME=x gives name NAME and leftover text a b.
                For iPos = EqualPos - 1 To 1 Step -1
                    If (InStr(iPos, CmdLine, " ") = iPos) Then
                        Debug.WriteLine(Chr(34) & " " & Chr(34) & " found at position " & iPos)
                        ParamStartPos = iPos + 1
                        Debug.WriteLine("ParamStartPos set to:" & ParamStartPos)
                        Exit For
                    End If
                Next

                ' Leftover text before the name is cut off and stored as positional values ahead
                ' of the pair, which keeps the original order. EqualPos is found again because
                ' CmdLine now starts at the name.
                If ParamStartPos > 1 Then
                    ' Text exists to the left of the param/value pair
                    WorkString = Trim(Mid(CmdLine, 1, ParamStartPos - 1))
                    Debug.WriteLine("Place text to the left of ParamStartPos into WorkString:" & WorkString)
                    CmdLine = Mid(CmdLine, ParamStartPos)
                    Debug.WriteLine("Place text starting at ParamStartPos into CmdLine, new CmdLine:" & CmdLine)
                    EqualPos = InStr(CmdLine, "=")
                    Debug.WriteLine("Find equal sign again, set EqualPos to:" & EqualPos)
                    ParamStartPos = 1
                    Debug.WriteLine("Set ParamStartPos to 1")
                    ' Parse value only parameters
                    Debug.WriteLine("Call ParseValuesOnly(" & WorkString & ")")
                    Dim sParseValuesOnlyValues() As String = ParseValuesOnly(WorkString)
                    Debug.WriteLine("Begin For loop from 1 to " & UBound(sParseValuesOnlyValues))
                    For iPos = 1 To UBound(sParseValuesOnlyValues)
                        iNoParamCount = iNoParamCount + 1
                        Debug.WriteLine("Increment NoParamCount to:" & iNoParamCount)
                        ArgCount = ArgCount + 1
                        Debug.WriteLine("Increment ArgCount to:" & ArgCount)
                        ReDim Preserve Args(ArgCount)
                        Args(ArgCount).Param = "P" & iNoParamCount
                        Args(ArgCount).Value = sParseValuesOnlyValues(iPos)
                        Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)
                    Next
                End If

                ' Spaces right after the equal sign are removed as well, so the value starts at
                ' EqualPos + 1.
                Do While (InStr(EqualPos + 1, CmdLine, " ") = EqualPos + 1)
                    Debug.WriteLine(Chr(34) & " " & Chr(34) & " found at position " & EqualPos + 1)
                    CmdLine = Mid(CmdLine, 1, EqualPos) & Mid(CmdLine, EqualPos + 2)
                    Debug.WriteLine("Remove " & Chr(34) & " " & Chr(34) & ", new CmdLine:" & CmdLine)
                Loop

                ' An equal sign at the end of the string gives the name an empty value, and since
                ' nothing follows, the loop ends.
                If Len(CmdLine) = EqualPos Then
                    'There is no value after the parameter name
                    Debug.WriteLine("No value found after parameter name")
                    ArgCount = ArgCount + 1
                    Debug.WriteLine("Increment ArgCount to " & ArgCount)
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount).Param = Mid(CmdLine, 1, EqualPos - 1)
                    Args(ArgCount).Value = ""
                    Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)
                    Debug.WriteLine("Exit Do")
                    Exit Do
                End If
                'Value is either quoted or not
                'Check for quotes
                Debug.WriteLine("ValueEndPos initially set to 0")
                ValueEndPos = 0
                ' A value starting with a quote runs to the next quote, and the quotes are dropped
                ' from the stored Value, so INPUTPATH="C:\my logs\*.tlg" gives C:\my logs\*.tlg.
                If (InStr(EqualPos + 1, CmdLine, Chr(34)) = EqualPos + 1) Then
                    'Quote found.  Look for end quote
                    Debug.WriteLine(Chr(34) & " found at position " & EqualPos + 1)
                    ' The closing quote is searched for from EqualPos + 2 so the opening quote is
                    ' not matched again, which lets a quoted value contain spaces.
                    ValueEndPos = InStr(EqualPos + 2, CmdLine, Chr(34))
                    Debug.WriteLine("End quote found, ValueEndPos:" & ValueEndPos)
                End If

                ' With no quoted value, or no closing quote, the value runs to the next space.
                ' InStr returning 0 makes ValueEndPos -1, which is replaced by the string length.
                ' For A=1 B=2, EqualPos is 2, the space is at 4 and ValueEndPos is 3.
                If ValueEndPos = 0 Then
                    'No quotes or no end quote found.
                    'Look for next space or end of string.
                    ValueEndPos = InStr(EqualPos + 2, CmdLine, " ") - 1
                    If ValueEndPos = -1 Then ValueEndPos = Len(CmdLine)
                    Debug.WriteLine("End of value at ValueEndPos:" & ValueEndPos)
                End If

                ' The pair is split off and the rest is trimmed for the next pass, so in the
                ' example WorkString is A=1 and CmdLine becomes B=2.
                WorkString = Mid(CmdLine, 1, ValueEndPos)
                Debug.WriteLine("Parameter/Value pair put in WorkString:" & WorkString)
                CmdLine = Trim(Mid(CmdLine, ValueEndPos + 1))
                Debug.WriteLine("Place text starting at (ValueEndPos+1) into CmdLine, new CmdLine:" & CmdLine)
                'Copy param and value to args
                ArgCount = ArgCount + 1
                Debug.WriteLine("Increment ArgCount to " & ArgCount)
                ReDim Preserve Args(ArgCount)
                ' EqualPos still indexes WorkString because both start at the name.
                Args(ArgCount).Param = Mid(WorkString, 1, EqualPos - 1)
                Args(ArgCount).Value = Mid(WorkString, EqualPos + 1)
                ' Quotes are stripped only when the value both begins and ends with one, so an
                ' unclosed quote stays in the value.
                If Args(ArgCount).Value Like Chr(34) & "*" & Chr(34) Then Args(ArgCount).Value = Mid(Args(ArgCount).Value, 2, Len(Args(ArgCount).Value) - 2)
                Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)
                Debug.WriteLine("Loop")
            End If
        Loop

        Debug.WriteLine("Return arguments")
        Return Args

    End Function

    ''' <summary>
    ''' Splits text with no name/value pairs into a 1-based array of tokens. Unquoted text splits on
    ''' single spaces, so two spaces in a row yield an empty token that still takes a position. A
    ''' quoted section becomes one token without its quotes.
    ''' </summary>
    Public Function ParseValuesOnly(ByVal CommandLine As String) As String()

        ' Element 0 is never filled, so an empty input returns this one-element array.
        Dim Args(0) As String
        Dim ArgCount As Integer
        Dim Param As String
        Dim iPos As Integer
        Dim iQuotePos As Integer
        Dim rgs() As String
        Dim sCmd As String = CommandLine

        Do While (sCmd > "") 'While string is not empty yet
            iQuotePos = InStr(sCmd, Chr(34))

            If iQuotePos = 0 Then
                ' No quotes. Tokenize strings not enclosed in quotes 
                rgs = Split(sCmd, " ")
                For iPos = 0 To UBound(rgs)
                    ArgCount = ArgCount + 1
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount) = rgs(iPos)
                Next
                Exit Do
            End If

            ' Unquoted words in front of a quote are split off first, and sCmd is trimmed so that
            ' it starts at the quote.
            If iQuotePos > 1 Then

                ' Quote exists but text precedes the quote

                Param = Trim(Mid(sCmd, 1, iQuotePos - 1))
                sCmd = Trim(Mid(sCmd, iQuotePos))

                ' Tokenize strings not enclosed in quotes 
                rgs = Split(Param, " ")
                For iPos = 0 To UBound(rgs)
                    ArgCount = ArgCount + 1
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount) = rgs(iPos)
                Next

            End If

            ' Look for matching close quotes
            iQuotePos = InStr(2, sCmd, Chr(34))

            ' The search starts at position 2 to skip the opening quote. Without a closing quote,
            ' the rest, opening quote included, is split on spaces like plain text.
            If iQuotePos = 0 Then
                ' no matchine quotes, Tokenize strings not enclosed in quotes 
                rgs = Split(sCmd, " ")
                For iPos = 0 To UBound(rgs)
                    ArgCount = ArgCount + 1
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount) = rgs(iPos)
                Next
                Exit Do
            End If

            ' found matching quotes
            Param = Mid(sCmd, 2, iQuotePos - 2)
            ' The text between the quotes becomes one token: for a "b c" d the first pass stores a
            ' and then b c, and the next pass stores d.
            sCmd = Trim(Mid(sCmd, iQuotePos + 1)) ' Resetthe rest of the sCmd
            ArgCount = ArgCount + 1
            ReDim Preserve Args(ArgCount)
            Args(ArgCount) = Param

        Loop

        Return Args

    End Function

    ''' <summary>
    ''' Lines are trimmed, and blank lines and lines starting with #, ; or ' are skipped. Each other
    ''' line is parsed separately, so generated names restart at P1 on every line, and pairs are
    ''' appended in file order.
    ''' </summary>
    Public Function ParseCommandFile(ByVal CommandFile As String) As CmdLineArgs()


        Dim sr As StreamReader
        Dim ArgsFromCmdFile() As CmdLineArgs
        Dim CmdLine As String
        Dim ArgCount As Integer
        Dim Args(0) As CmdLineArgs
        Dim iPos As Integer

        Try
            sr = File.OpenText(CommandFile)
            Do While sr.Peek() <> -1
                CmdLine = Trim(sr.ReadLine())
                If CmdLine > "" Then
                    Select Case Mid(CmdLine, 1, 1)
                        Case "#", ";", "'"
                        Case Else
                            ArgsFromCmdFile = ParseCommandLine(CmdLine)
                            For iPos = 1 To UBound(ArgsFromCmdFile)
                                ArgCount = ArgCount + 1
                                ReDim Preserve Args(ArgCount)
                                Args(ArgCount).Param = ArgsFromCmdFile(iPos).Param
                                Args(ArgCount).Value = ArgsFromCmdFile(iPos).Value
                            Next
                    End Select
                End If
            Loop
            sr.Close()
        Catch ex As Exception
            ' If opening the file failed, sr is still Nothing and the exception from Close is
            ' swallowed here. The error is then rethrown as a plain Exception that carries only
            ' its message.
            Try
                sr.Close()
            Catch exi As Exception
            End Try
            Throw New Exception(ex.Message)
        End Try
        Return Args

    End Function

End Module
