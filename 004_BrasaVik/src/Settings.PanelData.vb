' Switches the Settings form between its content panels, with one method per panel index. Each
' non-detailed loader follows the same pattern: record curPanelIndex, call ResetTabColors,
' highlight its own tab label, set the title and alert text, and hide the buttons it does not use.
' It then raises its panel and shows or hides the shared header, footer and side areas. Loaders 7
' to 9 also refill a grid from storage, and when detailedView is set they size that grid to fill
' the window instead. The click handler reads back the title these loaders write to pick which
' panel to open.
Imports System.Security.Principal

Partial Public Class Settings
    Inherits Form

    ''' <summary>
    ''' Set True by loaders 7 to 9 when their grid is stretched over the whole window, and False
    ''' when they show it in the normal tabbed layout.
    ''' </summary>
    Dim pageFillsWindow As Boolean

    ''' <summary>
    ''' Routes a click on the alert label by the current title text. Panel7LoadData sets the title
    ''' to translation.attack and Panel8LoadData sets it to translation.updatetitle, so each of
    ''' those panels leads to its own handler; any unmatched title does nothing.
    ''' </summary>
    Private Sub lbAlertSub_Click(ByVal lbAlert As Object, ByVal e As EventArgs)
        ' The title and the translation values must be the same strings for a branch to match, so
        ' changing either side changes which panel the click opens.
        If lbTitle.Text = translation.attack Then 'Attack Alert
            curPanelIndex = 7
            LoadAttackPanel()

        ElseIf lbTitle.Text = translation.updatetitle Then 'Update
            curPanelIndex = 8
            LoadUpdatePanel()

        ElseIf lbTitle.Text = translation.feedbacktitle Then 'Feedback
            curPanelIndex = 11
            LoadFeedbackPanel()

        End If
    End Sub

    ''' <summary>
    ''' Shows the main panel as index 1.
    ''' </summary>
    Private Sub Panel1LoadData()
        curPanelIndex = 1
        ResetTabColors()

        ' Runs after ResetTabColors so this tab ends up as the only highlighted one.
        lbMain.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
        lbMain.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

        lbTitle.Text = ""
        tbAction.Visible = False
        ' Concatenating with an empty string keeps the label text a string even if userKey is
        ' Nothing.
        lbAlert.Text = "" & userKey

        btnClearLog.Visible = False
        btnRefresh.Visible = False
        btnRemoveSelected.Visible = False

        ' Raising the panel before setting Visible keeps it on top of whichever panel was shown
        ' last.
        pnMain.BringToFront()
        pMain.Hide()

        ' The top-left area is only shown here, never hidden, so if replaceRegistry is False it
        ' keeps whatever visibility the previous panel left.
        If replaceRegistry Then
            pTopLeft.Show()
        End If

        lbHeader.Show()
        pnFooter.Show()

        pnMain.Visible = True
    End Sub

    ''' <summary>
    ''' Same steps as Panel1LoadData for the keys panel, with an app-version prefix in the alert.
    ''' </summary>
    Private Sub Panel2LoadData()
        curPanelIndex = 2
        ResetTabColors()

        lbKeys.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
        lbKeys.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

        lbTitle.Text = ""
        tbAction.Visible = False
        lbAlert.Text = translation.appversion & userKey

        btnClearLog.Visible = False
        btnRefresh.Visible = False
        btnRemoveSelected.Visible = False

        pnKeys.BringToFront()
        pMain.Hide()

        If replaceRegistry Then
            pTopLeft.Show()
        End If

        lbHeader.Show()
        pnFooter.Show()

        pnKeys.Visible = True
    End Sub

    ''' <summary>
    ''' Unlike the other loaders, this one shows pMain and hides the top-left area, header and
    ''' footer whatever replaceRegistry is.
    ''' </summary>
    Private Sub Panel3LoadData()
        curPanelIndex = 3
        ResetTabColors()

        lbTranslation.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
        lbTranslation.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

        lbTitle.Text = ""
        tbAction.Visible = False
        lbAlert.Text = translation.chosen & userKey

        btnClearLog.Visible = False
        btnRefresh.Visible = False
        btnRemoveSelected.Visible = False

        pnTranslation.BringToFront()
        pMain.Show()
        pTopLeft.Hide()
        lbHeader.Hide()
        pnFooter.Hide()

        pnTranslation.Visible = True
    End Sub

    ''' <summary>
    ''' Same layout as Panel1LoadData for the scanning-excludes panel.
    ''' </summary>
    Private Sub Panel4LoadData()
        curPanelIndex = 4
        ResetTabColors()

        lbScanningExcludes.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
        lbScanningExcludes.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

        lbTitle.Text = ""
        tbAction.Visible = False
        lbAlert.Text = "" & userKey

        btnClearLog.Visible = False
        btnRefresh.Visible = False
        btnRemoveSelected.Visible = False

        pnScanningExcludes.BringToFront()
        pMain.Hide()

        If replaceRegistry Then
            pTopLeft.Show()
        End If

        lbHeader.Show()
        pnFooter.Show()

        pnScanningExcludes.Visible = True
    End Sub

    'Notifications
    Private Sub Panel5LoadData()
        ' Same layout as Panel1LoadData for the notifications panel.
        curPanelIndex = 5
        ResetTabColors()

        lbNotifications.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
        lbNotifications.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

        lbTitle.Text = ""
        tbAction.Visible = False
        lbAlert.Text = "" & userKey

        btnClearLog.Visible = False
        btnRefresh.Visible = False
        btnRemoveSelected.Visible = False

        pnNotifications.BringToFront()
        pMain.Hide()

        If replaceRegistry Then
            pTopLeft.Show()
        End If

        lbHeader.Show()
        pnFooter.Show()

        pnNotifications.Visible = True
    End Sub

    'Firewall
    Private Sub Panel6LoadData()
        ' Same layout as Panel1LoadData for the firewall panel, with one extra check on
        ' activeFirewall.
        curPanelIndex = 6
        ResetTabColors()

        lbFirewall.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
        lbFirewall.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

        lbTitle.Text = ""
        tbAction.Visible = False
        lbAlert.Text = "" & userKey

        btnClearLog.Visible = False
        btnRefresh.Visible = False
        btnRemoveSelected.Visible = False

        pnFirewall.BringToFront()
        pMain.Hide()

        If replaceRegistry Then
            pTopLeft.Show()
        End If

        lbHeader.Show()
        pnFooter.Show()

        ' The info panel is only hidden here; this method never shows it again.
        If activeFirewall = Nothing Then
            pnFirewallInfo.Hide()
        End If

        pnFirewall.Visible = True
    End Sub

    Private Sub Panel7LoadData()
        ' In detailed view the tab index and highlight are left unchanged, and the grid is laid
        ' over the whole window after every other panel is hidden.
        If detailedView Then
            pageFillsWindow = True
            HideAllPanels()

            ' Fills the form below lbMain; for example, an 800x600 form with lbMain.Top at 40
            ' gives a 792x556 panel placed 4 pixels right of lbMain.
            Me.pnSnapshot.Size = New Size(Me.Width - 8, Me.Height - Me.lbMain.Top - 4)
            Me.pnSnapshot.Left = Me.lbMain.Left + 4
            ' The grid takes the panel's full size at its origin, so it covers the panel
            ' completely.
            Me.dgSnapshot.Size = Me.pnSnapshot.Size
            Me.dgSnapshot.Location = New Drawing.Point(0, 0)

            btnRemoveSelected.Text = ""
            btnRemoveSelected.Visible = True
            tbAction.Visible = False
            lbAlert.Text = ""
        Else
            pageFillsWindow = False
            curPanelIndex = 7
            ResetTabColors()

            lbSnapshot.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
            lbSnapshot.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

            btnClearLog.Visible = False
            btnRefresh.Visible = False
            btnRemoveSelected.Visible = False

            tbAction.Visible = True
            tbAction.Text = translation.asafeaction
            lbAlert.Text = translation.asafe & userKey

            pMain.Hide()

            If replaceRegistry Then
                pTopLeft.Show()
            End If

            lbHeader.Show()
            pnFooter.Show()
        End If

        ' Clearing first stops rows from piling up each time the panel is reloaded.
        dgSnapshot.Rows.Clear()

        ' One row per stored process, with name, path and hash in that order, which the column-0
        ' sort depends on.
        For Each item As ProcessItem In _Main.snapshotStorage.GetAllProcess()
            dgSnapshot.Rows.Add(item.ProcessName, item.ProcessPath, item.ProcessHash)
        Next

        ' Sorts by process name ascending, and ClearSelection afterwards leaves no row selected.
        dgSnapshot.Sort(dgSnapshot.Columns(0), ComponentModel.ListSortDirection.Ascending)
        dgSnapshot.ClearSelection()

        ' This title is what lbAlertSub_Click matches to open the attack panel.
        lbTitle.Text = translation.attack
        pnSnapshot.BringToFront()
        pnSnapshot.Visible = True
    End Sub

    ''' <summary>
    ''' Follows the Panel7LoadData pattern for the current user's log, and also shows the clear-log
    ''' button in the normal layout.
    ''' </summary>
    Private Sub Panel8LoadData()
        If detailedView Then
            pageFillsWindow = True
            HideAllPanels()

            Me.pnUserLog.Size = New Size(Me.Width - 8, Me.Height - Me.lbMain.Top - 4)
            Me.pnUserLog.Left = Me.lbMain.Left + 4
            Me.dgUserLog.Size = Me.pnUserLog.Size
            Me.dgUserLog.Location = New Drawing.Point(0, 0)

            ' In detailed view the remove button stays as it was until the rows are loaded, then
            ' it is shown only if at least one log row exists.
            btnRemoveSelected.Text = ""

            tbAction.Visible = False
            lbAlert.Text = ""
        Else
            pageFillsWindow = False
            curPanelIndex = 8
            ResetTabColors()

            lbUserLog.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
            lbUserLog.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

            btnClearLog.Visible = True
            btnRefresh.Visible = False
            btnRemoveSelected.Visible = False

            tbAction.Visible = True
            tbAction.Text = ""
            lbAlert.Text = translation.updatetext & userKey

            pMain.Hide()

            If replaceRegistry Then
                pTopLeft.Show()
            End If

            lbHeader.Show()
            pnFooter.Show()
        End If

        dgUserLog.Rows.Clear()

        ' Loads only the entries for the SID returned by CurrentUserSid.
        For Each item As UserLogItem In UserDatabase.GetUserLogs(CurrentUserSid())
            dgUserLog.Rows.Add(item.DateTime, item.Action, item.Process, item.Path, item.Hash)
        Next

        If detailedView AndAlso dgUserLog.Rows.Count > 0 Then
            btnRemoveSelected.Visible = True
        End If

        ' Sorts by the date/time column descending, putting the newest entries first.
        dgUserLog.Sort(dgUserLog.Columns(0), ComponentModel.ListSortDirection.Descending)
        dgUserLog.ClearSelection()

        ' Matched by lbAlertSub_Click to open the update panel.
        lbTitle.Text = translation.updatetitle
        pnUserLog.BringToFront()
        pnUserLog.Visible = True
    End Sub

    ''' <summary>
    ''' Lists stored command lines; in both layouts the remove button stays hidden and tbAction is
    ''' hidden after loading.
    ''' </summary>
    Private Sub Panel9LoadData()
        If detailedView Then
            pageFillsWindow = True
            HideAllPanels()

            Me.pnCommandLines.Size = New Size(Me.Width - 8, Me.Height - Me.lbMain.Top - 4)
            Me.pnCommandLines.Left = Me.lbMain.Left + 4
            Me.dgCommandLines.Size = Me.pnCommandLines.Size
            Me.dgCommandLines.Location = New Drawing.Point(0, 0)

            btnRemoveSelected.Visible = False
        Else
            pageFillsWindow = False
            curPanelIndex = 9
            ResetTabColors()

            lbCommandLines.ForeColor = ColorTranslator.FromHtml(COLOR_FONT_STANDARD)
            lbCommandLines.BackColor = ColorTranslator.FromHtml(COLOR_BACK_STANDARD)

            btnClearLog.Visible = False
            btnRefresh.Visible = False
            btnRemoveSelected.Visible = False

            pMain.Hide()

            If replaceRegistry Then
                pTopLeft.Show()
            End If

            lbHeader.Show()
            pnFooter.Show()
        End If

        dgCommandLines.Rows.Clear()

        ' Each command line becomes a one-cell row, and the order of GetAllCommandLines is kept
        ' because this grid is not sorted.
        For Each commandLine As String In _Main.commandlineStorage.GetAllCommandLines()
            dgCommandLines.Rows.Add(commandLine)
        Next

        dgCommandLines.ClearSelection()

        tbAction.Visible = False
        lbAlert.Text = translation.blocked_until & userKey
        ' This title has no branch in lbAlertSub_Click, so clicking the alert label on this panel
        ' does nothing.
        lbTitle.Text = translation.lbTitle_Panel9

        pnCommandLines.BringToFront()
        pnCommandLines.Visible = True
    End Sub

    Private Sub Panel10LoadData()
    End Sub
End Class
