' Lays out the settings form and locks down its controls before the form is shown. The form stays
' fully transparent while the header and the paired numeric controls are positioned relative to
' each other, and theme-browser and hidden-item controls are hidden. It then either calls
' LoadSettings for an administrator, or disables nearly every setting control and calls
' UndoSettingChanges. It reads the shared values UserThemeSelection, AuthCode, UserCustomName,
' OSVersion and UserHasAdminRights, and may write UserDisplayName. All steps share one Try, so the
' first exception ends the setup and is written to DeveloperLog.
Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The steps run in a fixed order. Later placements read positions moved by earlier lines, and
    ''' the admin check at the end overrides the earlier enable state of SettingsComputerName.
    ''' </summary>
    Private Sub Settings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Nothing in this handler raises Opacity again, so the form stays invisible here even
            ' after the layout changes below have run.
            Opacity = 0 'This is the line that sets the opacity at 0% (invisible)
            ' Assigning the division result to an Integer rounds it. For example, HeaderTopbar.Top
            ' = 50 gives (50 - 40) / 2 = 5, moving ThemeIcon 5 px right and 5 px down. Top = 45
            ' gives 2.5, which rounds to 2. A Top below 40 gives a negative value and moves the
            ' icon up and left.
            Dim FormLocationDivision As Integer = (HeaderTopbar.Top - 40) / 2
            ThemeIcon.Location = New Point(ThemeIcon.Left + FormLocationDivision, ThemeIcon.Top + FormLocationDivision)
            ' Both comparisons test UserThemeSelection against the same literal, so only the first
            ' branch with the white artwork can run. No artwork is set when neither test matches.
            If UserThemeSelection = ("") Then
                'Set controls from the default shared theme here
                ThemeIcon.BackgroundImage = My.Resources.AppIconWhite
                HeaderLogo.BackgroundImage = My.Resources.HeaderLogoWhite
                ThemeNameLabel.Text = ("")
            ElseIf UserThemeSelection = ("") Then
                'Set controls from the current user theme settings here
                ThemeIcon.BackgroundImage = My.Resources.AppIconBlack
                HeaderLogo.BackgroundImage = My.Resources.HeaderLogoBlack
                ThemeNameLabel.Text = ("")
            End If
            ' Centres the title horizontally, 4 px right of true centre, at a fixed y of 19. For
            ' example, a client width of 800 and a title width of 200 give 800 / 2 - 200 / 2 + 4 =
            ' 304.
            HeaderTitle.Location = New Point(CInt(ClientSize.Width / 2 - HeaderTitle.Width / 2 + 4), 19)
            ' Each level control is placed just right of its matching "Previous" control and
            ' overlaps it by 3 px, keeping its own Top. For example, UI_ListenPrevious at Left 100
            ' and Width 50 puts UI_ListenLevel at x 147.
            UI_ListenLevel.Location = New Point(UI_ListenPrevious.Left + UI_ListenPrevious.Width - 3, UI_ListenLevel.Top)
            UI_MinimizeLevel.Location = New Point(UI_MinimizePrevious.Left + UI_MinimizePrevious.Width - 3, UI_MinimizeLevel.Top)
            UI_WarnPromptLevel.Location = New Point(UI_WarnPromptPrevious.Left + UI_WarnPromptPrevious.Width - 3, UI_WarnPromptLevel.Top)
            UI_BlockPromptLevel.Location = New Point(UI_BlockPromptPrevious.Left + UI_BlockPromptPrevious.Width - 3, UI_BlockPromptLevel.Top)
            UI_OutboundConnectAttempts.Location = New Point(UI_OutboundPrevious.Left + UI_OutboundPrevious.Width - 3, UI_OutboundConnectAttempts.Top)
            ' The port-scan pair overlaps by only 1 px instead of the 3 px used for the pairs
            ' above.
            UI_PortScanThreshhold.Location = New Point(UI_PortScanPrevious.Left + UI_PortScanPrevious.Width - 1, UI_PortScanThreshhold.Top)
            ' This second column sits 1 px right of the level controls, which were moved just
            ' above. These lines must stay after those placements, or they would be measured from
            ' the designer positions. For example, UI_ListenLevel at x 147 with Width 40 puts
            ' UI_LogSizing at x 188.
            UI_LogSizing.Location = New Point(UI_ListenLevel.Left + UI_ListenLevel.Width + 1, UI_LogSizing.Top)
            UI_MinimizeTimeoutLevel.Location = New Point(UI_MinimizeLevel.Left + UI_MinimizeLevel.Width + 1, UI_MinimizeTimeoutLevel.Top)
            UI_WarnTimeoutLevel.Location = New Point(UI_WarnPromptLevel.Left + UI_WarnPromptLevel.Width + 1, UI_WarnTimeoutLevel.Top)
            UI_BlockTimeoutLevel.Location = New Point(UI_BlockPromptLevel.Left + UI_BlockPromptLevel.Width + 1, UI_BlockTimeoutLevel.Top)
            UI_SandboxTimeoutLevel.Location = New Point(UI_OutboundConnectAttempts.Left + UI_OutboundConnectAttempts.Width + 1, UI_SandboxTimeoutLevel.Top)
            UI_PortScanWindowLevel.Location = New Point(UI_PortScanThreshhold.Left + UI_PortScanThreshhold.Width + 1, UI_PortScanWindowLevel.Top)
            ' The theme browser, theme generator and hidden items start hidden whatever the user's
            ' rights are.
            ThemeAdvancedSeparator.Visible = False
            ThemeKeySeparator.Visible = False
            ThemeCrossIcon.Visible = False
            ThemeDefaultIcon.Visible = False
            ThemeStandardIcon.Visible = False
            ThemeBrasaVikThemeBrowser.Visible = False
            ThemeBrasaVikThemeTitle.Visible = False
            ThemeGeneratorPaneTitle.Visible = False
            ThemeGeneratorPane.Visible = False
            SettingsTrackEventLogId.Visible = False
            SettingsHiddenItem1.Visible = False
            SettingsHiddenItem2.Visible = False
            SettingsHiddenItem3.Visible = False
            SettingsHiddenItem4.Visible = False
            ' Only a positive AuthCode enables the computer-name control. For non-administrators
            ' the branch below disables it again regardless of AuthCode.
            If AuthCode > 0 Then
                SettingsComputerName.Enabled = True
            Else
                SettingsComputerName.Enabled = False
            End If
            ' If UserCustomName is Nothing, reading Length throws. The Catch then logs the error,
            ' and every step after this one is skipped. A 29-character name containing a hyphen
            ' hides the default-name and identity controls and clears both the shared display name
            ' and the ComputerName text.
            If UserCustomName.Length = 29 And UserCustomName.Contains("-") Then
                SettingsDefaultName.Visible = False
                SettingsDefaultNameLabel.Visible = False
                UserDisplayName = ("")
                ComputerName.Text = ("")
                SettingsBrasaVikIdentity.Visible = False
            End If
            SettingsStatusLabel.Text = ("")
            If OSVersion < ("") Then
                SettingsOperatingSystem.Text = ("")
            End If
            ' Administrators get their settings loaded and every control keeps its designer
            ' enabled state. Everyone else gets the long disable list below instead of
            ' LoadSettings.
            If UserHasAdminRights Then
                LoadSettings()
            Else
                SettingsItem1.Enabled = False
                SettingsItem2.Enabled = False
                SettingsItem3.Enabled = False
                SettingsItem4.Enabled = False
                SettingsItem5.Enabled = False
                SettingsItem6.Enabled = False
                UI_OutboundPrevious.Enabled = False
                UI_OutboundConnectAttempts.Enabled = False
                UI_PortScanThreshhold.Enabled = False
                SettingsItem7.Enabled = False
                SettingsItem8.Enabled = False
                SettingsItem9.Enabled = False
                UI_ListenPrevious.Enabled = False
                UI_LogSizing.Enabled = False
                UI_ListenLevel.Enabled = False
                UI_MinimizePrevious.Enabled = False
                UI_MinimizeTimeoutLevel.Enabled = False
                UI_MinimizeLevel.Enabled = False
                UI_WarnPromptPrevious.Enabled = False
                UI_WarnTimeoutLevel.Enabled = False
                UI_WarnPromptLevel.Enabled = False
                SettingsItem10.Enabled = False
                SettingsItem11.Enabled = False
                SettingsItem12.Enabled = False
                SettingsItem13.Enabled = False
                SettingsItem14.Enabled = False
                SettingsItem15.Enabled = False
                SettingsItem16.Enabled = False
                SettingsItem17.Enabled = False
                SettingsItem18.Enabled = False
                SettingsItem19.Enabled = False
                UI_BlockPromptPrevious.Enabled = False
                UI_BlockPromptLevel.Enabled = False
                SettingsItem20.Enabled = False
                SettingsItem21.Enabled = False
                SettingsItem22.Enabled = False
                SettingsItem23.Enabled = False
                SettingsItem21.Enabled = False
                SettingsItem22.Enabled = False
                SettingsItem23.Enabled = False
                SettingsItem24.Enabled = False
                SettingsItem25.Enabled = False
                SettingsItem26.Enabled = False
                SettingsItem27.Enabled = False
                SettingsItem28.Enabled = False
                SettingsItem29.Enabled = False
                SettingsItem30.Enabled = False
                SettingsItem31.Enabled = False
                SettingsItem32.Enabled = False
                SettingsItem33.Enabled = False
                SettingsItem34.Enabled = False
                SettingsItem35.Enabled = False
                SettingsItem36.Enabled = False
                SettingsItem37.Enabled = False
                SettingsItem38.Enabled = False
                SettingsItem39.Enabled = False
                SettingsItem40.Enabled = False
                SettingsItem41.Enabled = False
                SettingsItem42.Enabled = False
                SettingsItem43.Enabled = False
                SettingsItem44.Enabled = False
                SettingsItem45.Enabled = False
                SettingsItem46.Enabled = False
                SettingsItem47.Enabled = False
                SettingsItem48.Enabled = False
                SettingsComputerName.Enabled = False
                SettingsItem49.Enabled = False
                SettingsItem50.Enabled = False
                SettingsItem51.Enabled = False
                SettingsItem52.Enabled = False
                SettingsItem53.Enabled = False
                SettingsItem54.Enabled = False
                SettingsItem55.Enabled = False
                ' A few controls, here and at SettingsItem56 and SettingsItem59, are hidden rather
                ' than disabled, so non-administrators do not see them at all.
                SettingsBrasaVikIdentity.Visible = False
                SettingsItem56.Visible = False
                SettingsItem57.Enabled = False
                SettingsItem58.Enabled = False
                SettingsItem59.Visible = False
                SettingsItem60.Enabled = False
                SettingsItem61.Enabled = False
                SettingsItem62.Enabled = False
                SettingsItem63.Enabled = False
                SettingsItem64.Enabled = False
                SettingsItem65.Enabled = False
                SettingsItem66.Enabled = False
                SettingsItem67.Enabled = False
                SettingsOperatingSystem.Enabled = False
                SettingsItem68.Enabled = False
                SettingsItem69.Enabled = False
                SettingsItem70.Enabled = False
                SettingsItem71.Enabled = False
                SettingsItem72.Enabled = False
                SettingsItem73.Enabled = False
                SettingsItem74.Enabled = False
                SettingsItem75.Enabled = False
                SettingsItem76.Enabled = False
                SettingsItem77.Enabled = False
                SettingsItem78.Enabled = False
                SettingsItem79.Enabled = False
                SettingsItem80.Enabled = False
                SettingsItem81.Enabled = False
                SettingsItem82.Enabled = False
                SettingsItem83.Enabled = False
                SettingsItem84.Enabled = False
                SettingsItem85.Enabled = False
                SettingsItem86.Enabled = False
                SettingsItem87.Enabled = False
                SettingsItem88.Enabled = False
                SettingsItem89.Enabled = False
                SettingsItem90.Enabled = False
                SettingsItem91.Enabled = False
                SettingsItem92.Enabled = False
                SettingsItem93.Enabled = False
                ThemeNameLabel.Enabled = False
                SettingsItem94.Enabled = False
                SettingsItem95.Enabled = False
                SettingsItem96.Enabled = False
                SettingsItem97.Enabled = False
                SettingsItem98.Enabled = False
                SettingsItem99.Enabled = False
                SettingsStatusLabel.Enabled = False
                ' This call runs only on the non-administrator path, after all the controls above
                ' are disabled, and takes the place of LoadSettings.
                UndoSettingChanges()
            End If
            ' This runs on both paths, after the rights branch, so it starts whether or not
            ' LoadSettings was called.
            UI_LoadThemeImagesInBackground()
            ' The close button starts hidden on both paths.
            UI_CloseSettingsButton.Hide()
        Catch ex As Exception
            ' Any failure in the steps above ends here. The message and stack trace are joined
            ' with literal separators into one log entry, and the exception is not rethrown, so
            ' loading of the form continues.
            DeveloperLog.LogError(("") + ex.Message + ("") + ex.StackTrace)
        End Try
    End Sub

End Class
