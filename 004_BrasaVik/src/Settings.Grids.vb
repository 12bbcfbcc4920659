' Handles mouse input and context-menu actions for the two grids on the Settings form: Allowed,
' which lists snapshot entries, and Log, which lists events with a status in column 1. Each
' MouseDown handler hit-tests the click and stores the result in the shared hti field. The menu
' item handlers later read hti.RowIndex to find the row to act on, so they depend on a MouseDown
' having run first. Removals update the grid, CommonDb and _Main.snapshotStorage together and set
' UpdateSnapshots; deny actions go only to CommonDb.
Imports Microsoft.Win32
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.ServiceModel
Imports System.Management
Imports System.Web.Script.Serialization
Imports System.Data.SQLite

Partial Public Class Settings
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' A left or right click clears the selection and selects the row under the pointer. On a right
	''' click, a cell opens CMAllowed and a row header opens CMSnapshots, both placed at the click
	''' point.
	''' </summary>
	Private Sub Process_DataGridView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		If e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Then
			Allowed.ClearSelection()

			' This stored hit result is what RemoveFromSnapshots and RemoveFromRuleList read, so
			' every later menu action targets the row clicked here.
			hti = Allowed.HitTest(e.X, e.Y)

			If hti.Type = DataGridViewHitTestType.Cell Then
				Allowed.Rows(hti.RowIndex).Selected = True
				If e.Button = Windows.Forms.MouseButtons.Right Then
					CMAllowed.Show(Allowed, New Point(e.X, e.Y))
				End If
			End If

			If hti.Type = DataGridViewHitTestType.RowHeader Then
				Allowed.Rows(hti.RowIndex).Selected = True

				If e.Button = Windows.Forms.MouseButtons.Right Then
					CMSnapshots.Show(Allowed, New Point(e.X, e.Y))
				End If
			End If

		End If
	End Sub
	''' <summary>
	''' Right-clicking a cell whose status is Detected or Allowed opens CMDenyAllow. Denied shows
	''' ProcessDenied, and any other status shows the column 2 value followed by ProcessAllowed. On
	''' a row header, Denied or Detected opens CMLogsScan and other statuses show the column 2
	''' message.
	''' </summary>
	Private Sub Log_DataGridView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		If e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Then
			Log.ClearSelection()

			hti = Log.HitTest(e.X, e.Y)

			If hti.Type = DataGridViewHitTestType.Cell Then
				Log.Rows(hti.RowIndex).Selected = True
				If e.Button = Windows.Forms.MouseButtons.Right Then
					If Log.Rows(hti.RowIndex).Cells(1).Value = My.Strings.Detected Or Log.Rows(hti.RowIndex).Cells(1).Value = My.Strings.Allowed Then
						CMDenyAllow.Show(Log, New Point(e.X, e.Y))
					Else
						If Log.Rows(hti.RowIndex).Cells(1).Value = My.Strings.Denied Then
							MsgBox(My.Strings.ProcessDenied)
						Else
							MsgBox(Log.Rows(hti.RowIndex).Cells(2).Value + My.Strings.ProcessAllowed)
						End If
					End If
				End If
			End If

			If hti.Type = DataGridViewHitTestType.RowHeader Then
				Log.Rows(hti.RowIndex).Selected = True
				If e.Button = Windows.Forms.MouseButtons.Right Then
					If Log.Rows(hti.RowIndex).Cells(1).Value = My.Strings.Denied Or Log.Rows(hti.RowIndex).Cells(1).Value = My.Strings.Detected Then
						CMLogsScan.Show(Log, New Point(e.X, e.Y))
					Else
						If Log.Rows(hti.RowIndex).Cells(1).Value = My.Strings.Detected Then
							MsgBox(My.Strings.FileDetected)
						Else
							MsgBox(Log.Rows(hti.RowIndex).Cells(2).Value + My.Strings.ProcessAllowed)
						End If
					End If
				End If
			End If

			' Repainting the form raises its Paint event, which runs GridLogs_Paint and recolours
			' the rows.
			Me.Refresh()
		End If
	End Sub
	Private Sub Allowed_RowHeaderMouseClick(ByVal sender As Object, ByVal e As System.EventArgs)
		DelSnp()
	End Sub
	''' <summary>
	''' Acts only when the grid has rows and the user answers Yes. It then deletes every snapshot
	''' for the current user SID, clears the grid and hides the ReInit and Update buttons.
	''' </summary>
	Private Sub DelSnp()
		Try
			If Allowed.Rows.Count > 0 Then
				If MessageBox.Show(My.Strings.DoYouWantToDeleteAllSnapshots, My.Strings.DoYouWantToDeleteAllSnapshots, _
							MessageBoxButtons.YesNo) = DialogResult.Yes Then

					Button_ReInit.Visible = False

					CommonDb.DeleteSnapshots(CurrentUserSid())

					Allowed.Rows.Clear()

					Button_Update.Visible = False

				End If
			End If
			' Runs whatever the answer or row count, so the grid is always reloaded from storage.
			GetSnapshots()
		Catch ex As Exception
			DeveloperLog.LogError("Exception: " & ex.Message & vbNewLine & "Call Stack: " & ex.StackTrace)
		End Try
	End Sub
	''' <summary>
	''' A positive wheel Delta sends Up and anything else sends Down, moving the selection one row
	''' through the focused control.
	''' </summary>
	Private Sub Allowed_scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		Try
			If e.Delta > 0 Then
				SendKeys.Send("{UP}")
			Else
				SendKeys.Send("{Down}")
			End If
		Catch ex As Exception
			DeveloperLog.LogError("Exception: " & ex.Message & vbNewLine & "Call Stack: " & ex.StackTrace)
		End Try
	End Sub
	''' <summary>
	''' Same as the Allowed handler but sends page keys, so each wheel notch moves a full page of
	''' log rows.
	''' </summary>
	Private Sub Logs_scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		Try
			If e.Delta > 0 Then
				SendKeys.Send("{PGUP}")
			Else
				SendKeys.Send("{PGDN}")
			End If
		Catch ex As Exception
			DeveloperLog.LogError("Exception: " & ex.Message & vbNewLine & "Call Stack: " & ex.StackTrace)
		End Try
	End Sub
	''' <summary>
	''' Runs on form Paint, Activated, FormClosing and MouseDown. Log rows with status Allowed or
	''' Denied get the #5d478b text colour. Allowed rows whose column 1 contains the FileHash text
	''' get black. Rows that do not match are left unchanged.
	''' </summary>
	Private Sub GridLogs_Paint(ByVal sender As Object, ByVal e As System.EventArgs) _
	Handles Me.Paint, Me.Activated, Me.FormClosing, Me.MouseDown
		Dim i As Integer

		For i = 0 To Log.Rows.Count - 1 Step +1
			If Log.Rows(i).Cells(1).Value = My.Strings.Allowed _
			Or Log.Rows(i).Cells(1).Value = My.Strings.Denied Then
				Log.Rows(i).DefaultCellStyle.ForeColor = System.Drawing.ColorTranslator.FromHtml("#5d478b")
			End If
		Next
		Dim j As Integer

		For j = 0 To Allowed.Rows.Count - 1 Step +1
			If Allowed.Rows(j).Cells(1).Value.Contains(My.Strings.FileHash) Then
				Allowed.Rows(j).DefaultCellStyle.ForeColor = System.Drawing.ColorTranslator.FromHtml("#000000")
			End If
		Next
	End Sub
	''' <summary>
	''' Builds a ProcessItem with id 0 from the name, path and hash in columns 0 to 2. The values
	''' are read before the row is removed, because the row at hti.RowIndex is gone afterwards. On
	''' Yes, the entry is removed from the grid, CommonDb and the in-memory storage, Nodes is
	''' cleared and UpdateSnapshots is flagged.
	''' </summary>
	Private Sub RemoveFromSnapshotsToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim processName As String = Allowed.Rows(hti.RowIndex).Cells(0).Value
		Dim processPath As String = Allowed.Rows(hti.RowIndex).Cells(1).Value
		Dim hash_sha256 As String = Allowed.Rows(hti.RowIndex).Cells(2).Value
		Dim id As Integer = 0
		Dim Process As New ProcessItem(id, processName, processPath, hash_sha256, Nothing)

		If MessageBox.Show(My.Strings.DoYouWantToDeleteThisSnapshoot & processPath, My.Strings.DoYouWantToDeleteThisSnapshoot, _
					MessageBoxButtons.YesNo) = DialogResult.Yes Then
			Allowed.Rows.Remove(Allowed.Rows(hti.RowIndex))
			CommonDb.RemoveSnapshots(Process)
			_Main.snapshotStorage.RemoveProcess(Process)
			Nodes.Clear()
			UpdateSnapshots = True
		End If

		Me.Refresh()
	End Sub
	''' <summary>
	''' Follows the same steps as RemoveFromSnapshots and differs only in the confirmation text.
	''' </summary>
	Private Sub RemoveFromRuleListToolStripMenuItem1_Click(sender As Object, e As EventArgs)
		Dim processName As String = Allowed.Rows(hti.RowIndex).Cells(0).Value
		Dim processPath As String = Allowed.Rows(hti.RowIndex).Cells(1).Value
		Dim hash_sha256 As String = Allowed.Rows(hti.RowIndex).Cells(2).Value
		Dim id As Integer = 0
		Dim Process As New ProcessItem(id, processName, processPath, hash_sha256, Nothing)

		If MessageBox.Show(My.Strings.DoyouWanttoRemoveProcess & processPath, My.Strings.DoYouWantToRemoveProcess, _
					MessageBoxButtons.YesNo) = DialogResult.Yes Then
			Allowed.Rows.Remove(Allowed.Rows(hti.RowIndex))
			CommonDb.RemoveSnapshots(Process)
			_Main.snapshotStorage.RemoveProcess(Process)
			Nodes.Clear()
			UpdateSnapshots = True
		End If

		Me.Refresh()
	End Sub
	''' <summary>
	''' Log rows keep the name, path and hash in columns 2, 3 and 4. On Yes, the item goes to
	''' CommonDb.InsertCaught and UpdateSnapshots is set; the Log grid itself is not changed.
	''' </summary>
	Private Sub DenyFileHashToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim processName As String = Log.Rows(hti.RowIndex).Cells(2).Value
		Dim processPath As String = Log.Rows(hti.RowIndex).Cells(3).Value
		Dim hash_sha256 As String = Log.Rows(hti.RowIndex).Cells(4).Value
		Dim id As Integer = 0
		Dim Process As New ProcessItem(id, processName, processPath, hash_sha256, Nothing)

		If MessageBox.Show(My.Strings.DoYouReallyWantToAddThheFile & processPath, My.Strings.DoyouWanttoDenythefileagain, _
					MessageBoxButtons.YesNo) = DialogResult.Yes Then
			CommonDb.InsertCaught(Process)

			UpdateSnapshots = True
		End If

		Me.Refresh()
	End Sub
	''' <summary>
	''' Follows the same steps as DenyFileHash and differs only in the first part of the prompt.
	''' </summary>
	Private Sub DenyProcessHashToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim processName As String = Log.Rows(hti.RowIndex).Cells(2).Value
		Dim processPath As String = Log.Rows(hti.RowIndex).Cells(3).Value
		Dim hash_sha256 As String = Log.Rows(hti.RowIndex).Cells(4).Value
		Dim id As Integer = 0
		Dim Process As New ProcessItem(id, processName, processPath, hash_sha256, Nothing)

		If MessageBox.Show(My.Strings.DoYouReallyWantToAddThheProcess & processPath, My.Strings.DoyouWanttoDenythefileagain, _
					MessageBoxButtons.YesNo) = DialogResult.Yes Then
			CommonDb.InsertCaught(Process)

			UpdateSnapshots = True
		End If

		Me.Refresh()
	End Sub
	''' <summary>
	''' On Yes, zeroes both the in-memory CntDetects and the registry value written by RegW, so the
	''' two stay in step. It also shows the zero in the label and disables the reset button.
	''' </summary>
	Private Sub ResetDetectionCounter_Click(sender As Object, e As EventArgs)
		If MessageBox.Show(My.Strings.DoYouWantToResetToZero, My.Strings.DoYouWantToResetToZero, MessageBoxButtons.YesNo, _
											   MessageBoxIcon.Exclamation) = DialogResult.Yes Then
			CntDetects = 0
			' registry
			Dim val = 0
			RegW(My.Strings.HKCUSOFTSCounter, val)

			Label_Counter.Text = My.Strings.Detected & CntDetects

			Button_Reset.Enabled = False
		End If
	End Sub
End Class
