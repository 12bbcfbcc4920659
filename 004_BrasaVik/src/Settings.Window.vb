' Settings form that, when first displayed, reopens the page stored in AppSettings._ActivePage,
' and on closing decides whether the close may proceed during first-run startup. Closing reads
' shared AppSettings state (StartupComplete, _ActivePage, registration and animation flags) and
' the Main form captured in the constructor, whose GetMode result chooses which confirmation
' appears. If registration was not confirmed before startup finished, the serial fields are
' cleared and the stored serial code and status are overwritten. Errors during closing are only
' logged.
Imports Microsoft.Win32

Partial Public Class Settings
    Inherits Form

    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents ckAutoUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents cmdUserFFC As System.Windows.Forms.Button
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents nudUserFFRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents ckUserUseCustomFFC As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserFFCEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents ckUserCoreFCP As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserCoreFCW As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserCoreFCR As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserCoreFCI As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserCoreFCC As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserExtRE As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserCoreRE As System.Windows.Forms.CheckBox
    Friend WithEvents nudUserSimpleFirewallRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents ckAutoCheckVersion As System.Windows.Forms.CheckBox
    Friend WithEvents ckAutoCheckDefs As System.Windows.Forms.CheckBox
    Friend WithEvents ckUserSimpleFirewallEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents cmdToggleService As System.Windows.Forms.Button
    Friend WithEvents ckAdvUser As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Read by the closing handler; while it is False and startup is incomplete, closing discards
    ''' the entered serial number.
    ''' </summary>
    Public registrationConfirmed As Boolean = False
    Public Utilities As New Utilities
    Private loadtabpage As Integer = 0
    ''' <summary>
    ''' When True, the Shown handler returns without restoring any page.
    ''' </summary>
    Private FormIsAdmin As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Main = My.Forms.Main

    End Sub

    ''' <summary>
    ''' Runs when the form is first displayed. It calls the one RestorePage method that matches
    ''' _ActivePage from 1 to 13, and any other value, such as 0, restores nothing.
    ''' </summary>
    Private Sub Restorepage(sender As Object, e As EventArgs) Handles Me.Shown

        If FormIsAdmin = True Then
            Return
        End If

        If AppSettings._ActivePage = 1 Then
            RestorePage1()
        End If
        If AppSettings._ActivePage = 2 Then
            RestorePage2()
        End If
        If AppSettings._ActivePage = 3 Then
            RestorePage3()
        End If
        If AppSettings._ActivePage = 4 Then
            RestorePage4()
        End If
        If AppSettings._ActivePage = 5 Then
            RestorePage5()
        End If
        If AppSettings._ActivePage = 6 Then
            RestorePage6()
        End If
        If AppSettings._ActivePage = 7 Then
            RestorePage7()
        End If
        If AppSettings._ActivePage = 8 Then
            RestorePage8()
        End If
        If AppSettings._ActivePage = 9 Then
            RestorePage9()
        End If
        If AppSettings._ActivePage = 10 Then
            RestorePage10()
        End If
        If AppSettings._ActivePage = 11 Then
            RestorePage11()
        End If
        If AppSettings._ActivePage = 12 Then
            RestorePage12()
        End If
        If AppSettings._ActivePage = 13 Then
            RestorePage13()
        End If

    End Sub

    Private Sub Settings_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try

            If Not AppSettings.StartupComplete And AppSettings._ActivePage = 12 Then
                ' VB's And does not short-circuit, so GetMode runs even when registration is
                ' already confirmed. With an expired mode and no registration, Yes also closes
                ' Main, and No cancels this close.
                If Not registrationConfirmed And _Main.GetMode = VSMode.Expired Then
                    Dim msg As DialogResult = MessageBox.Show(TextResources.Message13, TextResources.Menu8, MessageBoxButtons.YesNo)

                    If msg = DialogResult.Yes Then
                        _Main.Close()
                    Else
                        e.Cancel = True

                        Return
                    End If

                End If

                ' For any mode other than Expired, one Yes/No prompt guards the close, and any
                ' answer except Yes cancels it.
                If _Main.GetMode <> VSMode.Expired Then
                    If MessageBox.Show(TextResources.Message2, TextResources.Message13, MessageBoxButtons.YesNo) <> DialogResult.Yes Then
                        e.Cancel = True
                        Return
                    End If
                End If

            End If

            ' Reached on any page once the close was not cancelled above, so an unconfirmed entry
            ' is discarded whenever startup has not completed.
            If Not AppSettings.StartupComplete And Not registrationConfirmed Then
                'continue to close but unregister it
                tx_SN.Text = Nothing

                'remove serial number
                txtTrialLicense.Text = Nothing

                'write serial number
                AppSettings.SerialNumberCode = TextResources.Message13
                AppSettings.SerialNumberStatus = TextResources.Message6
            End If

            ' The form is hidden first so the mini prompt appears alone while the snapshot is
            ' reset and processes are re-read. Clearing AllowAnimation afterwards keeps this block
            ' from running on a later close until the flag is set again.
            If AppSettings.AllowDirectoryMonitoring And AppSettings.AllowAnimation Then
                Me.Hide()
                _Main.OpenMiniPrompt(TextResources.Message2, Nothing, 0, False)

                HttpHelper.ResetSnapshot()
                ProcessScan.GetProcesses()

                AppSettings.AllowAnimation = False

                _Main.CloseMiniPrompt()
            End If

            ' Runs on every close that gets this far, and MinimizeToTray is reset each time.
            Utilities.FlushMemory()
            AppSettings.MinimizeToTray = False
        Catch ex As Exception

            ' Errors are only logged with their message and stack trace. e.Cancel keeps whatever
            ' value it had, so the close normally still goes ahead.
            DeveloperLog.LogError(TextResources.Message4 & ex.Message & TextResources.Message3 & ex.StackTrace)

        End Try

    End Sub

End Class
