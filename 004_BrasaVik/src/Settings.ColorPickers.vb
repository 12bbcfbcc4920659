Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    Dim aeq As String
    Dim aeq2 As String
    Dim aer As Integer

    Private Sub PickHighlightColor(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            If Me.btnChangeColour2.Text = au.aja("", 5) Then
                Me.btnChangeColour2.Text = au.aja("", 6)
                q.im = aeq
                Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnAESkey.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSnapshotShortcut.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSaveNotes.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnChangeColour2.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnGoodForward.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnGoodBack.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSvcStop.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSvcStart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSvcRestart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnStartupDeleteItem.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnChangeColour.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnStartupPath3.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnAESkey.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSnapshotShortcut.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSaveNotes.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnChangeColour2.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnGoodForward.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnGoodBack.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSvcStop.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSvcStart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnSvcRestart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnStartupDeleteItem.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnChangeColour.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnStartupPath3.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(aeq)
            Else
                Me.btnChangeColour2.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(q.im)
                Using dialog = New ColorDialog()
                    dialog.Color = Drawing.ColorTranslator.FromHtml(q.im)
                    If Not (dialog.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
                        aeq = q.im
                        Dim chosen As System.Drawing.Color = dialog.Color
                        q.im = CStr(chosen.ToArgb())
                        Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnAESkey.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSnapshotShortcut.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSaveNotes.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnChangeColour2.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnGoodForward.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnGoodBack.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSvcStop.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSvcStart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSvcRestart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnStartupDeleteItem.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnChangeColour.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnStartupPath3.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnAESkey.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSnapshotShortcut.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSaveNotes.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnChangeColour2.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnGoodForward.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnGoodBack.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSvcStop.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSvcStart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnSvcRestart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnStartupDeleteItem.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnChangeColour.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnStartupPath3.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        aer = 5
                    End If
                End Using
            End If
        ElseIf (e.Button = Windows.Forms.MouseButtons.Right And aer = 5) Then
            Me.btnChangeColour2.Text = au.aja("", 7)
            aer = 0
        End If
    End Sub

    Private Sub PickBackgroundColor(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            If Me.btnChangeColour.Text = au.aja("", 3) Then
                Me.btnChangeColour.Text = au.aja("", 2)
                q.ip = aeq2
                Me.btnStartupPath4.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath5.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath6.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath7.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath8.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath9.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath10.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath11.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath12.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath13.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath14.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath15.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupPath16.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnGoodForward.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnGoodBack.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnSvcStop.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnSvcStart.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnSvcRestart.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnAESkey.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnSnapshotShortcut.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnSaveNotes.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnStartupDeleteItem.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnChangeColour.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
            Else
                Me.btnChangeColour.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(q.ip)
                Using dialog = New ColorDialog()
                    dialog.Color = Drawing.ColorTranslator.FromHtml(q.ip)
                    If Not (dialog.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
                        aeq2 = q.ip
                        Dim chosen As System.Drawing.Color = dialog.Color
                        q.ip = CStr(chosen.ToArgb())
                        Me.btnStartupPath4.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath5.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath6.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath7.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath8.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath9.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath10.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath11.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath12.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath13.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath14.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath15.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupPath16.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnGoodForward.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnGoodBack.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnSvcStop.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnSvcStart.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnSvcRestart.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnAESkey.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnSnapshotShortcut.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnSaveNotes.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnStartupDeleteItem.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnChangeColour.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        aer = 6
                    End If
                End Using
            End If
        ElseIf (e.Button = Windows.Forms.MouseButtons.Right And aer = 6) Then
            Me.btnChangeColour.Text = au.aja("", 4)
            aer = 0
        End If
    End Sub

End Class
