' Applies the settings form's color theme and handles several of its buttons. RefreshTheme reads
' color strings from UIColors, converts each one with ColorTranslator.FromHtml, and assigns the
' result to the form, its panels, the navigation buttons and the action buttons. The two delete
' handlers ask for confirmation, begin a database transaction, remove the GridList row at
' hti.RowIndex and then call SaveListedItem. btnPanels_MouseUp lets the user pick a panel
' background with a ColorDialog and later revert it. It coordinates through previousPanelColor,
' panelColorChanged and btnPanels.Text, and btnDefaults_Click also writes that Text.
Imports log4net

Partial Public Class Settings
    Inherits Form

    ''' <summary>
    ''' Holds the UIColors.FormPanelBackground value that was in effect before the most recently
    ''' accepted ColorDialog choice. In this file it is written only in the OK branch of
    ''' btnPanels_MouseUp and read only by its revert branch, so until a color is accepted it keeps
    ''' the String default of Nothing.
    ''' </summary>
    Private previousPanelColor As String
    ''' <summary>
    ''' Works as a flag: 1 after a dialog color has been accepted and 0 after a right-click has
    ''' consumed it. It starts at the Integer default of 0, so a right-click does nothing until a
    ''' color has been picked.
    ''' </summary>
    Private panelColorChanged As Integer

    ''' <summary>
    ''' Deletes the row at hti.RowIndex from GridList after the user confirms, then persists the
    ''' change through SaveListedItem.
    ''' </summary>
    Private Sub btnDelete_Click(m As Object, o As EventArgs)
        Try
            ' Only a Yes answer continues. No closes the prompt and leaves both the grid and the
            ' database untouched.
            If MessageBox.Show("Settings_Lists_Message_Confirm_Delete", "Prompt_Confirm", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                ' The transaction is opened before the grid is changed, so SaveListedItem runs
                ' after BeginTransaction has been called.
                DatabaseManager.BeginTransaction()
                ' SaveListedItem runs only after this removal succeeds. If the removal throws,
                ' control goes straight to the catch and nothing is saved.
                GridList.Rows.Remove(GridList.Rows(hti.RowIndex))
                SaveListedItem()
            End If
        Catch ex As Exception
            ' The message and stack trace are joined with a line break and logged. The exception
            ' is not rethrown, so the click returns normally and the user sees no error.
            DeveloperLog.LogError("Error: " + ex.Message & vbNewLine & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same confirm, transaction, remove and save sequence as btnDelete_Click with a
    ''' different prompt text. It acts on the same GridList and the same hti.RowIndex row.
    ''' </summary>
    Private Sub btnBlockedDelete_Click(m As Object, o As EventArgs)
        Try
            ' As above, any answer other than Yes skips the removal and the save.
            If MessageBox.Show("Settings_Blocked_Message_Confirm_Delete", "Prompt_Confirm", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                DatabaseManager.BeginTransaction()
                GridList.Rows.Remove(GridList.Rows(hti.RowIndex))
                SaveListedItem()
            End If
        Catch ex As Exception
            ' Failures are logged in the same message-plus-stack-trace format and then swallowed.
            DeveloperLog.LogError("Error: " + ex.Message & vbNewLine & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Reapplies every theme color from the current UIColors strings. It must run again after any
    ''' UIColors value changes, because controls keep the Color they were last given. Each property
    ''' is set independently, so later lines in this method override earlier ones for the same
    ''' property.
    ''' </summary>
    Private Sub RefreshTheme()
        ' The form, btnPanels and panelContent share one background. btnPanels_MouseUp updates
        ' exactly these three surfaces when the panel color is picked or reverted.
        Me.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)
        btnPanels.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)
        panelContent.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)

        ' Gives the toolbar-style buttons and panelContent the secondary accent text color.
        btnSave.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelSecondaryAccentText)
        btnExport.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelSecondaryAccentText)
        btnImport.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelSecondaryAccentText)
        btnDefaults.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelSecondaryAccentText)
        btnPanels.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelSecondaryAccentText)
        panelContent.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelSecondaryAccentText)

        ' Navigation buttons get the plain button background. btnLists and btnFolderExclusions are
        ' left out here and receive the selected background further down.
        btnGeneral.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnUserInterface.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnCheckSum.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnMonitoring.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnNotifications.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnSecurity.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnAdministration.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnTrustedHashes.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnUsers.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnMTAExclusions.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnMTATrustedCertificates.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnPaths.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnPatternsProcessArguments.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnWatchedPaths.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        ' btnExport also receives a ForeColor above, so it ends up showing
        ' FormPanelSecondaryAccentText text on FormButtonBackground.
        btnExport.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnPathReg.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnNotificationsLog.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)

        ' Text color for the navigation buttons, including btnLists and btnFolderExclusions, which
        ' have a different background from the rest.
        btnGeneral.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnUserInterface.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnCheckSum.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnLists.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnMonitoring.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnNotifications.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnSecurity.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnAdministration.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnTrustedHashes.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnUsers.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnMTAExclusions.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnMTATrustedCertificates.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnPaths.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnNotificationsLog.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnPathReg.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)
        btnFolderExclusions.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonText)

        ' Only these two buttons get the selected background, so they are the ones drawn as
        ' highlighted after every refresh.
        btnLists.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnFolderExclusions.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)

        ' Background for the add, delete, allow and verify style action buttons.
        btnListDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnBlockedAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnBlockedAll.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnBlockedDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnBlockedAllow.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnManageListedItems.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnPathsDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnPathsAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnPatternsProcessArgumentsAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnPatternsProcessArgumentsDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnPatternsProcessArgumentsAll.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnTrustedHashesAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnTrustedHashesDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnTrustedHashesVerify.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnUsersAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnUsersDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnMTATrustedCertificatesAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnMTATrustedCertificatesDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnMTAExclusionsAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnMTAExclusionsDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnFolderExclusionsAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnFolderExclusionsDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnWatchedPathsAdd.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)
        btnWatchedPathsDelete.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonBackground)

        ' Action button text color. btnListDelete, btnBlockedAdd and btnBlockedAll are not in this
        ' group, so their ForeColor stays whatever it was before this method ran.
        btnBlockedDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnBlockedAllow.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnManageListedItems.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnPathsDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnPathsAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnPatternsProcessArgumentsAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnPatternsProcessArgumentsDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnPatternsProcessArgumentsAll.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnTrustedHashesAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnTrustedHashesDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnTrustedHashesVerify.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnUsersAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnUsersDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnMTATrustedCertificatesAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnMTATrustedCertificatesDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnMTAExclusionsAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnMTAExclusionsDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnFolderExclusionsAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnFolderExclusionsDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnWatchedPathsDelete.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnWatchedPathsAdd.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)
        btnManualPatternsProcess.ForeColor = Drawing.ColorTranslator.FromHtml(UIColors.FormActionButtonText)

        ' Hover color for the action buttons. It has an effect only while a button uses a flat
        ' style, which is where FlatAppearance applies.
        btnListDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnBlockedAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnBlockedAll.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnBlockedDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnBlockedAllow.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnManageListedItems.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnPathsDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnPathsAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnPatternsProcessArgumentsAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnPatternsProcessArgumentsDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnPatternsProcessArgumentsAll.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnTrustedHashesAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnTrustedHashesDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnTrustedHashesVerify.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnUsersAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnUsersDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnMTATrustedCertificatesAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnMTATrustedCertificatesDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnMTAExclusionsAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnMTAExclusionsDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnFolderExclusionsAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnFolderExclusionsDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        ' Transparent hover and press colors keep btnUnlockSettings looking the same under the
        ' mouse.
        btnUnlockSettings.FlatAppearance.MouseOverBackColor = Drawing.Color.Transparent
        btnUnlockSettings.FlatAppearance.MouseDownBackColor = Drawing.Color.Transparent
        ' This sets btnManualPatternsProcess's resting BackColor, not its hover color, and it uses
        ' the hover palette entry rather than the action background.
        btnManualPatternsProcess.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnWatchedPathsAdd.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)
        btnWatchedPathsDelete.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonHoverBackground)

        ' Navigation button borders use the selected background color, which outlines each button
        ' with its highlight color.
        btnGeneral.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnUserInterface.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnCheckSum.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnLists.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMonitoring.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnNotifications.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnSecurity.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnAdministration.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnTrustedHashes.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnUsers.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMTAExclusions.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMTATrustedCertificates.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        ' btnPaths and btnPatternsProcessArguments use the plain button background for their
        ' borders. Since that matches their own BackColor set above, the border does not stand
        ' out.
        btnPaths.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnPatternsProcessArguments.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)

        ' Hovering a navigation button shows the selected background, previewing how it looks when
        ' highlighted.
        btnGeneral.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnUserInterface.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnCheckSum.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnLists.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMonitoring.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnNotifications.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnSecurity.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnAdministration.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnTrustedHashes.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnUsers.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMTAExclusions.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMTATrustedCertificates.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        ' Both buttons were given FormButtonBackground as their BackColor above, so with this
        ' hover color they show no visible change on hover.
        btnPaths.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnPatternsProcessArguments.FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)

        ' Pressing a navigation button uses the same selected color as hovering, so a click does
        ' not flash a third color.
        btnGeneral.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnUserInterface.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnCheckSum.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnLists.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMonitoring.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnNotifications.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnSecurity.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnAdministration.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnTrustedHashes.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnUsers.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMTAExclusions.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        btnMTATrustedCertificates.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonSelectedBackground)
        ' As with hover, these two keep their plain background while pressed.
        btnPaths.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
        btnPatternsProcessArguments.FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormButtonBackground)
    End Sub

    ''' <summary>
    ''' Setting a non-blank Text on btnPanels matters beyond display: the next left click in
    ''' btnPanels_MouseUp then opens the color dialog instead of taking the revert branch.
    ''' </summary>
    Private Sub btnDefaults_Click(m As Object, o As EventArgs)
        btnPanels.Text = "Prompt_Defaults"
    End Sub

    ''' <summary>
    ''' Replaces panelContent's Text with a fixed literal and changes nothing else.
    ''' </summary>
    Private Sub btnExport_Click(m As Object, o As EventArgs)
        panelContent.Text = "Button_Export"
    End Sub
    ''' <summary>
    ''' Assigns a fixed literal to btnPathReg.Text.
    ''' </summary>
    Private Sub ButtonPathReg_Click(m As Object, o As EventArgs)
        btnPathReg.Text = "Button_Paths"
    End Sub
    ''' <summary>
    ''' Assigns a fixed literal to btnNotificationsLog.Text.
    ''' </summary>
    Private Sub buttonNotifications_click(m As Object, o As EventArgs)
        btnNotificationsLog.Text = "Button_Notifications"
    End Sub
    ''' <summary>
    ''' The button relabels itself with a fixed literal.
    ''' </summary>
    Private Sub btnFolderExclusions_click(m As Object, o As EventArgs)
        btnFolderExclusions.Text = "Button_FolderExclusions"
    End Sub

    ''' <summary>
    ''' Assigns a fixed literal to btnWatchedPathsAdd.Text, not to a control of its own name.
    ''' </summary>
    Private Sub btnWatchedPaths_click(m As Object, o As EventArgs)
        btnWatchedPathsAdd.Text = "Button_WatchedPaths"
    End Sub

    ''' <summary>
    ''' Relabels btnWatchedPathsDelete. No colors or settings are reset here.
    ''' </summary>
    Private Sub btnReset_click(m As Object, o As EventArgs)
        btnWatchedPathsDelete.Text = "Prompt_Default"
    End Sub

    ''' <summary>
    ''' Assigns a fixed literal to btnManualPatternsProcess.Text.
    ''' </summary>
    Private Sub btnPaths_Click(m As Object, o As EventArgs)
        btnManualPatternsProcess.Text = "Button_Paths"
    End Sub

    ''' <summary>
    ''' Lets the user choose or revert the panel background. Left-click behavior depends on
    ''' btnPanels.Text, and right-click arms the revert. For example, after btnDefaults_Click, a
    ''' left click with OK stores the old color and sets the flag to 1. A right click then blanks
    ''' the Text and sets the flag to 0. The next left click restores the old color. Buttons other
    ''' than left and right do nothing.
    ''' </summary>
    Private Sub btnPanels_MouseUp(m As Object, o As MouseEventArgs)
        ' Only the left button opens the dialog or reverts; the right button is handled in the
        ' ElseIf branch below.
        If o.Button = MouseButtons.Left Then
            ' A blank Text, which the right-click branch produces, selects the revert branch. A
            ' non-blank Text selects the dialog branch.
            If btnPanels.Text = "" Then
                ' Text stays blank, so repeated left clicks keep reverting to the same
                ' previousPanelColor rather than reopening the dialog.
                btnPanels.Text = ""
                ' Writing the old value back into UIColors means later RefreshTheme calls also use
                ' the reverted color, not just the three controls updated here.
                UIColors.FormPanelBackground = previousPanelColor
                Me.BackColor = Drawing.ColorTranslator.FromHtml(previousPanelColor)
                btnPanels.BackColor = Drawing.ColorTranslator.FromHtml(previousPanelColor)
                panelContent.BackColor = Drawing.ColorTranslator.FromHtml(previousPanelColor)
            Else
                ' The btnPanels border is set to the current panel background before the dialog
                ' opens.
                btnPanels.FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)
                ' Using disposes the dialog whether or not the user accepts.
                Using s As New ColorDialog()
                    ' Seeds the dialog with the current panel color so it opens on that color.
                    s.Color = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)
                    ' Cancel leaves UIColors, previousPanelColor and the flag unchanged.
                    If s.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' The old value is saved before it is overwritten, and only one level is
                        ' kept. After two accepted picks, revert goes back to the first picked
                        ' color, not to the original one.
                        previousPanelColor = UIColors.FormPanelBackground
                        ' The choice is stored as the decimal form of ToArgb. For example, opaque
                        ' pure red is ARGB FF FF 00 00, stored as "-65536". The next lines pass
                        ' that string back through FromHtml.
                        UIColors.FormPanelBackground = CStr(s.Color.ToArgb())
                        Me.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)
                        btnPanels.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)
                        panelContent.BackColor = Drawing.ColorTranslator.FromHtml(UIColors.FormPanelBackground)
                        ' Arms the right-click branch, which otherwise ignores clicks.
                        panelColorChanged = 1
                    End If
                End Using
            End If
        ElseIf o.Button = MouseButtons.Right And panelColorChanged = 1 Then
            ' Blanking the Text makes the next left click take the revert branch. Resetting the
            ' flag means a second right-click does nothing until another color is accepted.
            btnPanels.Text = ""
            panelColorChanged = 0
        End If
    End Sub

End Class
