' Implements the settings form's buttons: a full reset of stored and in-memory protection state, a
' manual update check, and browse and validate handlers for ten path text boxes. FullReset asks
' for confirmation, optionally clears the current user's logs, and clears the database, the
' ignored items and the recent-block list. It then takes fresh snapshots through _Main and
' rebuilds the user log and snapshot grids from what storage now holds. The path handlers read and
' write only their own text box, and they compare entries against UserDatabase.NULL_STR.
Imports System.Data.SQLite
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Net.Mail
Imports System.Management
Imports System.Security.Principal

Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    '*Settings Buttons

    'Reset
    Private Sub FullReset()
        ' Any exception from a reset step is caught and written to DeveloperLog with its message
        ' and stack trace, and the steps after it do not run.
        Try
            ' First confirmation gate: any answer other than Yes leaves every store, list and grid
            ' untouched.
            Dim mResult As DialogResult = MessageBox.Show(StringVault.GetString("", 4), StringVault.GetString("", 4), MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If mResult = DialogResult.Yes Then
                ' Second, independent question: only Yes clears the current user's logs, and the
                ' reset goes on with either answer.
                Dim dbresult As DialogResult = MessageBox.Show(StringVault.GetString("", 8), StringVault.GetString("", 2), MessageBoxButtons.YesNo)
                If dbresult = DialogResult.Yes Then
                    UserDatabase.ClearUserLogs(CurrentUserSid())
                End If
                ' The mini prompt stays open while the clearing and the first snapshot run, and it
                ' is closed again after TakeSnapshot.
                _Main.OpenMiniPrompt(StringVault.GetString("", 4), Nothing, 0, False)

                'Do it here since everything in this has to be done regardless
                UserDatabase.Clear()

                ' In-memory state is cleared along with the database so that nothing from before
                ' the reset survives in _Main or ShieldState.
                _Main.RecentBlockedProcesses.Clear()
                ShieldState.Barrel = Nothing

                'Unignore everything
                ShieldState.IgnoredItems.Clear()

                ' The prompt label is changed before TakeSnapshot, so the text shown during the
                ' snapshot differs from the text shown during clearing.
                _Main.MiniPromptForm.MessageLabel().Text = StringVault.GetString("", 6)
                _Main.BrasaVikService.TakeSnapshot()
                _Main.CloseMiniPrompt()

                ' IsReset is set before the advanced snapshot and the settings clear, so those
                ' calls run with the flag already true.
                ShieldState.IsReset = True
                _Main.TakeAdvancedSnapshot()
                UserDatabase.ClearSettings()

                ' The grid is rebuilt from the database rather than edited in place. Logs kept at
                ' the second question reappear here, and cleared logs leave the grid empty.
                UserLogGrid().Rows.Clear()

                For Each lg As UserLogItem In UserDatabase.GetUserLogs(CurrentUserSid())
                    UserLogGrid().Rows.Add(lg.DateTime, lg.Action, lg.Process, lg.Path, lg.Hash)
                Next
                ' Column 0 holds the DateTime added above, so a descending sort lists the newest
                ' entries first. ClearSelection leaves no row highlighted.
                UserLogGrid().Sort(UserLogGrid().Columns(0), System.ComponentModel.ListSortDirection.Descending)
                UserLogGrid().ClearSelection()

                SnapshotGrid().Rows.Clear()

                ' Rows come from snapshotStorage, which was filled by the snapshots taken during
                ' this reset. They are sorted ascending by process name, the first column.
                For Each s As ProcessItem In _Main.snapshotStorage.GetAllProcess()
                    SnapshotGrid().Rows.Add(s.ProcessName, s.ProcessPath, s.ProcessHash)
                Next

                SnapshotGrid().Sort(SnapshotGrid().Columns(0), System.ComponentModel.ListSortDirection.Ascending)
                SnapshotGrid().ClearSelection()

                ' Repaints the form so the rebuilt grids show at once.
                Me.Refresh()
                DeveloperLog.LogInfo(StringVault.GetString("", 3))
            End If

        Catch ex As Exception
            ' The logged text joins two vault strings with the exception message and stack trace.
            DeveloperLog.LogError(StringVault.GetString("", 3) + ex.Message & StringVault.GetString("", 6) & ex.StackTrace)
        End Try
    End Sub

    Private Sub DeleteSettingsButton_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' The flag is cleared before UpdateCheck so that this user-requested check runs with
    ''' ignoreUpdateNotify false.
    ''' </summary>
    Private Sub CheckForUpdates_Click(sender As Object, e As EventArgs)
        _Main.ignoreUpdateNotify = False
        _Main.UpdateCheck()
    End Sub

    ''' <summary>
    ''' A match blanks the box and shows a message. The match holds when the lowercased text equals
    ''' NULL_STR or the raw text equals NULL_STR lowercased.
    ''' </summary>
    Private Sub ValidatePath1_Click(sender As Object, e As EventArgs)
        If PathTextBox1().Text.ToLower = UserDatabase.NULL_STR Or PathTextBox1().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox1().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 3))
        End If
    End Sub
    ''' <summary>
    ''' Boxes 2 through 5 compare the raw text, so only NULL_STR exactly or its fully lowercased
    ''' form will match.
    ''' </summary>
    Private Sub ValidatePath2_Click(sender As Object, e As EventArgs)
        If PathTextBox2().Text = UserDatabase.NULL_STR Or PathTextBox2().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox2().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 6))
        End If
    End Sub
    Private Sub ValidatePath3_Click(sender As Object, e As EventArgs)
        If PathTextBox3().Text = UserDatabase.NULL_STR Or PathTextBox3().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox3().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 3))
        End If
    End Sub

    Private Sub ValidatePath4_Click(sender As Object, e As EventArgs)
        If PathTextBox4().Text = UserDatabase.NULL_STR Or PathTextBox4().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox4().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 0))
        End If
    End Sub

    Private Sub ValidatePath5_Click(sender As Object, e As EventArgs)
        If PathTextBox5().Text = UserDatabase.NULL_STR Or PathTextBox5().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox5().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 4))
        End If
    End Sub

    ''' <summary>
    ''' The dialog is rooted at MyComputer, and Using disposes it after each click. Cancel leaves
    ''' the box unchanged. On OK the chosen path is copied unless it equals NULL_STR, in which case
    ''' a message is shown instead.
    ''' </summary>
    Private Sub BrowsePath1_Click(sender As Object, e As EventArgs)
        Using _FolderBrowser As New FolderBrowserDialog
            _FolderBrowser.Description = StringVault.GetString("", 4)
            _FolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = _FolderBrowser.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                If Not _FolderBrowser.SelectedPath = UserDatabase.NULL_STR Then
                    PathTextBox1().Text = _FolderBrowser.SelectedPath
                Else
                    MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 8))
                End If
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Same flow as BrowsePath1, but it writes to PathTextBox2 and uses its own description and
    ''' message strings.
    ''' </summary>
    Private Sub BrowsePath2_Click(sender As Object, e As EventArgs)
        Using _FolderBrowser As New FolderBrowserDialog
            _FolderBrowser.Description = StringVault.GetString("", 7)
            _FolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = _FolderBrowser.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                If Not _FolderBrowser.SelectedPath = UserDatabase.NULL_STR Then
                    PathTextBox2().Text = _FolderBrowser.SelectedPath
                Else
                    MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 5))
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as BrowsePath1, targeting PathTextBox3.
    ''' </summary>
    Private Sub BrowsePath3_Click(sender As Object, e As EventArgs)
        Using _FolderBrowser As New FolderBrowserDialog
            _FolderBrowser.Description = StringVault.GetString("", 3)
            _FolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = _FolderBrowser.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                If Not _FolderBrowser.SelectedPath = UserDatabase.NULL_STR Then
                    PathTextBox3().Text = _FolderBrowser.SelectedPath
                Else
                    MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 8))
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as BrowsePath1, targeting PathTextBox4.
    ''' </summary>
    Private Sub BrowsePath4_Click(sender As Object, e As EventArgs)
        Using _FolderBrowser As New FolderBrowserDialog
            _FolderBrowser.Description = StringVault.GetString("", 0)
            _FolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = _FolderBrowser.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                If Not _FolderBrowser.SelectedPath = UserDatabase.NULL_STR Then
                    PathTextBox4().Text = _FolderBrowser.SelectedPath
                Else
                    MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 1))
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as BrowsePath1, targeting PathTextBox5.
    ''' </summary>
    Private Sub BrowsePath5_Click(sender As Object, e As EventArgs)
        Using _FolderBrowser As New FolderBrowserDialog
            _FolderBrowser.Description = StringVault.GetString("", 7)
            _FolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = _FolderBrowser.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                If Not _FolderBrowser.SelectedPath = UserDatabase.NULL_STR Then
                    PathTextBox5().Text = _FolderBrowser.SelectedPath
                Else
                    MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 8))
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Boxes 6 through 10 use the same lowercased-text comparison as ValidatePath1.
    ''' </summary>
    Private Sub ValidatePath6_Click(sender As Object, e As EventArgs)
        If PathTextBox6().Text.ToLower = UserDatabase.NULL_STR Or PathTextBox6().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox6().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 0))
        End If
    End Sub

    ''' <summary>
    ''' Same check as ValidatePath6, applied to PathTextBox7.
    ''' </summary>
    Private Sub ValidatePath7_Click(sender As Object, e As EventArgs)
        If PathTextBox7().Text.ToLower = UserDatabase.NULL_STR Or PathTextBox7().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox7().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 8))
        End If
    End Sub

    ''' <summary>
    ''' Same check as ValidatePath6, applied to PathTextBox8.
    ''' </summary>
    Private Sub ValidatePath8_Click(sender As Object, e As EventArgs)
        If PathTextBox8().Text.ToLower = UserDatabase.NULL_STR Or PathTextBox8().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox8().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 8))
        End If
    End Sub

    ''' <summary>
    ''' Same check as ValidatePath6, applied to PathTextBox9.
    ''' </summary>
    Private Sub ValidatePath9_Click(sender As Object, e As EventArgs)
        If PathTextBox9().Text.ToLower = UserDatabase.NULL_STR Or PathTextBox9().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox9().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 8))
        End If
    End Sub

    ''' <summary>
    ''' Same check as ValidatePath6, applied to PathTextBox10.
    ''' </summary>
    Private Sub ValidatePath10_Click(sender As Object, e As EventArgs)
        If PathTextBox10().Text.ToLower = UserDatabase.NULL_STR Or PathTextBox10().Text = UserDatabase.NULL_STR.ToLower Then
            PathTextBox10().Text = Nothing
            MsgBox(UserDatabase.NULL_STR + StringVault.GetString("", 6))
        End If
    End Sub

#Region "Startup/View"

    ''' <summary>
    ''' Unlike BrowsePath1 to 5, this handler copies whatever folder is chosen on OK, without
    ''' comparing it to NULL_STR.
    ''' </summary>
    Private Sub BrowsePath6_Click(sender As Object, e As EventArgs)
        Using _FolderBrowser As New FolderBrowserDialog
            _FolderBrowser.Description = StringVault.GetString("", 4)
            _FolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = _FolderBrowser.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                PathTextBox6().Text = _FolderBrowser.SelectedPath
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Same flow as BrowsePath6, writing the chosen folder to PathTextBox7 without a NULL_STR
    ''' comparison.
    ''' </summary>
    Private Sub BrowsePath7_Click(sender As Object, e As EventArgs)
        Using _FolderBrowser As New FolderBrowserDialog
            _FolderBrowser.Description = StringVault.GetString("", 0)
            _FolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = _FolderBrowser.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                PathTextBox7().Text = _FolderBrowser.SelectedPath
            End If
        End Using
    End Sub

#End Region

End Class
