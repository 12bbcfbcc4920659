' Handles the colour and layout controls of the settings form and the deletion of whitelist rows
' from its process grid. Two mouse handlers let the user pick a text colour and a hover-background
' colour through a colour dialog, store the choice in Globals as a signed ARGB integer string, and
' repaint a fixed set of buttons. Each handler keeps the previous value so that a later
' right-click can turn its button into an Undo, which the next left-click carries out. The fields
' oldcolor, oldcolor2 and whichcell carry that undo state between clicks, and the reset handler
' clears whichcell while restoring the default colours. A separate handler toggles the background
' images, and the grid's Delete key removes a row from the grid, the process registry and the
' snapshot storage.
Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    Private ProcessGridHit As DataGridView.HitTestInfo
    ''' <summary>
    ''' Undo state shared by the two colour handlers: oldcolor holds the text colour from before the
    ''' last accepted pick, oldcolor2 holds the hover colour, and whichcell records which pick may
    ''' be armed for undo (7 for text, 8 for hover, 0 for none). Both handlers write the same
    ''' whichcell, so only the most recent accepted pick can be armed.
    ''' </summary>
    Dim oldcolor As String, oldcolor2 As String, whichcell As Integer

    ''' <summary>
    ''' Left-click either performs a pending undo or opens the colour dialog, while right-click only
    ''' arms the undo, and only when the last accepted pick was this one (whichcell = 7). The full
    ''' cycle is: left-click and pick a colour, right-click to turn the button text into Undo, then
    ''' left-click again to put oldcolor back into Globals and onto every repainted button.
    ''' </summary>
    Private Sub SelectColours(sender As Object, e As MouseEventArgs)
        'COLOURS SETTINGS VOODOO
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' The button caption doubles as the undo flag, and setting it back to Colour makes the
            ' following left-click open the dialog again.
            If btnChangeColour.Text = "Undo" Then
                btnChangeColour.Text = "Colour"
                ' oldcolor is only set when a dialog pick is accepted, and Undo can only be armed
                ' after such a pick, so here it holds a real earlier colour.
                Globals.ForeColor = oldcolor
                btnGoodForward.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnGoodBack.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnSvcStop.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnSvcStart.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnSvcRestart.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath16.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath15.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath14.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath13.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath12.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath11.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath10.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath9.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath8.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath7.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath6.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath5.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath4.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupPath3.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnChangeColour.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnStartupDeleteItem.ForeColor = ColorTranslator.FromHtml(oldcolor)
                btnChangeColour2.ForeColor = ColorTranslator.FromHtml(oldcolor)
            Else
                ' The highlight-colour border is set before the dialog opens, and the undo branch
                ' does not revert it.
                btnChangeColour.FlatAppearance.BorderColor = ColorTranslator.FromHtml(Globals.HighColor)
                Using dialog As New ColorDialog()
                    ' The current text colour is preselected in the dialog.
                    dialog.Color = ColorTranslator.FromHtml(Globals.ForeColor)
                    If dialog.ShowDialog() = DialogResult.OK Then
                        ' The old value is saved before it is overwritten so that the undo branch
                        ' can restore it. If the dialog is cancelled, nothing changes, including
                        ' whichcell.
                        oldcolor = Globals.ForeColor
                        ' ToArgb gives the colour as a single signed 32-bit ARGB integer. That is
                        ' the form these colours take in Globals, and it matches the negative
                        ' number strings used as defaults in the reset handler.
                        Globals.ForeColor = dialog.Color.ToArgb()
                        btnGoodForward.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnGoodBack.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnSvcStop.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnSvcStart.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnSvcRestart.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath16.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath15.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath14.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath13.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath12.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath11.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath10.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath9.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath8.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath7.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath6.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath5.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath4.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupPath3.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnChangeColour.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnStartupDeleteItem.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        btnChangeColour2.ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
                        ' Marks the text colour as the pick that a right-click may arm for undo,
                        ' overwriting any 8 left by the hover-colour handler.
                        whichcell = 7
                    End If
                End Using
            End If

        ElseIf e.Button = Windows.Forms.MouseButtons.Right And whichcell = 7 Then
            ' Undo is armed only once per accepted pick: whichcell returns to 0, so a second
            ' right-click does nothing until another colour is picked.
            btnChangeColour.Text = "Undo"
            whichcell = 0
        End If
    End Sub


    ''' <summary>
    ''' Follows the same pick, arm and undo cycle as SelectColours, but for Globals.NormalColor,
    ''' using oldcolor2 and whichcell = 8. That colour becomes the hover background of the flat
    ''' buttons and the plain background of btnChangeColour2.
    ''' </summary>
    Private Sub SetBackColor(sender As Object, e As MouseEventArgs)
        'COLOURS SETTINGS VOODOO
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If btnChangeColour2.Text = "Undo" Then
                btnChangeColour2.Text = "Colour"
                Globals.NormalColor = oldcolor2
                btnAESkey.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnSnapshotShortcut.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnSaveNotes.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnGoodForward.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnGoodBack.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnSvcStop.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnSvcStart.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnSvcRestart.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath16.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath15.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath14.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath13.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath12.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath11.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath10.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath9.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath8.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath7.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath6.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath5.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath4.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnStartupPath3.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                ' Globals.NormalColor was just set back to oldcolor2, so this line restores the
                ' same value as the lines around it.
                btnChangeColour2.BackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                btnStartupDeleteItem.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
                btnChangeColour.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(oldcolor2)
            Else
                ' Unlike SelectColours, the border here takes the current normal colour rather
                ' than the highlight colour.
                btnChangeColour2.FlatAppearance.BorderColor = ColorTranslator.FromHtml(Globals.NormalColor)
                Using dialog As New ColorDialog()
                    dialog.Color = ColorTranslator.FromHtml(Globals.NormalColor)
                    If dialog.ShowDialog() = DialogResult.OK Then
                        oldcolor2 = Globals.NormalColor
                        ' The new pick is stored in the same signed ARGB string form that the undo
                        ' branch later reads back from oldcolor2.
                        Globals.NormalColor = dialog.Color.ToArgb()
                        btnAESkey.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnSnapshotShortcut.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnSaveNotes.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnGoodForward.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnGoodBack.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnSvcStop.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnSvcStart.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnSvcRestart.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath16.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath15.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath14.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath13.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath12.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath11.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath10.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath9.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath8.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath7.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath6.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath5.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath4.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupPath3.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnChangeColour2.BackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnStartupDeleteItem.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        btnChangeColour.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml(Globals.NormalColor)
                        ' Marks the hover colour as the undoable pick, replacing any 7 left by
                        ' SelectColours.
                        whichcell = 8
                    End If
                End Using
            End If

        ElseIf e.Button = Windows.Forms.MouseButtons.Right And whichcell = 8 Then
            ' Arms the undo once; resetting whichcell to 0 stops a repeated right-click from
            ' re-arming it.
            btnChangeColour2.Text = "Undo"
            whichcell = 0
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation; on Yes it writes the built-in image paths, the background mode and
    ''' five colours into Globals, calls RestoreDefaults, and then stores those eight values through
    ''' VSSettings. Answering No leaves everything unchanged.
    ''' </summary>
    Private Sub ResetLayoutToDefaults(sender As Object, e As EventArgs)
        'COLOURS SETTINGS VOODOO
        If MessageBox.Show("WRNING : This button will only reload BrasaVik's default pre-configured layout and functions.", "Reset to Defaults", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.Yes Then
            ' Clearing whichcell means a colour pick made before the reset can no longer be armed
            ' for undo by a right-click.
            whichcell = 0
            Globals.PathtoOriginalImage = "..\..\icoFrmSettingsTransparentBlackImage.jpg"
            Globals.PathtoOriginalImageAfterColorChange = "..\..\icoFrmSettingsTransparentImage.jpg"
            Globals.BackgroundMode = "Transparent"
            ' The defaults use the same signed ARGB integer string form that the colour handlers
            ' produce with ToArgb.
            Globals.LowColor = "-15198142"
            Globals.BackColor = "-15395015"
            Globals.HighColor = "-1778385"
            Globals.ForeColor = "-1"
            Globals.NormalColor = "-256"
            RestoreDefaults()
            ' The eight values are written after RestoreDefaults runs, in the same order as the
            ' Globals assignments above.
            VSSettings.StringItem("") = Globals.PathtoOriginalImage
            VSSettings.StringItem("") = Globals.PathtoOriginalImageAfterColorChange
            VSSettings.StringItem("") = Globals.BackgroundMode
            VSSettings.StringItem("") = Globals.LowColor
            VSSettings.StringItem("") = Globals.BackColor
            VSSettings.StringItem("") = Globals.HighColor
            VSSettings.StringItem("") = Globals.ForeColor
            VSSettings.StringItem("") = Globals.NormalColor
        End If
    End Sub

    ''' <summary>
    ''' Flips Globals.MapColor between Original and Transparent and swaps the background images of
    ''' both picture boxes to match, and the button text names the mode just chosen. A MapColor
    ''' value other than these two matches neither branch, so the click then changes nothing.
    ''' </summary>
    Private Sub btnChangeBackground_Click(sender As Object, e As EventArgs)
        'COLOURS SETTINGS VOODOO
        If Globals.MapColor = "Original" Then
            PicSpotlight.BackgroundImage = My.Resources.icoFrmSettingsTransparentImage
            PicStartup.BackgroundImage = My.Resources.icoFrmStartupTransparentImage
            btnChangeBackground.Text = "Transparent"
            Globals.MapColor = "Transparent"
        ElseIf Globals.MapColor = "Transparent" Then
            PicSpotlight.BackgroundImage = My.Resources.icoFrmSettings
            PicStartup.BackgroundImage = My.Resources.icoFrmStartup
            btnChangeBackground.Text = "Original"
            Globals.MapColor = "Original"
        End If
    End Sub

    ''' <summary>
    ''' Delete removes the selected whitelist row after a Yes confirmation, reading columns 0, 1 and
    ''' 2 of the current row as path, pid and name. Any exception, such as CurrentRow being Nothing
    ''' when no row is selected, is caught and written to the developer log instead of reaching the
    ''' form.
    ''' </summary>
    Private Sub ProcessGrid_KeyDown(sender As Object, e As KeyEventArgs) Handles ProcessGrid.KeyDown
        'DELETE WHITELIST ITEM
        Try
            If e.KeyValue = Keys.Delete Then
                ' The index is captured up front because the row is removed from the grid before
                ' the registry and storage calls run.
                Dim _index As Integer = ProcessGrid.CurrentRow.Index
                Dim _path, _pid, _name As String
                With ProcessGrid
                    _path = ProcessGrid.Item(0, _index).Value
                    _pid = ProcessGrid.Item(1, _index).Value
                    _name = ProcessGrid.Item(2, _index).Value
                End With
                Dim currentPID As Integer = 0
                ' The item is built from the grid values, with 0 as its first argument and Nothing
                ' as its last. It is built before the prompt, so it exists even when the user
                ' answers No.
                Dim procitem As New ProcessItem(currentPID, _path, _pid, _name, Nothing)

                ' The prompt shows the value taken from column 1.
                Dim result = MessageBox.Show("Delete " & _pid, "Delete Item", MessageBoxButtons.YesNo)
                If result = DialogResult.Yes Then
                    ' The row is removed from the grid first, and then the same item is removed
                    ' from ProcessRegistry and from the main form's snapshot storage.
                    ProcessGrid.Rows.Remove(ProcessGrid.Rows(_index))
                    ProcessRegistry.RemoveProcess(procitem)
                    _Main.snapshotStorage.RemoveProcess(procitem)
                    ' Flags that the whitelist now differs from its earlier contents.
                    Globals.WhiteListChange = True
                    ' Clears the selection so that no row stays highlighted after the removal.
                    ProcessGrid.ClearSelection()
                End If
            End If
        Catch ex As Exception
            DeveloperLog.LogError("Deleting Exception : " & ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub
End Class
