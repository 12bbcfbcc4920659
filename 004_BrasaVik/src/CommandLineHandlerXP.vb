' Decides whether a new process's command line may run, reporting the verdict both as the return
' value and through the ByRef allows flag. Nothing returns False at once. Otherwise the flag is
' reset, then exact matches and substring tests can allow the line, and an allowed line returns
' early. Any other line is rejected if it is near an entry from
' CommandLineLists.SuspectedMaliciousCmdLn, and otherwise checked for closeness under a stricter
' threshold. Any exception is logged and gives False.
Imports System.Management

Public Class CommandLineHandlerXP
    ''' <summary>
    ''' The function has no As clause, so it returns Object and callers get a boxed Boolean.
    ''' newProcessCommandLine is ByRef but is never reassigned here.
    ''' </summary>
    Public Shared Function CompareCommandLine(ByRef newProcessCommandLine As String, ByRef allows As Boolean)
        Try

            ' This early return leaves the caller's allows untouched, so it keeps whatever value
            ' it had before the call.
            If (newProcessCommandLine Is Nothing) Then

                Return False
            Else


                ' The flag is cleared here so that every later check can only raise it to True,
                ' and no check sets it back to False.
                allows = False
            End If

            ' Select Case compares whole strings, and only the first matching Case runs.
            Select Case newProcessCommandLine
                Case ""

                    allows = True
                Case "C:\Windows\system32\csrss.exe ObjectDirectory=\Windows SharedSection=1024,3072,512 Windows=On SubSystemType=Windows ServerDlle=basesrv,1 ServerDlle=winsrv:UserServerDllInitialization,3 ServerDlle=winsrv:ConServerDllInitialization,2 ProfileControl=Off MaxRequestThreads=16"


                    allows = True
                Case ""

                    allows = True
                ' This matches only the bare path; a command line with arguments falls through to
                ' the substring checks below.
                Case "C:\WINDOWS\explorer.exe"


                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
                Case ""

                    allows = True
            End Select


            ' String.Contains is ordinal and case-sensitive, so "C:\WINDOWS\SYSTEM32\x.exe" does
            ' not match here.
            If newProcessCommandLine.Contains("system32") Then

                allows = True
            End If

            If newProcessCommandLine.Contains("csrss") Then

                allows = True
            End If


            If newProcessCommandLine.Contains("hkcmd") Then

                allows = True
            End If
            If newProcessCommandLine.Contains("hptray") Then

                allows = True
            End If


            If newProcessCommandLine.StartsWith("") Then

                allows = True
            End If
            ' Allowed lines return here and never reach the suspected-malicious scan.
            If allows Then

                Return allows


            End If


            '****SUSPECTED MALICIOUS COMMAND LINES CHECK**
            For Each SuspectedMaliciousCmdLnLine In CommandLineLists.SuspectedMaliciousCmdLn()

                If Utilities.Levenshtein_distance(newProcessCommandLine, SuspectedMaliciousCmdLnLine) < 35 Then

                    Return False
                End If
            Next
            ' This threshold of 25 is stricter than the 35 used for the suspect list.
            Dim strictStringDifferenceCompareCmdLn As Integer = 25
            If Utilities.Levenshtein_distance(newProcessCommandLine, "") < strictStringDifferenceCompareCmdLn Then

                allows = True
            End If
            If Utilities.Levenshtein_distance(newProcessCommandLine, "") < strictStringDifferenceCompareCmdLn Then

                allows = True
            End If
            If Utilities.Levenshtein_distance(newProcessCommandLine, "") < strictStringDifferenceCompareCmdLn Then

                allows = True
            End If


            ' Only the closeness checks above can make this True.
            Return allows

        Catch ex As Exception
            ' Failures in the checks or the list lookup are written to both the console and
            ' DeveloperLog, and then False is returned.
            System.Console.WriteLine("CompareCommandLine:" & ex.Message & " " & ex.StackTrace)
            DeveloperLog.LogError("CompareCommandLine:" & ex.Message & " " & ex.StackTrace)

            Return False
        End Try

    End Function

End Class
