' Lets the user change two theme colours of the settings form through a colour dialog, and take
' back the last change. Left-clicking the highlight or background colour button does one of two
' things: it opens a ColorDialog seeded from the matching Globals value, or, when the button's
' caption equals a particular au.aja value, it puts back the colour saved before the last accepted
' pick. Each accepted pick saves the old Globals value in previousHighColor or previousBackColor,
' writes the new value, repaints a fixed set of buttons and records in undoablePick which button
' picked last. A right-click changes the caption and clears that record, but only on the button
' that made the last pick.
Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the string Globals.HighColor had before the latest accepted highlight pick. It is
    ''' Nothing until a pick has been accepted, and the restore branch reads it as is.
    ''' </summary>
    Dim previousHighColor As String
    ''' <summary>
    ''' Plays the same role for Globals.BackColor and the background button.
    ''' </summary>
    Dim previousBackColor As String
    ''' <summary>
    ''' Shared by both handlers: 5 after an accepted highlight pick, 6 after an accepted background
    ''' pick, and 0 at start and after a right-click. A pick on one button overwrites the other's
    ''' value, so only the most recent picker answers a right-click.
    ''' </summary>
    Dim undoablePick As Integer

    ''' <summary>
    ''' Has no Handles clause, so it runs only when attached to a mouse event of btnChangeColour2.
    ''' The left button picks or restores, the right button acts only when undoablePick is 5, and
    ''' other buttons do nothing.
    ''' </summary>
    Private Sub PickHighlightColor(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            ' The caption decides the mode: if it equals au.aja("", 5) the handler restores, and
            ' anything else opens the dialog. Restoring changes the caption to au.aja("", 6) and
            ' leaves undoablePick and previousHighColor as they are.
            If Me.btnChangeColour2.Text = au.aja("", 5) Then
                Me.btnChangeColour2.Text = au.aja("", 6)
                ' Putting the old string back into Globals means later dialogs open on the
                ' restored colour instead of the undone one.
                Globals.HighColor = previousHighColor
                Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                ' The hover and pressed colours of the same 12 buttons are set in the pick branch
                ' below, so restore and pick mirror each other. A button added to one list must
                ' also be added to the other.
                Me.btnAESkey.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSnapshotShortcut.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSaveNotes.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnChangeColour2.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnGoodForward.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnGoodBack.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSvcStop.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSvcStart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSvcRestart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnStartupDeleteItem.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnChangeColour.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnStartupPath3.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnAESkey.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSnapshotShortcut.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSaveNotes.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnChangeColour2.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnGoodForward.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnGoodBack.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSvcStop.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSvcStart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnSvcRestart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnStartupDeleteItem.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnChangeColour.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnStartupPath3.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
                Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(previousHighColor)
            Else
                ' The highlight button's border takes the current highlight before the dialog
                ' opens, whether or not the dialog is later accepted.
                Me.btnChangeColour2.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                Using dialog = New ColorDialog()
                    ' Seeding the dialog from Globals.HighColor makes it open on the colour now in
                    ' use.
                    dialog.Color = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                    ' On Cancel nothing below runs, so Globals, the saved previous value and
                    ' undoablePick keep their old values.
                    If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' The old value is saved before Globals is overwritten; swapping these two
                        ' lines would make the restore put back the new colour.
                        previousHighColor = Globals.HighColor
                        ' The colour is stored as the decimal text of the ARGB integer: opaque red
                        ' gives ToArgb() = -65536, stored as "-65536". Every use reads it back
                        ' through ColorTranslator.FromHtml.
                        Globals.HighColor = CStr(dialog.Color.ToArgb())
                        ' btnChangeColour2 shows the highlight as its face colour.
                        ' PickBackgroundColor also sets this button's BackColor, so whichever
                        ' handler ran last decides its face.
                        Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnAESkey.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSnapshotShortcut.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSaveNotes.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnChangeColour2.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnGoodForward.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnGoodBack.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSvcStop.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSvcStart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSvcRestart.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnStartupDeleteItem.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnChangeColour.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnStartupPath3.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnAESkey.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSnapshotShortcut.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSaveNotes.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnChangeColour2.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnGoodForward.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnGoodBack.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSvcStop.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSvcStart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnSvcRestart.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnStartupDeleteItem.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnChangeColour.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnStartupPath3.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(Globals.HighColor)
                        ' Marks the highlight button as the last picker so that a right-click on
                        ' it is accepted; this replaces any 6 left by a background pick.
                        undoablePick = 5
                    End If
                End Using
            End If
        ElseIf (e.Button = Windows.Forms.MouseButtons.Right And undoablePick = 5) Then
            ' A right-click after an accepted highlight pick swaps the caption to au.aja("", 7)
            ' and clears undoablePick, so a second right-click does nothing until another pick is
            ' accepted.
            Me.btnChangeColour2.Text = au.aja("", 7)
            undoablePick = 0
        End If
    End Sub

    ''' <summary>
    ''' Works like PickHighlightColor but for btnChangeColour, with the same pick, restore and
    ''' right-click scheme. It uses previousBackColor, caption values 3, 2 and 4, and undoablePick
    ''' value 6.
    ''' </summary>
    Private Sub PickBackgroundColor(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            ' Restore mode is chosen when the caption equals au.aja("", 3). Restoring sets the
            ' caption to au.aja("", 2) and leaves undoablePick unchanged.
            If Me.btnChangeColour.Text = au.aja("", 3) Then
                Me.btnChangeColour.Text = au.aja("", 2)
                ' previousBackColor is Nothing until a background pick has been accepted, so this
                ' branch depends on an earlier OK in the dialog.
                Globals.BackColor = previousBackColor
                ' This list of 24 buttons matches the pick list below. btnStartupPath4 to
                ' btnStartupPath16 get a background here but no hover colour, while
                ' btnStartupPath3 gets a hover colour from the highlight handler but no background
                ' here.
                Me.btnStartupPath4.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath5.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath6.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath7.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath8.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath9.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath10.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath11.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath12.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath13.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath14.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath15.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupPath16.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnGoodForward.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnGoodBack.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnSvcStop.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnSvcStart.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnSvcRestart.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnAESkey.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnSnapshotShortcut.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnSaveNotes.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnStartupDeleteItem.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnChangeColour.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
                Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(previousBackColor)
            Else
                ' As in the highlight handler, the border takes the current background colour
                ' before the dialog is shown, even if the dialog is then cancelled.
                Me.btnChangeColour.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                Using dialog = New ColorDialog()
                    dialog.Color = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                    ' On Cancel, Globals.BackColor, previousBackColor and undoablePick are left
                    ' untouched.
                    If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' The old value is kept before Globals is overwritten so that the restore
                        ' branch has it.
                        previousBackColor = Globals.BackColor
                        ' Uses the same decimal ARGB text format as Globals.HighColor.
                        Globals.BackColor = CStr(dialog.Color.ToArgb())
                        Me.btnStartupPath4.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath5.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath6.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath7.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath8.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath9.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath10.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath11.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath12.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath13.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath14.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath15.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupPath16.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnGoodForward.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnGoodBack.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnSvcStop.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnSvcStart.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnSvcRestart.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnAESkey.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnSnapshotShortcut.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnSaveNotes.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnStartupDeleteItem.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        Me.btnChangeColour.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        ' Setting btnChangeColour2 here overrides the highlight face it got from
                        ' PickHighlightColor, until the next highlight pick or restore.
                        Me.btnChangeColour2.BackColor = Drawing.ColorTranslator.FromHtml(Globals.BackColor)
                        ' Marks the background button as the last picker. Any earlier 5 is lost,
                        ' so the highlight button then ignores right-clicks.
                        undoablePick = 6
                    End If
                End Using
            End If
        ElseIf (e.Button = Windows.Forms.MouseButtons.Right And undoablePick = 6) Then
            ' The caption becomes au.aja("", 4) and the record is cleared, as in the highlight
            ' handler's right-click.
            Me.btnChangeColour.Text = au.aja("", 4)
            undoablePick = 0
        End If
    End Sub

End Class
