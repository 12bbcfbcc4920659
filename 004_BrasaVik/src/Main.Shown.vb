' Runs the main form's startup in two handlers that share state through Globals and save it
' through VSSettings. WinForms raises Load before Shown, so VS_BGW_DoWork runs first: it may end
' the process, then it handles the one-time trial query, an optional update, cleanup of stale
' snapshot entries and machine identity settings. BrasaVik2_Shown then kills SplashReset helpers,
' records a start time and applies first-run defaults. It then works out the licence state, shows
' the matching status and feature panels, offers renewal or trial reminders and finally starts
' ThreadBackground.
Imports System.ComponentModel

Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' BRASAVIK 2.0 INIT
    ''' </summary>
    Private Sub BrasaVik2_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' An exception at any step is logged and skips every later step, including starting
        ' ThreadBackground.
        Try

            ' If this is the only running instance
            If Process.GetProcessesByName("BrasaVik").Length = 1 Then

                ' This runs only when exactly one process with this name exists, so a second copy
                ' leaves the helpers alone.
                Dim splashReset As Process() = Process.GetProcessesByName("SplashReset")

                Dim i = 0
                ' Every SplashReset process found is killed, one index at a time.
                Do While (i < splashReset.Length)
                    Dim VSSettingsProcess As Process = splashReset(i)
                    VSSettingsProcess.Kill()
                    i += 1
                Loop

            End If

            ' Set date time item
            If Globals.StartTime = DateTime.MinValue Then
                ' StartTime is set only while it still equals DateTime.MinValue. It is stored so
                ' later launches keep the first value, which the Load handler's 21-day check
                ' reads.
                Globals.StartTime = DateTime.Now
                VSSettings.DateTimeItem("StartTime") = Globals.StartTime
            End If

            ' First run
            If Globals.FirstRun Then

                ' This clears the flag that makes the Load handler exit on a later launch.
                Globals.VerificationFailed = False

                Dim firstRunTime As DateTime = DateTime.Now
                ' The trial ends seven days after the first run; a first run at noon on day 1 ends
                ' at noon on day 8.
                Globals.TrialEndDate = firstRunTime.AddDays(7)

                VSSettings.BooleanItem("AllowSnapshot") = False
                VSSettings.DateTimeItem("") = Globals.TrialEndDate

                SetMode(VSMode.SmartOFF)

                ' The mini prompt is opened and repainted before ApplyFirstRunSettings so it shows
                ' during that call, and it is closed right after.
                OpenMiniPrompt("", Nothing, 0, False)
                MiniPromptForm.PromptLB.Text = ""
                MiniPromptForm.Refresh()

                Globals.ApplyFirstRunSettings()
                CloseMiniPrompt()

                ' Take Snapshot in Advance
                TakeAdvancedSnapshot()

                ' The snapshot is taken before the refresh so the refresh can include it.
                RefreshSnapShot()

            End If

            ' Licence check
            Try
                ' When the name and key match this pair, the date check is skipped and the user is
                ' treated as unlicensed. VB's Or evaluates both comparisons.
                If (Globals.LicenseName <> "SmartON") Or (Globals.LicenseKey <> "EV00") Then

                    ' Checks if the trial or licensed date has passed
                    If Globals.TrialEndDate < DateTime.Now Then
                        ' Assign the value to the function
                        Dim isRegistered As Boolean = Utils.IsRegistered(Globals.LicenseName, Globals.LicenseKey, Globals.TrialEndDate)

                        ' IsRegistered is asked only once TrialEndDate has passed. A True result
                        ' matches no Case, so IsLicensed keeps its prior value and startup
                        ' continues.
                        Select Case isRegistered

                            ' Not registered: expired
                            Case False
                                ' This path shows the form, sets status "EV06" and opens settings
                                ' tab 12, then leaves Shown. Panels, reminders and
                                ' ThreadBackground are never reached.
                                Globals.IsLicensed = False

                                VSSettings.BooleanItem("AutomatedMode") = False
                                SetMode(VSMode.Expired)
                                ' OpacityLevel is a percentage; 85 gives 0.85.
                                Me.Opacity = Globals.OpacityLevel / 100
                                Me.Visible = True

                                Globals.LicenseStatus = "EV06"

                                Globals.SettingsTab = 12

                                OpenSettings()

                                ' Halts the Process
                                Exit Sub

                        End Select

                    Else
                        ' Before the end date the user counts as licensed. Expired mode switches
                        ' back to SmartON unless SubscriptionDays is -1.
                        Globals.IsLicensed = True

                        VSSettings.BooleanItem("AutomatedMode") = True
                        Me.Opacity = Globals.OpacityLevel / 100

                        If GetMode() = VSMode.Expired And Globals.SubscriptionDays <> -1 Then
                            SetMode(VSMode.SmartON)
                        End If
                    End If

                Else
                    Globals.IsLicensed = False
                    VSSettings.BooleanItem("") = False
                End If
            Catch

                ' A failure during the licence check leaves the user unlicensed instead of ending
                ' Shown.
                Globals.IsLicensed = False

            End Try

            ' Licensed Customer
            If (Globals.LicenseStatus = "LIC00") Then
                ' Change BrasaVik Status to ON (Licensed Version)
                VS_StatusLB.Text = "ON"
                ' The label follows LicenseStatus alone; any value other than these two leaves the
                ' label, shield and opacity as they were.
                VS_ShieldPB.Visible = True
                Me.Opacity = Globals.OpacityLevel / 100
            ElseIf (Globals.LicenseStatus = "EV06") Then
                ' Change BrasaVik Status to OFF (Expired Version)
                VS_StatusLB.Text = "OFF"
                VS_ShieldPB.Visible = False
                ' Opacity 0 makes the whole form invisible for the expired status.
                Me.Opacity = 0
            End If

            ' Checking if BrasaVik Version is Licensed
            ' Current Version is Licensed
            If (Globals.IsLicensed) Then
                ' Licensed users see all six feature panels, unless HideFeaturePanels hides all of
                ' them.
                WelcomeCorner.Visible = False
                VS_LicensedTo.Visible = True
                VS_ShieldPB.Visible = True
                VS_StatusLB.Visible = True

                If Globals.HideFeaturePanels Then
                    WSPN.Visible = False
                    SSPN.Visible = False
                    ASPN.Visible = False
                    AutoLearnPN.Visible = False
                    SCHEDPN.Visible = False
                    SLDPN.Visible = False
                Else
                    WSPN.Visible = True
                    SSPN.Visible = True
                    ASPN.Visible = True
                    AutoLearnPN.Visible = True
                    SCHEDPN.Visible = True
                    SLDPN.Visible = True
                End If

            Else
                ' Current Version is Trial
                WelcomeCorner.Visible = True
                ' The trial shows only SLDPN and SSPN among the feature panels, plus the welcome
                ' corner, trial days label and upgrade button.
                SLDPN.Visible = True
                SSPN.Visible = True
                WSPN.Visible = False
                ASPN.Visible = False
                AutoLearnPN.Visible = False
                SCHEDPN.Visible = False
                TrialDaysLB.Visible = True
                VS_LicensedTo.Visible = False
                VS_StatusLB.Visible = True
                UpgradeBTN.Visible = True
                VS_ShieldPB.Visible = True
            End If

            ' Both workers start after visibility is settled and before the reminders, so they run
            ' while a reminder dialog waits.
            BackgroundWorkerAfterVSLoadsHandler()
            BackgroundWorkerSyncSnapshotHandler()

            ' Renewal reminder for licensed users
            If DateTime.Now >= Globals.TrialEndDate.AddDays(-7) And Globals.IsLicensed Then
                ' This fires from seven days before TrialEndDate onward; an end on the 20th
                ' prompts from the 13th. Yes opens the premium page and settings tab 12.
                If MessageBox.Show("" & CStr(Globals.TrialEndDate) & "", "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                    Process.Start("https://www.product.example/premium")
                    Globals.SettingsTab = 12
                    OpenSettings()
                End If
            End If

            ' Trial reminder
            If Globals.TrialDaysLeft > 0 And Globals.IsLicensed = False Then

                ' The trial reminder appears only on Fridays, and only while days remain.
                Dim timeUpg As DateTime = Now

                If timeUpg.DayOfWeek = DayOfWeek.Friday Then

                    Dim message As String = Nothing

                    ' The three ranges build the same text. Because TrialDaysLeft is above zero
                    ' here, one of them always sets message.
                    If Globals.TrialDaysLeft = 1 Then
                        message = "You have " & CStr(Globals.TrialDaysLeft) & " days left until your BrasaVik's deadline." & Chr(13) & "Click OK to renew your licence key."
                    End If
                    If Globals.TrialDaysLeft > 1 And Globals.TrialDaysLeft <= 10 Then
                        message = "You have " & CStr(Globals.TrialDaysLeft) & " days left until your BrasaVik's deadline." & Chr(13) & "Click OK to renew your licence key."
                    End If
                    If Globals.TrialDaysLeft > 10 Then
                        message = "You have " & CStr(Globals.TrialDaysLeft) & " days left until your BrasaVik's deadline." & Chr(13) & "Click OK to renew your licence key."
                    End If

                    If MessageBox.Show(message, "Trial information", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                        Process.Start("https://www.product.example/premium")
                        Globals.SettingsTab = 12
                        OpenSettings()
                    End If

                End If

            End If

            ' Start BGWORKER
            ThreadBackground.IsBackground = True

            ' === SCAN THREAD ===
            ThreadBackground.Priority = Threading.ThreadPriority.Highest
            ' As a background thread, ThreadBackground does not keep the process alive once the
            ' form closes, and a Thread can be started only once.
            ThreadBackground.Start()

        Catch ex As Exception
            ' Errors are logged with their stack trace rather than shown to the user.
            DeveloperLog.LogError("VSMAIN ERROR: " & ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' BRASAVIK 2.0 BACKGROUNDWORKER
    ''' </summary>
    Private Sub VS_BGW_DoWork(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Get the Current Time of the PC with UTC Procedure
        Dim nowTime As DateTime = TimeZoneInfo.ConvertTimeToUtc(DateTime.Now)

        ' Build validity date
        Dim validationDate As New DateTime(2015, 12, 31, 11, 11, 11)

        ' The current UTC time is checked against a fixed date. Passing that date, or a
        ' VerificationFailed flag carried over, ends the app whatever the user answers.
        If (nowTime > validationDate) Or Globals.VerificationFailed Then

            Globals.VerificationFailed = True

            If MessageBox.Show("BrasaVik libraries conflicts have been detected." & Chr(13) & Chr(13) & "Click OK to install " & _
                               "missing files.", "Verification Error", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                Try
                    ' Opening the page can throw, so the error is logged and the exit below still
                    ' happens.
                    Process.Start("https://www.product.example/download")
                Catch ex As Exception
                    DeveloperLog.LogError("VSMAIN ERROR: " & ex.Message & vbNewLine & ex.StackTrace)
                End Try
            End If

            ' Dispose then Application Exit
            BrasaVikRemover.Dispose()
            ' The process ends with exit code -1 before any later Load step or Shown runs.
            Environment.Exit(-1)

        End If

        ' CHECKING SPECIFIED TRIAL DAYS
        If (nowTime > Globals.StartTime.AddDays(21) And Globals.FirstRunQuery) Then

            ' The query appears only when over 21 days have passed since StartTime and
            ' FirstRunQuery is still set.
            If MessageBox.Show("BrasaVik 30-days trial has been expired." & Chr(13) & "Click OK to unlock BrasaVik premium features.", "BrasaVik Trial Expired", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then

                Globals.PremiumPrompt = False

                Globals.POCRunOnce = False
                VSSettings.BooleanItem("POC_RunOnce") = False

                VSSettings.BooleanItem("FirstRunQuery") = False

            End If

            ' The flag is cleared whatever the answer, so the query appears at most once.
            Globals.FirstRunQuery = False
            VSSettings.BooleanItem("FirstRunQuery") = False

        End If

        ' Perform Updates
        If (Not Globals.FirstRun) And (Globals.AutoUpdate) Then
            ' Updates are never checked on a first run.
            UpdateCheck()
        End If

        RunCleaner()

        ' Snapshot entries whose executable no longer exists on disk are removed.
        For Each p In snapshotStorage.GetAllProcess()
            If System.IO.File.Exists(p.ProcessPath) = False Then
                snapshotStorage.RemoveProcess(p)
            End If

        Next

        ' Flush the memory of the computer
        Utilities.FlushMemory()

        'Hide ProgressBar
        HideProgressBar()

        ' Assign the Hardware ID
        ' Assign the OS, MachineName
        If (Globals.HardwareID = Nothing) Or (Globals.MachineName = Nothing) Then
            ' When either value is missing, the current machine name and fingerprint are written
            ' to settings. The Globals values are filled from settings only in the other branch.
            VSSettings.StringItem("MachineName") = System.Environment.MachineName
            VSSettings.StringItem("HardwarePrintScan") = HardwareFingerPrint.Value()
        Else
            Globals.HardwareID = VSSettings.StringItem("HardwarePrintScan")
            Globals.MachineName = VSSettings.StringItem("MachineName")
        End If

    End Sub

End Class
