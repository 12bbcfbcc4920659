' Handles the context-menu and button actions of the settings form's quarantine grid and
' command-line filter grid. A click on the command-line grid stores a hit test in QuarantineEntry,
' and every per-row action later reads its row index, so a click must come before those actions.
' Quarantine row actions read the file name, original path and hash from the row, locate the
' stored copy under the application's quarantineStorage folder, act on it after a Yes/No prompt,
' report a UserLogItem to _Main.quarantineStorage and then drop the grid row. Clear actions delete
' every file in that folder, call RefreshList and empty the grid, and all errors are sent to
' DeveloperLog.
Partial Class Settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Wraps the hti field so that handlers started from a context menu know which row was clicked.
    ''' </summary>
    Private Property QuarantineEntry As DataGridView.HitTestInfo
        Get
            Return hti
        End Get
        Set(value As DataGridView.HitTestInfo)
            hti = value
        End Set
    End Property

    Private Sub Quarantine_moveitemtooriginal(sender As Object, e As EventArgs)
        Try
            ' Cells are read by position: 1 is the file name, 2 the original path and 3 the hash,
            ' so reordering the grid's columns would feed the wrong values into every step below.
            Dim filename As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(1).Value
            Dim path As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(2).Value
            Dim hash As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(3).Value
            ' For example, a file name of "a.exe" gives AppLocation() &
            ' "\quarantineStorage\a.exe.vir".
            Dim VirusFile As String = AppLocation() & "\quarantineStorage\" & filename & ".vir"
            If MessageBox.Show("You are about to restore the file to its original path:" & vbNewLine & path, "Do you wish to continue?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                ' If the stored copy is already gone, the record is still removed and the row
                ' dropped, so entries without a file can still be cleared.
                If IO.File.Exists(VirusFile) Then
                    ' MoveFile called with two arguments does not overwrite, so an existing file
                    ' at the original path throws; the Catch logs it and both the record and the
                    ' row stay.
                    FileIO.FileSystem.MoveFile(VirusFile, path)
                End If
                ' The current time and the action text "Restored" go into the item passed to
                ' RemoveItem; the delete handlers pass "Deleted" or "DeletedEntry" instead.
                _Main.quarantineStorage.RemoveItem(New UserLogItem(DateTime.Now, "", "Restored", filename, path, hash))
            Else
                ' Declining leaves the file, the record and the grid row untouched.
                Exit Sub
            End If
            ' The row is removed only after the file and record steps finish, because any
            ' exception above jumps to the Catch and skips this line.
            dgvQuarantinedFiles.Rows.Remove(dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex))
        Catch ex As Exception
            DeveloperLog.LogError("Remove Item failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Overloads Sub Quarantine_removeitem(sender As Object, e As EventArgs)
        Try
            Dim filename As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(1).Value
            Dim path As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(2).Value
            Dim hash As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(3).Value
            Dim VirusFile As String = AppLocation() & "\quarantineStorage\" & filename & ".vir"
            If MessageBox.Show("You are about to remove the item from the quarantine:" & vbNewLine & path, "Do you wish to continue?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                If IO.File.Exists(VirusFile) Then
                    ' The stored copy is deleted for good, and nothing is written to the original
                    ' path.
                    FileIO.FileSystem.DeleteFile(VirusFile)
                End If
                _Main.quarantineStorage.RemoveItem(New UserLogItem(DateTime.Now, "", "Deleted", filename, path, hash))
            Else
                Exit Sub
            End If
            dgvQuarantinedFiles.Rows.Remove(dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex))
        Catch ex As Exception
            DeveloperLog.LogError("Remove Item failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Overloads Sub Quarantine_removeitemfromONLYrecord(sender As Object, e As EventArgs)
        Try
            Dim filename As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(1).Value
            Dim path As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(2).Value
            Dim hash As String = dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex).Cells(3).Value
            Dim VirusFile As String = AppLocation() & "\quarantineStorage\" & filename & ".vir"
            If MessageBox.Show("You are about to remove the item from the quarantine:" & vbNewLine & path, "Do you wish to continue?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                If IO.File.Exists(VirusFile) Then
                    FileIO.FileSystem.DeleteFile(VirusFile)
                End If
                ' The action text "DeletedEntry" is what sets this handler apart from
                ' Quarantine_removeitem, and the stored .vir file is deleted here as well.
                _Main.quarantineStorage.RemoveItem(New UserLogItem(DateTime.Now, "", "DeletedEntry", filename, path, hash))
            Else
                Exit Sub
            End If
            dgvQuarantinedFiles.Rows.Remove(dgvQuarantinedFiles.Rows(QuarantineEntry.RowIndex))
        Catch ex As Exception
            DeveloperLog.LogError("Remove Item failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Overloads Sub Quarantine_removeallitems(sender As Object, e As EventArgs)
        Try
            Dim QuarantineDir As String = AppLocation() & "\quarantineStorage\"
            If MessageBox.Show("You are about to clear the whole quarantine." & vbNewLine & "This action cannot be undone!", "Do you wish to continue?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                If IO.Directory.Exists(QuarantineDir) Then
                    Dim files As String() = IO.Directory.GetFiles(QuarantineDir)
                    ' Every file in the folder is deleted, not only .vir files; if one delete
                    ' throws, the loop stops and RefreshList and the grid clearing are skipped.
                    For index As Integer = 0 To files.Length - 1
                        Dim file As String = files(index)
                        IO.File.Delete(file)
                    Next
                End If
                ' RefreshList runs after the files are gone so that it sees the emptied folder,
                ' and the grid is then cleared directly.
                RefreshList()
                dgvQuarantinedFiles.Rows.Clear()
            Else
                Exit Sub
            End If
        Catch ex As Exception
            DeveloperLog.LogError("Clear list failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the same prompt, deletion, RefreshList and grid clearing steps as
    ''' Quarantine_removeallitems.
    ''' </summary>
    Private Overloads Sub Quarantine_clearallitems(sender As Object, e As EventArgs)
        Try
            Dim QuarantineDir As String = AppLocation() & "\quarantineStorage\"
            If MessageBox.Show("You are about to clear the whole quarantine." & vbNewLine & "This action cannot be undone!", "Do you wish to continue?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                If IO.Directory.Exists(QuarantineDir) Then
                    Dim files As String() = IO.Directory.GetFiles(QuarantineDir)
                    For index As Integer = 0 To files.Length - 1
                        Dim file As String = files(index)
                        IO.File.Delete(file)
                    Next
                End If
                RefreshList()
                dgvQuarantinedFiles.Rows.Clear()
            Else
                Exit Sub
            End If
        Catch ex As Exception
            DeveloperLog.LogError("Clear list failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Overloads Sub btnClearList_Click(sender As Object, e As EventArgs)
        ' The button only delegates, so the same routine can be called without event arguments.
        Quarantine_removeallitemsfromONlyTHISrecord()
    End Sub

    Private Overloads Sub Quarantine_removeallitemsfromONlyTHISrecord()
        Try
            Dim QuarantineDir As String = AppLocation() & "\quarantineStorage\"
            ' An empty folder skips the prompt entirely; a missing folder makes GetFiles throw
            ' before the Exists check below, the Catch logs it and populateUserLog is not reached.
            If IO.Directory.GetFiles(QuarantineDir).Length > 0 Then
                If MessageBox.Show("You are about to clear the whole quarantine." & vbNewLine & "This action cannot be undone!", "Do you wish to continue?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    ' The button is hidden as soon as the user confirms, before any file is
                    ' deleted.
                    btnClearList.Visible = False
                    If IO.Directory.Exists(QuarantineDir) Then
                        Dim files As String() = IO.Directory.GetFiles(QuarantineDir)
                        For index As Integer = 0 To files.Length - 1
                            Dim file As String = files(index)
                            IO.File.Delete(file)
                        Next
                    End If
                    RefreshList()
                    dgvQuarantinedFiles.Rows.Clear()
                End If
            End If
            ' populateUserLog runs whether or not anything was cleared, including after the user
            ' answers No.
            populateUserLog()
        Catch ex As Exception
            DeveloperLog.LogError("Clear list failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Sub pnlQuarantine_MouseWheel(sender As Object, e As MouseEventArgs)
        Try
            ' A positive Delta means the wheel turned upward; each wheel event becomes one Up or
            ' Down key press sent to the active application, which moves whichever control has
            ' focus.
            If e.Delta > 0 Then
                System.Windows.Forms.SendKeys.Send("{UP}")
            Else
                System.Windows.Forms.SendKeys.Send("{DOWN}")
            End If
        Catch ex As Exception
            DeveloperLog.LogError("Mouse scroll failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Sub Commandline_removeentry(sender As Object, e As EventArgs)
        Try
            ' Column 0 holds the filter text, and that same text is the key passed to RemoveItem.
            Dim cmdline As String = dgvCommandline.Rows(QuarantineEntry.RowIndex).Cells(0).Value
            If MessageBox.Show("You are about to remove the filter for:" & vbNewLine & cmdline, "Do you wish to continue?", MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then
                Exit Sub
            Else
                _Main.commandlineStorage.RemoveItem(cmdline)
            End If
            ' The grid row goes first, and then populateIgnoreList rebuilds the related list from
            ' the updated storage.
            dgvCommandline.Rows.Remove(dgvCommandline.Rows(QuarantineEntry.RowIndex))
            populateIgnoreList()
        Catch ex As Exception
            DeveloperLog.LogError("Remove Commandline entry failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Sub Commandline_removeallentries(sender As Object, e As EventArgs)
        Try
            ' The clicked row's text is read only to append it to the prompt; the action itself
            ' removes every stored filter.
            Dim cmdline As String = dgvCommandline.Rows(QuarantineEntry.RowIndex).Cells(0).Value
            If MessageBox.Show("You are about to remove ALL commandline filters." & vbNewLine & "This action cannot be undone." & cmdline, "Do you wish to continue?", MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then
                Exit Sub
            Else
                ' Each filter returned by GetAllCommandLines is removed one at a time through
                ' RemoveItem.
                For Each filter As String In _Main.commandlineStorage.GetAllCommandLines()
                    _Main.commandlineStorage.RemoveItem(filter)
                Next
            End If
            dgvCommandline.Rows.Clear()
            populateIgnoreList()
        Catch ex As Exception
            DeveloperLog.LogError("Remove Commandline entry failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Sub Commandline_cellmouseclick(sender As Object, e As MouseEventArgs)
        ' Only left and right clicks replace the stored hit test, so other buttons leave
        ' QuarantineEntry pointing at the previously clicked row.
        If e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Then
            dgvCommandline.ClearSelection()

            ' In this file, this is the one assignment to QuarantineEntry, and the quarantine row
            ' handlers read this same value.
            QuarantineEntry = dgvCommandline.HitTest(e.X, e.Y)

            ' A left click on a cell only selects its row; a right click also opens the
            ' single-entry menu at the mouse position.
            If QuarantineEntry.Type = Windows.Forms.DataGridViewHitTestType.Cell Then
                dgvCommandline.Rows(QuarantineEntry.RowIndex).Selected = True
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    cmsCommandlineEntry.Show(dgvCommandline, New Point(e.X, e.Y))
                End If
            End If
            ' On a row header, a right click opens the selection menu instead of the entry menu.
            If QuarantineEntry.Type = Windows.Forms.DataGridViewHitTestType.RowHeader Then
                dgvCommandline.Rows(QuarantineEntry.RowIndex).Selected = True
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    cmsCommandlineSelection.Show(dgvCommandline, New Point(e.X, e.Y))
                End If
            End If
        End If
    End Sub

End Class
