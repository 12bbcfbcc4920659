' Builds a snapshot of installed programs, each kept as a ProcessItem holding a name, a lower-case
' path and a SHA-256 hash, and switches protection mode when devices come and go.
' TakeAdvancedSnapshot first asks the user to confirm and then shows a mini prompt. It reads
' candidate paths from the machine-wide Uninstall registry key and the per-user app package
' Families key, then normalises and hashes each one, passes qualifying entries to
' Settings.AddToSnapshot, and closes the prompt. The sync worker merges a server-supplied process
' list into the local snapshot and may trigger a global sync. WndProc turns smart mode on when a
' device arrives and re-applies the current mode with the scan flags reset when one is removed.
Imports Microsoft.Win32
Imports System.Management
Imports System.ServiceModel
Imports System.Diagnostics
Imports System.IO
Imports System.Timers
Imports System.Security.AccessControl
Imports System.Net.NetworkInformation
Imports System.Resources
Imports System.Collections.Concurrent

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Taking Snapshot of the Pre Installed and Pre Existing Programs on the system.
    ''' </summary>
    Public Sub TakeAdvancedSnapshot()
        ' Nothing is scanned unless the advanced-snapshot flag is set and the user then answers
        ' Yes.
        If Variables.ActiveAdvSnapshot = True Then

            Dim Result = MessageBox.Show(Prefix.BodyText8, Prefix.HeaderText6, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

            If (Result = DialogResult.Yes) Then
                'Function to open Mini Prompt
                OpenMiniPrompt("Hold on a minute. We are building you a Safer <b>PC</b>.", Nothing, 0, False)
                ' Opened read-only. If the key is absent, regkeyUninstall is Nothing and the first
                ' GetSubKeyNames call throws into the Catch below, so the Store-apps pass still
                ' runs.
                Dim regkeyUninstall As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", False)
                Dim Reg2_Path As String
                Dim str_Path, str_Path_Lower, str_SHA256, str_Value, DisplayName As String
                Dim reg2_key As RegistryKey
                str_Path_Lower = Nothing
                ' The Try encloses both loops, so an exception on any single value ends the whole
                ' uninstall pass rather than just skipping that value.
                Try
                    For Each Reg2_Path In regkeyUninstall.GetSubKeyNames()
                        reg2_key = regkeyUninstall.OpenSubKey(Reg2_Path)
                        ' The data of every value under every uninstall subkey is treated as a
                        ' candidate path, whatever the value's name.
                        For Each str_Path In reg2_key.GetValueNames()
                            If (str_Path Is Nothing) Then
                                Continue For
                            End If
                            str_Value = reg2_key.GetValue(str_Path).ToString().ToLower()
                            str_Path_Lower = str_Value.ToLower()
                            ' Strips every character Path treats as invalid, so a quoted
                            ' "c:\program files\app\app.exe" becomes c:\program files\app\app.exe.
                            Dim invalidPathChars = Path.GetInvalidPathChars()
                            For Each c As Char In invalidPathChars
                                str_Path_Lower = str_Path_Lower.Replace(c, "")
                            Next
                            ' A leading Settings.SystemRootPath is replaced by the lower-cased
                            ' root of the system drive, for example c:\ when the system directory
                            ' is C:\Windows\system32.
                            If str_Path_Lower.StartsWith(Settings.SystemRootPath) Then
                                str_Path_Lower = str_Path_Lower.Replace(Settings.SystemRootPath, Path.GetPathRoot(Environment.SystemDirectory).ToLower())
                            End If
                            ' A tilde is taken as a short 8.3 name and expanded with
                            ' Utilities.GetLongFilename, so the stored path uses the long form.
                            If str_Path_Lower.Contains("~") Then
                                str_Path_Lower = Utilities.GetLongFilename(str_Path_Lower).ToLower()
                            End If
                            ' Takes the text after the last backslash, so c:\program
                            ' files\app\app.exe gives app.exe. With no backslash, LastIndexOf
                            ' returns -1 and the whole string is used.
                            DisplayName = str_Path_Lower.Substring(str_Path_Lower.LastIndexOf("\") + 1).ToLower()
                            str_SHA256 = BrasaVikService.GetSHA256(str_Path_Lower)
                            If (str_SHA256.Length = 64) And Not (str_Path_Lower.Contains("\system32") Or str_Path_Lower.Contains("\system") Or str_Path_Lower.Contains("\syswow64") Or str_Path_Lower.Contains("doc_") Or str_Path_Lower.Contains("temp")) Then
                                Settings.AddToSnapshot(New ProcessItem(0, DisplayName, str_Path_Lower, str_SHA256, Nothing))

                                ' New String(5) creates six slots, indices 0 to 5, which are
                                ' joined into one log line.
                                Dim prefix0 As String() = New String(5) {}
                                prefix0(0) = "New Process Added ["
                                prefix0(1) = DisplayName
                                prefix0(2) = "]: ["
                                prefix0(3) = str_Path_Lower
                                prefix0(4) = "]: ["
                                prefix0(5) = str_SHA256
                                DeveloperLog.LogInfo(String.Concat(prefix0))
                            End If
                        Next
                        ' Each subkey is closed once its values are read; the outer key is closed
                        ' in the Finally.
                        reg2_key.Close()
                    Next
                Catch ex As Exception
                    DeveloperLog.LogError(("Main.vb-TakeCustomSnapshot(): " + ex.Message + vbCrLf + ex.StackTrace))
                Finally
                    If (Not (regkeyUninstall) Is Nothing) Then
                        regkeyUninstall.Close()
                    End If
                End Try

                'Microsoft Windows Store Apps

                If Variables.OSVersion <= Prefix.Field1 Then
                    ' When the OS version is at or below Prefix.Field1, the Classes\Local Settings
                    ' path is read; otherwise the shorter AppModel path is used.
                    reg2_key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Classes\Local Settings\Software\Microsoft\Windows\CurrentVersion\AppModel\Repository\Families", False)
                Else
                    reg2_key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\AppModel\Repository\Families", False)
                End If
                str_Path_Lower = Nothing
                Try
                    ' Here the value names, not their data, are the candidates; each name is
                    ' lower-cased and then cleaned like a path.
                    For Each str_Path In reg2_key.GetValueNames()
                        Dim str_Path_Raw As String = str_Path.ToLower()
                        str_Path_Lower = str_Path_Raw.ToLower()
                        ' Names starting with a dot are skipped without any hashing.
                        If Not (str_Path_Lower.StartsWith(".")) Then

                            ' Replace removes every occurrence, not just the trailing one, so
                            ' pkg__0 becomes pkg.
                            If (str_Path_Lower.EndsWith("__0")) Then
                                str_Path_Lower = str_Path_Lower.Replace("__0", "")
                            End If

                            ' Same handling for a trailing _00: for example, family_00 becomes
                            ' family.
                            If (str_Path_Lower.EndsWith("_00")) Then
                                str_Path_Lower = str_Path_Lower.Replace("_00", "")
                            End If

                            Dim invalidPathChars = Path.GetInvalidPathChars()
                            For Each c As Char In invalidPathChars
                                str_Path_Lower = str_Path_Lower.Replace(c, "")
                            Next
                            If str_Path_Lower.StartsWith(Settings.SystemRootPath) Then
                                str_Path_Lower = str_Path_Lower.Replace(Settings.SystemRootPath, Path.GetPathRoot(Environment.SystemDirectory).ToLower())
                            End If
                            If str_Path_Lower.Contains("~") Then
                                str_Path_Lower = Utilities.GetLongFilename(str_Path_Lower).ToLower()
                            End If
                            DisplayName = str_Path_Lower.Substring(str_Path_Lower.LastIndexOf("\") + 1).ToLower()
                            str_SHA256 = BrasaVikService.GetSHA256(str_Path_Lower)
                            ' Besides the 64-character hash check, the listed package families are
                            ' excluded. Note that microsoft.app is matched only at the end, while
                            ' the others are matched anywhere in the name.
                            If (str_SHA256.Length = 64) And Not (str_Path_Lower.Contains("microsoft.windowsstore") Or str_Path_Lower.EndsWith("microsoft.app") Or str_Path_Lower.Contains("microsoft.windowscommunicationapps") Or str_Path_Lower.Contains("microsoft.bingmaps") Or str_Path_Lower.Contains("microsoft.skydrive") Or str_Path_Lower.Contains("tempmicrosoft.bingweather")) Then
                                Settings.AddToSnapshot(New ProcessItem(0, DisplayName, str_Path_Lower, str_SHA256, Nothing))
                                Dim prefix0 As String() = New String(5) {}
                                prefix0(0) = "New Process Added ["
                                prefix0(1) = DisplayName
                                prefix0(2) = "]: ["
                                prefix0(3) = str_Path_Lower
                                prefix0(4) = "]: ["
                                prefix0(5) = str_SHA256
                                DeveloperLog.LogInfo(String.Concat(prefix0))
                            End If
                        Else
                            Continue For
                        End If
                    Next
                Catch ex As Exception
                    DeveloperLog.LogError(("Main.vb-TakeCustomSnapshot(): " + ex.Message + vbCrLf + ex.StackTrace))
                Finally
                    ' If the Families key was absent, reg2_key is Nothing, GetValueNames throws
                    ' into the Catch, and nothing is closed here.
                    If (Not (reg2_key) Is Nothing) Then
                        reg2_key.Close()
                    End If
                End Try

                ' Closed only after both passes; when the user answers No, the prompt is never
                ' opened.
                CloseMiniPrompt()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The IsBusy check avoids calling RunWorkerAsync on a running worker, which BackgroundWorker
    ''' rejects with InvalidOperationException.
    ''' </summary>
    Public Sub BackgroundWorkerAfterVSLoadsHandler()

        If BackgroundWorkerAfterVSLoads.IsBusy Then
            Exit Sub
        End If

        BackgroundWorkerAfterVSLoads.RunWorkerAsync()
    End Sub

    Private Sub OnBackgroundWorkerAfterVSLoads_RuncompletedWork(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerAfterVSLoads.RunWorkerCompleted
        BackgroundWorkerAfterVSLoads.CancelAsync()
    End Sub

    ''' <summary>
    ''' Same idle guard as above, applied to the snapshot sync worker.
    ''' </summary>
    Public Sub BackgroundWorkerSyncSnapshotHandler()
        If BackgroundWorkerSyncSnapshot.IsBusy Then
            Exit Sub
        End If

        BackgroundWorkerSyncSnapshot.RunWorkerAsync()
    End Sub

    Private Sub OnBackgroundWorkerSyncSnapshot_RuncompletedWork(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerSyncSnapshot.RunWorkerCompleted

        BackgroundWorkerSyncSnapshot.CancelAsync()
    End Sub

    Private Sub OnBackgroundWorkerSyncSnapshot_RunWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerSyncSnapshot.DoWork

        Try
            ' The server list is fetched before any flag or connection check, so the request
            ' happens on every run.
            Dim ProcessListFromServer As List(Of ProcessItem) = HttpHelper.GetMasterProcessList()
            ' Merging happens only when both snapshot flags are on and the internet check passes.
            If (Variables.ActiveGlobalSnapshot = True) And (Variables.ActiveAdvSnapshot = True) And Utilities.CheckForInternetConnection() Then
                If (ProcessListFromServer.Count > 0) Then
                    For Each item As ProcessItem In ProcessListFromServer
                        ' List.Contains relies on ProcessItem's Equals to decide whether an item
                        ' is already stored; GetAllProcess is called again for every server item.
                        If Not (snapshotStorage.GetAllProcess().Contains(item)) Then
                            Settings.AddToSnapshot(item)
                        End If
                    Next
                End If
                Console.WriteLine("Syncing Complete. Total " + ProcessListFromServer.Count.ToString() + " items.")
            End If

            ' Compares counts after the merge: a server list of 120 against 125 local items
            ' triggers SyncGlobalSnapshot when the global flag is set, while 120 against 120 does
            ' not.
            If ProcessListFromServer.Count <> snapshotStorage.GetAllProcess().Count Then
                If (Variables.ActiveGlobalSnapshot = True) Then
                    Settings.SyncGlobalSnapshot()
                End If
            End If

        Catch ex As Exception

            DeveloperLog.LogError("Main.vb-OnBackgroundWorkerSyncSnapshot_RunWork(): " + ex.Message + vbCrLf + ex.StackTrace)
            ' Errors, including a Nothing server list, are logged and end the work;
            ' RunWorkerCompleted still fires afterwards.
            Exit Sub
        End Try

    End Sub

    Public Delegate Sub UpdateMenuItemDelegate(ByVal currentMode As VSMode)

    Public Delegate Sub CheckForProgramsAndFeaturesDelegate(ByVal currentMode As VSMode)

    Public Delegate Sub MainOnTopDelegate()

    Public Delegate Sub ToggleVSInSmartModeDelegate(ByVal currentMode As VSMode)

    ''' <summary>
    ''' Standard wParam codes of the Windows WM_DEVICECHANGE message; only arrival and
    ''' remove-complete are acted on below.
    ''' </summary>
    Enum WM_DEVICECHANGE_WPPARAMS
        DBT_DEVICEARRIVAL = &H8000
        DBT_DEVICEREMOVEPENDING = &H8003
        DBT_DEVICEREMOVECOMPLETE = &H8004
        DBT_DEVICEQUERYREMOVE = &H8001
        DBT_CONFIGCHANGED = 24
        DBT_CONFIGCHANGECANCELED = 25
        DBT_DEVNODES_CHANGED = 7
        DBT_QUERYCHANGECONFIG = 23
        DBT_DEVICEQUERYREMOVEFAILED = &H8002
        DBT_DEVICETYPESPECIFIC = &H8005
        DBT_CUSTOMEVENT = &H8006
        DBT_USERDEFINED = &HFFFF
    End Enum

    ''' <summary>
    ''' LinkDemand requires callers to hold unmanaged-code permission, as the base Form.WndProc
    ''' does.
    ''' </summary>
    <Global.System.Security.Permissions.SecurityPermission(Global.System.Security.Permissions.SecurityAction.LinkDemand, Flags:=Global.System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)>
    Protected Overrides Sub WndProc(ByRef m As Message)

        Try
            ' Messages other than device changes go straight to the base handler.
            If (m.Msg = WM_DEVICECHANGE) Then
                Dim wParam As IntPtr = m.WParam
                ' Select Case compares IntPtr values, so each Case builds an IntPtr from the enum
                ' code.
                Select Case wParam
                    Case New IntPtr(WM_DEVICECHANGE_WPPARAMS.DBT_DEVICEARRIVAL)
                        ' On arrival, the mode changes only if it is SmartOFF and smart protection
                        ' is enabled. In that case system scan is turned off, automatic scan is
                        ' turned on, and the mode becomes SmartON.
                        If (GetMode() = VSMode.SmartOFF) Then
                            If (Variables.IsSmartEnabled = True) Then
                                Variables.IsSmartEnabledFromTrayMenu = True
                                Console.WriteLine("USB Device Attached. Enabling SMART Protection")
                                Variables.ActiveSystemScan = False
                                Variables.ActiveVSAutomaticScan = True
                                SetMode(VSMode.SmartON)
                                DeveloperLog.LogInfo("USB Device Attached. Disabling SMART Protection")
                            End If
                        End If

                    Case New IntPtr(WM_DEVICECHANGE_WPPARAMS.DBT_DEVICEREMOVECOMPLETE)
                        ' On removal, the current mode is captured, the scan flags are set the
                        ' opposite way to arrival, and the same mode is re-applied so SetMode runs
                        ' with the new flags.
                        Dim currentMode As VSMode = GetMode()
                        Variables.IsSmartEnabledFromTrayMenu = False
                        Variables.ActiveSystemScan = True
                        Variables.ActiveVSAutomaticScan = False

                        SetMode(currentMode)
                End Select

            End If

            ' Runs inside the Try, so if the handling above throws, the base handler is skipped
            ' for that message.
            MyBase.WndProc(m)
        Catch ex As Exception
            DeveloperLog.LogError(("Main.vb-WndProc(): " + ex.Message + vbCrLf + ex.StackTrace))
        End Try

    End Sub

    ' Timer to Revert Back and Re-Enable the Minimized Prompt

    Private Sub ReactivateShield(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' The signature matches ElapsedEventHandler, so this can be attached to a
        ' System.Timers.Timer; it only forwards to ReactivateTimerElapsed.
        ReactivateTimerElapsed()
    End Sub

End Class
