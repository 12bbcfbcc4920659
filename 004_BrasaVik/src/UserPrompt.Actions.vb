' Handles the user's answer to a prompt about a process: allow it, allow it and switch trusted
' mode off, block it by relaunching it at low integrity, deny it with a background block, or
' quarantine its file. The prompted process sits in newProcess, and the fields below carry state
' from PreparePrompt and the click handlers into these decision methods. Each decision handler
' hides the form, sets its flags, records the outcome, then sets DialogResult and calls
' CloseUserPrompt. The many mouse handlers track whether the cursor is over the form and let the
' user drag it through MoveForm.
Imports System.IO
Imports System.Security.Permissions

Partial Public Class UserPrompt
    Inherits Form

    ''' <summary>
    ''' When True, the allow handlers add newProcess to the trusted items and start it. When False,
    ''' they only move PendingExclusionItem into ExclusionItems, if one is pending.
    ''' </summary>
    Dim thisProcessOnly As Boolean
    ''' <summary>
    ''' Read only by AllowAndDisableTrustedMode: SmartON becomes SmartOFF, AlwaysON becomes
    ''' AlwaysOFF, and any other value leaves the mode unchanged.
    ''' </summary>
    Dim thisVsMode As VSMode
    ''' <summary>
    ''' Indicator strings shown one per line by Label_Malicious_LinkClicked, so they must be
    ''' assigned before that link is clicked.
    ''' </summary>
    Dim all_IOCs As List(Of String)
    ''' <summary>
    ''' Set True by PreparePrompt just before the scan starts; nothing in this file clears it.
    ''' </summary>
    Dim IsScanning As Boolean
    ''' <summary>
    ''' When True, PreparePrompt shows the waiting state and returns before any scan.
    ''' </summary>
    Dim isLogon As Boolean
    ''' <summary>
    ''' Every MouseEnter sets this True, but a MouseLeave clears it only when the cursor is outside
    ''' the form's client area, so moving between child controls keeps it True.
    ''' </summary>
    Dim isMouseOver As Boolean
    ''' <summary>
    ''' Cleared by each decision handler when the user answers the prompt.
    ''' </summary>
    Dim testRunning As Boolean

    ''' <summary>
    ''' Callers must hold unrestricted environment permission. Processes on the trusted paths below
    ''' take a shortcut that skips both the exclusion update and the trusted-item update; every
    ''' other process follows the thisProcessOnly rule.
    ''' </summary>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
    Private Sub AllowProcess()
        Try
            Me.Visible = False
            allows = True
            testRunning = False

            ' A match is an exact path for the first two constants, a prefix for most of the rest,
            ' and a substring only for the last one.
            If newProcess.ProcessPath = TrustedVMwareTools _
                Or newProcess.ProcessPath = TrustedSysErrorLog _
                Or newProcess.ProcessPath.StartsWith(TrustedSysInstall) _
                Or newProcess.ProcessPath.StartsWith(TrustedAutoIt3Install) _
                Or newProcess.ProcessPath.StartsWith(TrustedDotNet) _
                Or newProcess.ProcessPath.StartsWith(TrustedHDAudio) _
                Or newProcess.ProcessPath.StartsWith(TrustedDriverStore) _
                Or newProcess.ProcessPath.StartsWith(TrustedDriverStore) _
                Or newProcess.ProcessPath.StartsWith(TrustedHpPrint) _
                Or newProcess.ProcessPath.StartsWith(TrustedOutlookInstall) _
                Or newProcess.ProcessPath.StartsWith(TrustedAutoDesk) _
                Or newProcess.ProcessPath.StartsWith(TrustedIntel) _
                Or newProcess.ProcessPath.StartsWith(TrustedVMwareToolsInstall) _
                Or newProcess.ProcessPath.StartsWith(TrustedsfconfigInstall) _
                Or newProcess.ProcessPath.Contains(TrustedProgramFilesBackup) Then

                ' If the command line is nothing but the process name, nothing is recorded.
                ' Otherwise the whole command line goes to the inclusion list. Both branches jump
                ' straight to closing the prompt.
                If newProcess.ProcessName = newProcess.CommandLine Then
                    GoTo ProcceedQuick
                Else
                    ThreadSafeAddToInclusionList(newProcess.CommandLine)

                    GoTo ProcceedQuick
                End If
            End If

            'Allow just this process
            If thisProcessOnly = False Then
                'If it's a DLL
                If PendingExclusionItem <> Nothing Then

                    'Add it to the exclusion list
                    ExclusionItems.Add(PendingExclusionItem)

                End If

            Else
                'Add Process to Trusted Items
                ThreadSafeAddToDictionary(newProcess)
                ' The process is started again from its path alone, so only the path from
                ' newProcess is used for this launch.
                Process.Start(newProcess.ProcessPath)

            End If
' Reached both from the trusted-path shortcut and at the end of the normal flow, so every
' successful allow closes with an OK result.
ProcceedQuick:
            DialogResult = DialogResult.OK
            CloseUserPrompt()

        Catch ex As Exception
            'log the exception
            DeveloperLog.LogError(TabCharacter & ex.Message & "" & ex.StackTrace)
            ' On an exception the form has already been hidden, but CloseUserPrompt is not
            ' reached.
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Works like AllowProcess but with its own list of trusted paths. For processes not on that
    ''' list it also turns trusted mode off for the session before applying the same thisProcessOnly
    ''' rule.
    ''' </summary>
    Private Sub AllowAndDisableTrustedMode()

        Try
            Me.Visible = False
            allows = True
            testRunning = False

            ' Same kinds of match as in AllowProcess: two exact paths, then prefixes.
            If newProcess.ProcessPath = TrustedVMwareWinNat _
                Or newProcess.ProcessPath = TrustedVMwareAuthD _
                Or newProcess.ProcessPath.StartsWith(TrustedVMwareHGFS) _
                Or newProcess.ProcessPath.StartsWith(TrustedVMwareCF) _
                Or newProcess.ProcessPath.StartsWith(TrustedVMwareToolsD) _
                Or newProcess.ProcessPath.StartsWith(TrustedVMDriverX) _
                Or newProcess.ProcessPath.StartsWith(TrustedVMwareDHCP) _
                Or newProcess.ProcessPath.StartsWith(TrustedhpWia) _
                Or newProcess.ProcessPath.StartsWith(TrustedVMwarePlugin) _
                Or newProcess.ProcessPath.StartsWith(TrustedVMwareUSBArb) Then

                ' A bare process name adds nothing, and any other command line is added to the
                ' inclusion list. Either way, trusted mode stays as it was.
                If newProcess.ProcessName = newProcess.CommandLine Then
                    GoTo ProceedQuick
                Else
                    ThreadSafeAddToInclusionList(newProcess.CommandLine)

                    GoTo ProceedQuick
                End If
            End If

            'Turn off Trusted Mode for this session
            TrustedModeDisabledByUser = True
            ' The flag changes before the mode switch, so _Main.SetMode runs with trusted mode
            ' already marked off.
            IsTrustedModeON = False
            If thisVsMode = VSMode.SmartON Then
                _Main.SetMode(VSMode.SmartOFF)
            End If
            If thisVsMode = VSMode.AlwaysON Then
                _Main.SetMode(VSMode.AlwaysOFF)
            End If

            'Allow just this process
            If thisProcessOnly = False Then
                'If it's a DLL
                If PendingExclusionItem <> Nothing Then

                    'Add it to the exclusion list
                    ExclusionItems.Add(PendingExclusionItem)

                End If

            Else

                'Add Process to Trusted Items
                ThreadSafeAddToDictionary(newProcess)
                ' Started from the path alone, the same way as in AllowProcess.
                Process.Start(newProcess.ProcessPath)
            End If
ProceedQuick:
            DialogResult = DialogResult.OK
            CloseUserPrompt()

        Catch ex As Exception
            'log the exception
            DeveloperLog.LogError(TabCharacter & ex.Message & "" & ex.StackTrace)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Hides the prompt, drops any pending exclusions and resets the selected log row. It then
    ''' returns early for process kinds whose GlobalVars switch is on. Otherwise a process with a
    ''' valid path is relaunched at low integrity and logged.
    ''' </summary>
    Private Sub BlockButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Me.Visible = False
            testRunning = False

            ExclusionItems.Clear()
            SelectedUserLogItemIndex = -1

            ' Each early return skips both DialogResult and CloseUserPrompt, so the prompt is left
            ' hidden but not closed.
            If newProcess.IsWScript And GlobalVars.Windows_Script_Host Then
                Exit Sub
            End If

            If newProcess.IsCScript And GlobalVars.Windows_Script_Host2 Then
                Exit Sub
            End If

            If newProcess.IsRundll32 And GlobalVars.rundll32 Then
                Exit Sub
            End If

            If newProcess.IsCopy And GlobalVars.copy Then
                Exit Sub
            End If

            If newProcess.IsCmd And GlobalVars.Cmd Then
                Exit Sub
            End If

            If newProcess.IsPowerShell And GlobalVars.PowerShell Then
                Exit Sub
            End If

            ' Task-kill processes return here with no switch check, so they are never relaunched.
            If newProcess.IsTaskKill Then
                Exit Sub
            End If

            If newProcess.IsTsKill Then
                Exit Sub
            End If

            If newProcess.IsRegEdit And GlobalVars.RegistryEditor Then
                Exit Sub
            End If

            If newProcess.IsRegSvr And GlobalVars.RegistrySevice Then
                Exit Sub
            End If

            If newProcess.IsJava And GlobalVars.Java Then
                Exit Sub
            End If

            'First Let's make sure this file path is valid.
            If Not Utilities.FilePathHasInvalidChars(newProcess.ProcessPath) Then
                'Tell user to wait while we launch safely
                UserNotifyOfLowIntegrityLaunch = True

                'Get the Process Hash Before Launching Low Integrity
                LUA_ProcessHash = newProcess.ProcessHash

                'Launch this as a low integrity process
                Sandbox.CreateLowIntegrityProcess(newProcess.ProcessPath)

                'Add to User Log
                DoAddUserLogItem(New UserLogItem(Date.Now, "", ScanReason_BlockOnce, _
                                                          newProcess.ProcessName, newProcess.ProcessPath, newProcess.ProcessHash))

                DeveloperLog.LogInfo(TabCharacter & "Process Blocked by User " & newProcess.ProcessName & " File Path: " & newProcess.ProcessPath & " Hash: " & newProcess.ProcessHash)
            End If

            ' Reached after a relaunch or after an invalid path, never after an early return.
            DialogResult = DialogResult.OK
            CloseUserPrompt()

        Catch ex As Exception
            'log the exception
            DeveloperLog.LogError(TabCharacter & ex.Message & "" & ex.StackTrace)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the prompt before it is shown. At logon it only switches the form into a waiting
    ''' state. Otherwise it hides the form, runs the scan and then shows the prompt, in that order.
    ''' </summary>
    Private Sub PreparePrompt(ByVal sender As Object, ByVal e As EventArgs)
        Try
            'If we are at logon delay this form until logon process is complete
            If isLogon Then
                'Fade Out
                Me.Opacity = 0.0

                'Change Background to UnFocused
                PictureBox1.BackgroundImage = My.Resources.shield_off
                Label_NoVT.Text = "Waiting For User Login, Reboot or Logoff"
                Label4.Text = "Trusted Mode is Off"
                Button_Allow_1.Visible = True
                Button_Allow_2.Visible = True
                Me.Opacity = 1.0

                Exit Sub
            End If

            ' Kept hidden during the scan so the user cannot act on the prompt before results
            ' exist.
            Me.Visible = False
            IsScanning = True

            'Hide the indicators link until the scan is done
            Label_Malicious.Visible = False
            Label_Malicious.SendToBack()

            ' ShowUserPrompt runs after ScanWithVirusTotal returns, so it can show the scan
            ' results.
            ScanWithVirusTotal()
            ShowUserPrompt()

        Catch ex As Exception
            'log the exception
            DeveloperLog.LogError(TabCharacter & ex.Message & "" & ex.StackTrace)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Joins the indicators with CRLF into one message box. For example, the list {"x","y"} gives
    ''' "x", line break, "y", line break.
    ''' </summary>
    Private Sub Label_Malicious_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)

        Dim iocs As String = ""

        For Each ioc As String In all_IOCs
            iocs = iocs & ioc & vbCrLf
        Next

        MessageBox.Show(iocs, lang_IOCsFound)
    End Sub

    ''' <summary>
    ''' Marks the process as denied and records it in both the user log and the blocked list. It
    ''' hands the blocking itself to ProcessBlockInBackground on a new thread, then closes the
    ''' prompt with Cancel.
    ''' </summary>
    Private Sub DenyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim blockThread As Threading.Thread
        Try
            testRunning = False
            allows = False
            isZeroDay = False
            ' Stores -1 as the last prompt result for this denial.
            Settings.LastPromptResult = -1

            DoAddUserLogItem(New UserLogItem(Date.Now, "", "", _
                                                      newProcess.ProcessName, newProcess.ProcessPath, newProcess.ProcessHash))
            DoAddBlockedItem(New UserLogItem(Date.Now, "", "", _
                                                      newProcess.ProcessName, newProcess.ProcessPath, newProcess.ProcessHash))

            ' A new thread is a foreground thread by default, so it keeps the application running
            ' until the block finishes. The prompt closes without waiting for it.
            blockThread = New Threading.Thread(AddressOf ProcessBlockInBackground)
            blockThread.Start()

            DialogResult = DialogResult.Cancel
            CloseUserPrompt()

        Catch ex As Exception
            'log the exception
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the quarantine folder if needed. If the file exists, the service moves it to a path
    ''' that is not yet used, and the path is stored in LastQuarantinedFile. A missing file does
    ''' nothing.
    ''' </summary>
    Private Sub QuarantineProcess(ByVal item As ProcessItem)
        Try
            If Not Directory.Exists(GetQuarantineFolder() & "") Then
                Directory.CreateDirectory(GetQuarantineFolder() & "")
            End If

            If File.Exists(item.ProcessPath) Then
                ' The target name comes from GetQuarantineFilePath, whose result is built from
                ' newProcess.ProcessName.
                _Main.BrasaVikService.QuarantineFile(item.ProcessPath, CStr(GetQuarantineFilePath(item.ProcessPath)))
                LastQuarantinedFile = item.ProcessPath
            End If

        Catch ex As Exception
            'log the exception
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the target from the quarantine folder and newProcess.ProcessName, adding a number
    ''' until the name is free. For example, if "tool" and "tool1" already exist, index goes 1, then
    ''' 2, and the result is "tool2".
    ''' </summary>
    Private Function GetQuarantineFilePath(ByRef filePath As String) As Object
        Dim index As Integer
        Dim quarantinePath As String = GetQuarantineFolder() & "" & newProcess.ProcessName & ""

        If File.Exists(quarantinePath) Then
            index = 0
            Do While File.Exists(quarantinePath)
                index += 1
                quarantinePath = GetQuarantineFolder() & "" & newProcess.ProcessName & index.ToString() & ""
            Loop
        End If

        Return quarantinePath
    End Function

    Private Sub UserPrompt_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub UserPrompt_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        ' MouseLeave also fires when the cursor moves onto a child control. Checking the cursor
        ' against the client rectangle keeps isMouseOver True in that case.
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub Panel1_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub Panel1_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub Label_Title_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' Highlights the title text while hovered. No handler here sets the colour back.
        Label_Title.ForeColor = Color.White
        isMouseOver = True
    End Sub

    Private Sub Label_Title_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub Label_NoVT_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub Label_NoVT_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub Label4_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub Label4_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub PictureBox1_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub PictureBox1_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub Label_FileHash_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub Label_FileHash_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub Button_Allow_1_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub Button_Allow_1_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub Button_Allow_2_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        isMouseOver = True
    End Sub

    Private Sub Button_Allow_2_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            isMouseOver = False
        End If
    End Sub

    Private Sub UserPrompt_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Every MouseDown handler routes through MoveForm, so the user can drag the form from the
        ' form itself or from any of these controls.
        MoveForm()
    End Sub

    Private Sub Label_Malicious_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        MoveForm()
    End Sub

    Private Sub Panel1_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        MoveForm()
    End Sub

    Private Sub Label_Title_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        MoveForm()
    End Sub

    Private Sub Label4_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        MoveForm()
    End Sub

    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        MoveForm()
    End Sub

    Private Sub Label_Close_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' A non-modal prompt must be closed directly. On a modal dialog, setting DialogResult
        ' alone closes the form.
        If PromptNonModal Then
            CloseUserPrompt()
        Else
            DialogResult = DialogResult.Cancel
        End If
    End Sub

    Private Sub PictureBox_Close_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If PromptNonModal Then
            CloseUserPrompt()
        Else
            DialogResult = DialogResult.Cancel
        End If
    End Sub

    Private Sub Label_FileHash_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Passes the hash label's text to Process.Start, so the shell decides what to open.
            ' Any failure is only logged.
            Process.Start("" & Label_FileHash.Text)

        Catch ex As Exception
            'log the exception
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
        End Try
    End Sub
End Class
