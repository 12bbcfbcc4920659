''' <summary>
''' Decides whether a new process's command line is allowed by checking it against the entries of a
''' fixed shared list. The single function runs its tests in a set order. First comes an exact
''' whole-string match against two literal values and many list entries, then substring tests and a
''' prefix test. Last, only if nothing has matched and the text has no quote characters, it compares
''' the text with every list entry by distance. The verdict is written to the ByRef allows flag and
''' also returned; after the initial reset each stage can only set the flag to True, so any stage
''' that matches clears the command line. Each outcome and any error are written to DeveloperLog.
''' </summary>
Public Class CommandLineHandler
    ''' <summary>
    ''' Shared, read-only table of 50 entries, referenced by position from the exact, substring,
    ''' prefix and distance checks. Moving an entry changes which checks it feeds, and the highest
    ''' index used is 49, so the array must keep at least 50 entries.
    ''' </summary>
    Private Shared ReadOnly New_Command_Line_Safe_List As String() = Enumerable.Repeat("", 50).ToArray() ' hidden
    ''' <summary>
    ''' Has no As clause, so it returns an untyped value that mirrors allows. On Nothing it returns
    ''' False before allows is touched, so the caller's flag keeps whatever value it already had.
    ''' </summary>
    Public Shared Function CompareCommandLine(ByRef newProcessCommandLine As String, ByRef allows As Boolean)
        Try
            If newProcessCommandLine Is Nothing Then
                Return False
            Else

                If newProcessCommandLine.Contains(Chr(34)) Then 'system parsed part of the file name with a quotation in it.. dont know how but good thing we monitor this
                    newProcessCommandLine.Replace(Chr(34), "")
                End If

                ' Reset before any test so that a True left in the caller's variable from an
                ' earlier call cannot carry over. Every later step can only raise it to True.
                allows = False
                ' Whole-string comparison where the first matching case wins. For example, "/c"
                ' alone matches the first case, but "run.bat" does not match the ".bat" case,
                ' because the entire command line must equal the case value.
                Select Case newProcessCommandLine
                    Case "/c"
                        allows = True

                    Case New_Command_Line_Safe_List(15)
                        allows = True

                    Case New_Command_Line_Safe_List(36)
                        allows = True
                    Case New_Command_Line_Safe_List(9)
                        allows = True

                    Case New_Command_Line_Safe_List(42)
                        allows = True
                    Case New_Command_Line_Safe_List(9)
                        allows = True
                    Case New_Command_Line_Safe_List(42)
                        allows = True
                    Case New_Command_Line_Safe_List(14)
                        allows = True
                    Case New_Command_Line_Safe_List(47)
                        allows = True
                    Case New_Command_Line_Safe_List(10)
                        allows = True
                    Case ".bat"
                        allows = True
                    Case New_Command_Line_Safe_List(47)
                        allows = True
                    Case New_Command_Line_Safe_List(27)
                        allows = True
                    Case New_Command_Line_Safe_List(43)
                        allows = True
                    Case New_Command_Line_Safe_List(43)
                        allows = True

                    Case New_Command_Line_Safe_List(42)
                        allows = True
                    Case New_Command_Line_Safe_List(1)
                        allows = True
                    Case New_Command_Line_Safe_List(28)
                        allows = True
                    Case New_Command_Line_Safe_List(16)
                        allows = True
                    Case New_Command_Line_Safe_List(28)
                        allows = True
                    Case New_Command_Line_Safe_List(29)
                        allows = True
                    Case New_Command_Line_Safe_List(17)
                        allows = True
                    Case New_Command_Line_Safe_List(6)
                        allows = True
                    Case New_Command_Line_Safe_List(38)
                        allows = True
                    Case New_Command_Line_Safe_List(28)
                        allows = True
                    Case New_Command_Line_Safe_List(31)
                        allows = True
                    Case New_Command_Line_Safe_List(38)
                        allows = True
                    Case New_Command_Line_Safe_List(16)
                        allows = True
                    Case New_Command_Line_Safe_List(3)
                        allows = True
                    Case New_Command_Line_Safe_List(38)
                        allows = True
                    Case New_Command_Line_Safe_List(7)
                        allows = True
                    Case New_Command_Line_Safe_List(25)
                        allows = True
                    Case New_Command_Line_Safe_List(16)
                        allows = True
                    Case New_Command_Line_Safe_List(4)
                        allows = True
                    Case New_Command_Line_Safe_List(3)
                        allows = True
                    Case New_Command_Line_Safe_List(16)
                        allows = True
                    Case New_Command_Line_Safe_List(5)
                        allows = True
                    Case New_Command_Line_Safe_List(29)
                        allows = True
                    Case New_Command_Line_Safe_List(2)
                        allows = True
                    Case New_Command_Line_Safe_List(25)
                    Case New_Command_Line_Safe_List(12)
                        allows = True
                    Case New_Command_Line_Safe_List(23)
                        allows = True
                    Case New_Command_Line_Safe_List(9)
                        allows = True
                    Case New_Command_Line_Safe_List(16)
                        allows = True
                    Case New_Command_Line_Safe_List(37)
                        allows = True
                    Case New_Command_Line_Safe_List(9)
                        allows = True
                    Case New_Command_Line_Safe_List(1)
                        allows = True
                    Case New_Command_Line_Safe_List(43)
                        allows = True
                    Case New_Command_Line_Safe_List(22)
                        allows = True
                    Case New_Command_Line_Safe_List(8)
                        allows = True
                    Case New_Command_Line_Safe_List(14)
                        allows = True
                    Case New_Command_Line_Safe_List(48)
                        allows = True
                    Case New_Command_Line_Safe_List(2)
                        allows = True
                    Case New_Command_Line_Safe_List(9)
                        allows = True
                    Case New_Command_Line_Safe_List(47)
                        allows = True
                    Case New_Command_Line_Safe_List(26)
                        allows = True
                    Case New_Command_Line_Safe_List(9)
                        allows = True
                    Case New_Command_Line_Safe_List(24)
                        allows = True
                    Case New_Command_Line_Safe_List(5)
                        allows = True
                    Case New_Command_Line_Safe_List(49)
                        allows = True
                    Case New_Command_Line_Safe_List(21)
                        allows = True
                    Case New_Command_Line_Safe_List(9)
                        allows = True
                    Case New_Command_Line_Safe_List(34)
                        allows = True
                    Case New_Command_Line_Safe_List(39)
                        allows = True
                End Select
                ' The substring stage runs whatever the Select Case found. Any one listed entry
                ' appearing anywhere in the command line clears it.
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(40)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(46)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(40)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(13)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(22)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(5)) Then
                    allows = True
                End If
                ' Clears only when both entries appear together; And evaluates both Contains calls
                ' even when the first is False.
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(9)) And newProcessCommandLine.Contains(New_Command_Line_Safe_List(39)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(40)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(37)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(26)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(39)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(47)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(41)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(24)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(41)) Then
                    allows = True
                End If
                If newProcessCommandLine.Contains(New_Command_Line_Safe_List(37)) Then
                    allows = True
                End If
                ' Prefix test: entry 8 must open the command line, which is stricter than the
                ' substring tests above.
                If newProcessCommandLine.StartsWith(New_Command_Line_Safe_List(8)) Then
                    allows = True
                End If

                ' Logs the combined result of the exact, substring and prefix stages before any
                ' distance check is tried.
                If allows = True Then
                    DeveloperLog.LogInfo("<CommandLineHandler>Program Cleared cause of match commandline:" + newProcessCommandLine)


                Else
                    DeveloperLog.LogInfo("<CommandLineHandler>Program did not clear:" + newProcessCommandLine)

                End If

                ' A match from the earlier stages returns at once and skips the distance search
                ' entirely.
                If allows Then
                    Return allows
                Else
                    ' The distance search is attempted only when the text contains neither a
                    ' double quote (Chr(34)) nor a single quote (Chr(39)). A quoted command line
                    ' that failed the earlier stages is therefore rejected here.
                    If newProcessCommandLine.Contains(Chr(34)) = False And newProcessCommandLine.Contains(Chr(39)) = False Then

                        ' Walks every list entry in order and stops at the first one whose
                        ' distance from the command line is below 35. A distance of 34 clears the
                        ' command line; a distance of 35 or more moves on to the next entry.
                        For Each c In New_Command_Line_Safe_List
                            Dim distance As Integer = Utilities.Levenshtein_distance(newProcessCommandLine, c)
                            If distance < 35 Then
                                allows = True
                                Exit For

                            End If
                        Next
                    End If ' end of char 34

                End If

                ' A rejected command line thus gets a second log line after the distance stage
                ' also fails, following the "did not clear" line above.
                If allows = False Then
                    DeveloperLog.LogInfo("<CommandLineHandler>reference DIDnot clear:" + newProcessCommandLine)

                End If
                ' Reached only when the earlier stages failed, so this is True only when the
                ' distance search found an entry within the threshold.
                Return allows
            End If

        Catch ex As Exception
            ' Any exception is written to both the console and the error log, and the call returns
            ' False. The allows flag may still hold True if it was set before the failure, for
            ' example when logging throws after a match, so callers that read the flag instead of
            ' the return value can see a different verdict.
            Console.WriteLine("<CommandLineHandler>Error on Compare command line function: " + ex.Message + "---" + ex.StackTrace)
            DeveloperLog.LogError("<CommandLineHandler>Error on Compare command line function: " + ex.Message + " STACK--- " + ex.StackTrace)
            Return False
        End Try
    End Function
End Class
