Imports System.IO
Imports System.Security.Principal

' The settings window's layout: one page per job, holding the controls that the joined handlers use. Where the
' versions name one control differently, the other names return that control.
Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    Friend WithEvents RegistrationBox As New TextBox
    Friend WithEvents RegistrationKeyBox As New TextBox
    Friend WithEvents ProcessGrid As New DataGridView

    ' Pages
    Friend tabs As TabControl
    Friend pageSnapshot, pageLogs, pageCommandLines, pageQuarantine, pageRegistration, pageOptions, pageAppearance As TabPage
    Friend ConnectionsTimer As Timer

    ' Grids and their menus
    Friend dgUserLog, dgvCommandline, dgvQuarantinedFiles, GridList As DataGridView
    Friend cmsCommandlineEntry, cmsCommandlineSelection, CMAllowed, CMSnapshots, CMDenyAllow, CMLogsScan As ContextMenuStrip
    Friend RemoveFromSnapshotsToolStripMenuItem, RemoveFromRuleListToolStripMenuItem1, DeleteAllSnapshotsToolStripMenuItem, DenyFileHashToolStripMenuItem,
        DenyProcessHashToolStripMenuItem, RemoveCommandlineToolStripMenuItem, RemoveAllCommandlinesToolStripMenuItem, RestoreToolStripMenuItem,
        DeleteToolStripMenuItem, DeleteRecordToolStripMenuItem, ClearQuarantineToolStripMenuItem As ToolStripMenuItem

    ' Registration
    Friend RegistrationStatusLabel As Label
    Friend RegisterButton, UnregisterButton As Button
    Friend HomepageLink, llblHowToColor As LinkLabel

    ' Options
    Friend OptionsPanel As FlowLayoutPanel
    Friend btnResetConfig, btnClearScanHistory, btnFullReset, btnCheckUpdates, btnBackupSettings, btnBackupVSProtectedFiles, btnRestoreSettings,
        btnRestoreVSProtectedFiles, btnSaveExclusions, btnDefaultExclusions, btnBrasaVikDirectory, btnColorScheme, btnMiniPromptImageDirectory,
        btnResetLayout, btn_WL_SCR_D, btn_WL_SYS_D, btn_WL_NET_D As Button
    Friend NotifyTrayIcons, EnableProcessControl, EnableDeviceControl, EnableNetworkControl, EnableFileWriteBlocking, EnableRunKeyBlocking, EnableSandBoxing,
        EnableNotifications, EnableBypass, EnableCheckDropFileAllocation, EnableConnectionHistory, EnableSandBoxingLimitConnectionAllocation,
        EnableSandBoxingRegistryControl, EnableSandBoxingDefaultRegistryValues, EnableSandBoxingsBlockNetworkControl, EnableSandBoxingCloudScanning,
        EnableSandBoxingFileSystemControl, EnableSandBoxingHideBrowser, EnableSandBoxingPrivacyModeBrowser, EnableSandBoxingShowAllProcesses,
        EnableAutomatedThreadManagement, EnableScrapeMemory, UseDefaultIconPosition, ShowHideHudControl, LoadLastAppAtStart, EnableDebug,
        AcceptSessionsForYourHelp, EnableVerboseDebugPerApp, AlwaysRemoveAdWare, NetworkEnabledAtStartup, DisableNetworkingAfterHoldDown,
        DisableNetworkingAfterHoldDownAllowAlerts, EnableNetworkingAfterDisabling, EnableReportingPerApplication, EnableReportingPerDevice,
        EnableReportingPerCategory, EnableReportingWeekly, EnableActivityControl, EnableServiceControl, EnableWMICControl, EnableShadowProcessControl,
        EnableApiHashMonitoring, EnableDropFileControl, EnableRunOnceKeyBlocking, EnableRunServicesKeyBlocking, EnableRunServicesOnceKeyBlocking,
        EnableRunOnceExKeyBlocking, EnableBrowserExtensionKeyBlocking, EnableImageFileExecutionOptionKeyBlocking, EnableTerminateOnUnknownDropFiles,
        EnableRestrictMACAddressChanges, EnableDisableUACAltering, EnableDisableTaskManager, EnableDisableRegistryEditor, EnableDisableGPEdit,
        EnableHostsBlocking, EnableRemoveWindowsServices, EnableRemoveStartUpPrograms, EnableRemoveWindowsNetworks, EnableRemoveWSCFirewall,
        EnableRemoveWindowsFirewallStaticTCP, EnableRemoveKnownDependencies, EnablePESentinal, EnableRegistryWriteControl, EnableInstalledSoftwareControl,
        EnableDirectoryWrite, EnableApplicationValidation, EnableServiceKeyWriteControl, EnableAddProcessLock, EnableAddServiceLock, EnableScheduledTasks,
        EnableExeAssociationsControl, EnableRunServiceGroups, EnableUserInitialization, EnableShellControl, EnableDllControl, EnableAppInitControl,
        EnableAppIDControl, EnableWinLogonAutoAdminLogon, EnableNotifyHandlerList, EnableWinlogonHandlerList, EnableWithWindows As CheckBox
    Friend ScanTime, TimeOutActivity, LimitFileWriteAllocations, LimitRegistryWriteAllocations, LimitRunKeyWriteAllocations,
        LimitSandBoxingConnectionAllocation, LimitSourceImageAllocation, LimitSandboxingFileWriteAllocation, AutoPosition, HUDOpacityLevel, ReportingWeekly,
        PEFilesAllowedRegistryPerInterval As NumericUpDown
    Friend AdministrationLockDownPassword, AdministrationLockSettingsPassword, AdministrationLockAllowedDevicesPassword,
        AdministrationLockAllowedApplicationsPassword, AdministrationLockAllowedNetworkClientsPassword, AdministrationLockAllowedNetworkProtocolsPassword,
        AdministrationLockAllowedNetworkPortsPassword, AdministrationLockAdvancedSandBoxingControlPassword, CheckLastHash, CheckGoogleHash, CheckAvgHash,
        CheckAviraHash, CheckAvastHash, CheckYANDEXHash, CheckFSecureHash, CheckKasperskyHash, CheckESETHash, CheckDrWebHash, CheckAVGCloudHash,
        ExcludedDirectoryToScan, ValidApplicationsDatabase2 As TextBox
    Friend rcbScan, rcbLog, rcbIncludeEMAILS, rcbIncludeRunningProcesses, rcbCheckBrasaVikScan, rcbCheckVirusTotalScan, rcbScanforNewFiles,
        rcbScanforChangedFiles, rcbScanforAutoStartEntries, rcbExcludeMicrosoftSigendAutoStartEntries, rcbVerifyWithVirusTotal,
        rcbStartBrasaVikWithWindows, rcbDisableBrasaVik As CheckBox
    Friend WatchFoldersTextBox, ExcludeFilesTextBox, ExcludeProcessesTextBox, WatchFolderPathTextBox, ExcludeFilePathTextBox, ExcludeProcessPathTextBox,
        SelectedFileTextBox, SelectedProcessTextBox, pth_WL_SCR_D, pth_WL_SYS_D, pth_WL_NET_D, pth_WL_SP_D, pth_WL_APT_D, pth_WL_WEB_CL_D, pth_WL_WEB_S_D,
        pth_WL_WEB_P_D, PathBox1, PathBox2, PathBox3, PathBox4, PathBox5, PathBox6, PathBox7, PathBox8, PathBox9, PathBox10 As TextBox
    Friend WarningLabel, Label_Counter, lblBrasaVikDirectory, lblColorScheme, lblMiniPromptImageDirectory As Label
    Friend ApplyForOtherUserBtn, btnSave, btnClearList, Button_Reset, Button_ReInit, Button_Update As Button
    Friend sldMiniPromptOpacity As TrackBar

    ' Appearance
    Friend btnChangeColour, btnChangeColour2, btnChangeBackground, btnPanels As Button
    Friend PicSpotlight, PicStartup, ThemeIcon, HeaderLogo As PictureBox

    ' Controls of the other versions' layouts (LoadSettings, Settings_Load, the page and theme code)
    Friend CheckBox28, CheckBox29, CheckBox30, CheckBox31, CheckBox32, CheckBox33, CheckBox34, CheckBox35, CheckBox36, CheckBox37, CheckBox38, CheckBox39,
        CheckBox40, CheckBox41, CheckBox42, CheckBox43, CheckBox44, CheckBox45, CheckBox46, CheckBox47, CheckBox48 As CheckBox
    Friend RadioButton5, RadioButton9, RadioButton10, RadioButton11, RadioButton12, RadioButton13, RadioButton14, RadioButton15, RadioButton16,
        RadioButton17, RadioButton18, RadioButton19, RadioButton20 As RadioButton
    Friend NumericUpDown2, NumericUpDown3, NumericUpDown4, NumericUpDown5, NumericUpDown8, NumericUpDown9 As NumericUpDown
    Friend TextBox16, TextBox17, TextBox18, TextBox19, TextBox20, TextBox21, TextBox22, TextBox26, ProgramEmailHost, ProgramEmailUser, ProgramAddress,
        txt_ProgramName, txt_ReceiverEmail, txt_SMTPAccount, txt_SMTPPort, tbAction As TextBox
    Friend ThemeNameLabel, SettingsOperatingSystem, SettingsStatusLabel, HeaderTitle, SettingsDefaultNameLabel, ComputerName, Label75, lbScanningExcludes,
        lbTitle, lbAlert, lbHeader, lbNotifications, lbFirewall, lbMain, lbSnapshot, lbUserLog, lbCommandLines, lbKeys, lbTranslation, lbl_UsrPolicy As Label
    Friend panelContent, ThemeGeneratorPane, pnTranslation, pnScanningExcludes, pMain, pTopLeft, pnFooter, pnNotifications, pnFirewall, pnFirewallInfo,
        pnSnapshot, pnUserLog, pnCommandLines, pnMain, pnKeys, pnl_FNC, pnl_Nav, pnl_UMA, pnl_FLA, pnl_MainPane, pnl_GeneralFeatures, UsrMonSubMenu,
        RemoveAppDetails, pnl_Adm_L, pnl_Adm_R, pnl_Adm_C As Panel
    Friend btnUsersDelete, btnMTATrustedCertificatesAdd, btnMTATrustedCertificatesDelete, btnMTAExclusionsAdd, btnMTAExclusionsDelete,
        btnFolderExclusionsAdd, btnFolderExclusionsDelete, btnWatchedPathsAdd, btnWatchedPathsDelete, btnBlockedDelete, btnBlockedAllow,
        btnManageListedItems, btnPathsDelete, btnPathsAdd, btnPatternsProcessArgumentsAdd, btnPatternsProcessArgumentsDelete, btnPatternsProcessArgumentsAll,
        btnTrustedHashesAdd, btnTrustedHashesDelete, btnTrustedHashesVerify, btnUsersAdd, btnManualPatternsProcess, btnListDelete, btnBlockedAdd,
        btnBlockedAll, btnUnlockSettings, btnGeneral, btnUserInterface, btnCheckSum, btnLists, btnMonitoring, btnNotifications, btnSecurity,
        btnAdministration, btnTrustedHashes, btnUsers, btnMTAExclusions, btnMTATrustedCertificates, btnPaths, btnPatternsProcessArguments, btnPathReg,
        btnNotificationsLog, btnFolderExclusions, btnExport, btnImport, btnDefaults, btnWatchedPaths, btnStartupPath3, btnStartupPath4, btnStartupPath5,
        btnStartupPath6, btnStartupPath7, btnStartupPath8, btnStartupPath9, btnStartupPath10, btnStartupPath11, btnStartupPath12, btnStartupPath13,
        btnStartupPath14, btnStartupPath15, btnStartupPath16, btnStartupDeleteItem, btnAESkey, btnSnapshotShortcut, btnSaveNotes, btnGoodForward,
        btnGoodBack, btnSvcStop, btnSvcStart, btnSvcRestart, btnClearLog, btnRefresh, btnRemoveSelected, btn_Apps, btn_ReloadDB, btn_ReloadSettings,
        btn_ReloadHashDB, btn_UpdateDB, btn_TaskBar, btn_ClearLogs, btn_ClearLogs_PM, btn_ClearLogs_WF, btn_CancelSubmission, btn_CancelSubmission_PM,
        btn_MAL_AUDIT, btn_SUSPCTED_APTS, btn_MAL_ACTIV, btn_INSECUREPROTOCOL, btn_REMOTECODEEXECUTION, btn_APP_RECON, btn_WEB_ATK, btn_SCRIPT_ATK,
        btn_FILE_SYSTEM_ATK, btn_ADS, btn_AccessLogging, btn_ViewApps, btn_UsrPolicy, UI_CloseSettingsButton, btn_firefox_ac_status,
        btn_outlook_ac_status, btn_thunderbird_ac_status, btn_iexplore_ac_status, btn_superfish_ac_status, btn_wmp_ac_status, btn_vlc_ac_status,
        btn_flash_ac_status, btn_gom_ac_status, btn_acrobat_ac_status, btn_foxit_ac_status, btn_sumatrapdf_ac_status, btn_wps_ac_status,
        btn_msoffice_ac_status, btn_libreoffice_ac_status, btn_winrar_ac_status, btn_7zip_ac_status, btn_brasavik_ac_status, btn_brasavikassistant_ac_status,
        btn_brasaviksolo_ac_status, btn_svchost_ac_status, btn_winword_ac_status, btn_excel_ac_status, btn_msaccess_ac_status, btn_onenote_ac_status,
        btn_outlook_ex_ac_status, btn_onedrive_ac_status, btn_shockwave_ac_status, btn_realplayer_ac_status, btn_apple_ac_status, btn_vbsfile_ac_status,
        btn_hwp_ac_status As Button
    Friend SettingsComputerName, SettingsBrasaVikIdentity, UI_ListenLevel, UI_ListenPrevious, UI_MinimizeLevel, UI_MinimizePrevious, UI_WarnPromptLevel,
        UI_WarnPromptPrevious, UI_BlockPromptLevel, UI_BlockPromptPrevious, UI_OutboundConnectAttempts, UI_OutboundPrevious, UI_PortScanThreshhold,
        UI_PortScanPrevious, UI_LogSizing, UI_MinimizeTimeoutLevel, UI_WarnTimeoutLevel, UI_BlockTimeoutLevel, UI_SandboxTimeoutLevel, UI_PortScanWindowLevel,
        ThemeAdvancedSeparator, ThemeKeySeparator, ThemeCrossIcon, ThemeDefaultIcon, ThemeStandardIcon, ThemeBrasaVikThemeBrowser, ThemeBrasaVikThemeTitle,
        ThemeGeneratorPaneTitle, SettingsTrackEventLogId, SettingsHiddenItem1, SettingsHiddenItem2, SettingsHiddenItem3, SettingsHiddenItem4,
        SettingsDefaultName, HeaderTopbar, CheckIfEventViewerNull, UpAndDown, SettingsItem1, SettingsItem2, SettingsItem3, SettingsItem4, SettingsItem5,
        SettingsItem6, SettingsItem7, SettingsItem8, SettingsItem9, SettingsItem10, SettingsItem11, SettingsItem12, SettingsItem13, SettingsItem14,
        SettingsItem15, SettingsItem16, SettingsItem17, SettingsItem18, SettingsItem19, SettingsItem20, SettingsItem21, SettingsItem22, SettingsItem23,
        SettingsItem24, SettingsItem25, SettingsItem26, SettingsItem27, SettingsItem28, SettingsItem29, SettingsItem30, SettingsItem31, SettingsItem32,
        SettingsItem33, SettingsItem34, SettingsItem35, SettingsItem36, SettingsItem37, SettingsItem38, SettingsItem39, SettingsItem40, SettingsItem41,
        SettingsItem42, SettingsItem43, SettingsItem44, SettingsItem45, SettingsItem46, SettingsItem47, SettingsItem48, SettingsItem49, SettingsItem50,
        SettingsItem51, SettingsItem52, SettingsItem53, SettingsItem54, SettingsItem55, SettingsItem56, SettingsItem57, SettingsItem58, SettingsItem59,
        SettingsItem60, SettingsItem61, SettingsItem62, SettingsItem63, SettingsItem64, SettingsItem65, SettingsItem66, SettingsItem67, SettingsItem68,
        SettingsItem69, SettingsItem70, SettingsItem71, SettingsItem72, SettingsItem73, SettingsItem74, SettingsItem75, SettingsItem76, SettingsItem77,
        SettingsItem78, SettingsItem79, SettingsItem80, SettingsItem81, SettingsItem82, SettingsItem83, SettingsItem84, SettingsItem85, SettingsItem86,
        SettingsItem87, SettingsItem88, SettingsItem89, SettingsItem90, SettingsItem91, SettingsItem92, SettingsItem93, SettingsItem94, SettingsItem95,
        SettingsItem96, SettingsItem97, SettingsItem98, SettingsItem99 As Control

    ' Values of the other versions (LoadSettings, the page code); nothing else keeps them
    Private sbs, rtfp, rtcf, rtgy, rtgd, rtph, rtpu, RealTimeOption1, RealTimeOption2, RealTimeOption3, RealTimeOption4, WindowsFirewallProtection,
        OptimalWindowsFirewallConfiguration, AutoScanFiles, AutoScanFolders, AutoScanOption, CloudCharacteristicSearch, BrowserAddonAnalysis,
        TrackingCookiesScan, ConnectionGuard, FullPacketInspection, ConnectionGuardOption, DirectTCPIPConnection, DirectUDPIPConnection,
        YerbaddestIntelligenceScanForTCPUDP, FullPortScan, LoadBlackListAtStartup, BlackListReplaceOlderEntries, AutoList, IPv6Support, DriverSupport,
        UpdateLetApplication, ApplicationEvent, MalwareLog, VoodooProtectorSuspectProcessLog, VoodooProtectorSuspectServiceLog, LogNewProcess,
        replaceRegistry, detailedView, UpdateSnapshots As Boolean
    Private rtfz, rtpz, RealTimeLimit, WindowsFirewallCheckInterval, PreviousSetWFC, DPIPacketSize, ServerPingTimeout, AuthCode, RandomForestGrown,
        curPanelIndex, CntDetects As Integer
    Private s1, s3, s61, s62, s63, s64, s65, s66, s67, AntispywareVersion, EmailAlertsText1, EmailAlertsText2, EmailAlertsText3, EmailAlertsText4,
        EmailAlertsText5, EmailAlertsSeverity, SystemTrayAlerts, SystemTrayRest, SystemTrayRestLogin, SystemTrayMalware, AlertOncePerSession,
        SystemTrayOption1, SystemTrayOption2, SystemTrayOption3, SystemTrayOption4, SystemTrayOption5, SystemTraySeverity, SyslogHost, SyslogPort,
        SyslogText1, SyslogText2, SyslogText3, SyslogText4, SyslogText5, syslogTS, syslogSV, syslogOption1, syslogOption2, syslogOption3, syslogOption4,
        syslogOption5, syslogOption6, syslogOption7, syslogOption8, syslogOption9, syslogOption10, syslogOption11, syslogOption12, systemlogTF,
        SMTPHostConf, MailAccount, EmailAlertsProgramAddress, EmailAlertsProgramName, EmailAlertsReceiverAddress, EmailAlertsSmtpServer,
        EmailAlertsSmtpPort, userKey, UserThemeSelection, UserDisplayName, activeFirewall As String
    Private UserCustomName As String = ""
    Private Nodes As New List(Of TreeNode)
    Private Const COLOR_FONT_STANDARD As String = "", COLOR_BACK_STANDARD As String = ""

    ' One control under the names of the other versions
    Private Allowed As DataGridView
    Private dgSnapshot As DataGridView
    Private ReadOnly SnapshotGrid As Func(Of DataGridView) = Function() ProcessGrid
    Private Log As DataGridView
    Private dgvMonitor As DataGridView
    Private ReadOnly UserLogGrid As Func(Of DataGridView) = Function() dgUserLog
    Private dgCommandLines As DataGridView
    Private FileInfoGridView As DataGridView
    Private tx_SN As TextBox
    Private txtTrialLicense As TextBox
    Private ReadOnly PathTextBox1 As Func(Of TextBox) = Function() PathBox1
    Private ReadOnly PathTextBox2 As Func(Of TextBox) = Function() PathBox2
    Private ReadOnly PathTextBox3 As Func(Of TextBox) = Function() PathBox3
    Private ReadOnly PathTextBox4 As Func(Of TextBox) = Function() PathBox4
    Private ReadOnly PathTextBox5 As Func(Of TextBox) = Function() PathBox5
    Private ReadOnly PathTextBox6 As Func(Of TextBox) = Function() PathBox6
    Private ReadOnly PathTextBox7 As Func(Of TextBox) = Function() PathBox7
    Private ReadOnly PathTextBox8 As Func(Of TextBox) = Function() PathBox8
    Private ReadOnly PathTextBox9 As Func(Of TextBox) = Function() PathBox9
    Private ReadOnly PathTextBox10 As Func(Of TextBox) = Function() PathBox10

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ' Every control field of every version is made, named as its field
        For Each f In GetType(Settings).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
            If f.FieldType.Namespace = "System.Windows.Forms" AndAlso GetType(System.ComponentModel.Component).IsAssignableFrom(f.FieldType) AndAlso f.GetValue(Me) Is Nothing Then
                f.SetValue(Me, Activator.CreateInstance(f.FieldType))
                If TypeOf f.GetValue(Me) Is Control Then CType(f.GetValue(Me), Control).Name = f.Name.TrimStart("_"c)
                If TypeOf f.GetValue(Me) Is ButtonBase Then CType(f.GetValue(Me), ButtonBase).Text = f.Name.TrimStart("_"c)
            End If
        Next
        Allowed = ProcessGrid : dgSnapshot = ProcessGrid : Log = dgUserLog : dgvMonitor = dgUserLog
        dgCommandLines = dgvCommandline : FileInfoGridView = dgvQuarantinedFiles : tx_SN = RegistrationBox : txtTrialLicense = RegistrationKeyBox
        Me.ClientSize = New Size(820, 520)
        tabs.Dock = DockStyle.Fill
        ProcessGrid.ColumnCount = 3 : dgUserLog.ColumnCount = 5 : dgvCommandline.ColumnCount = 1 : dgvQuarantinedFiles.ColumnCount = 4
        For Each grid In {ProcessGrid, dgUserLog, dgvCommandline, dgvQuarantinedFiles}
            grid.AllowUserToAddRows = False
            grid.ReadOnly = True
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Next
        Controls.Add(tabs)
        RegistrationBox.Width = 260 : RegistrationKeyBox.Width = 260 : RegisterButton.Text = "Register" : UnregisterButton.Text = "Unregister"
        HomepageLink.Text = "Homepage" : llblHowToColor.Text = "?"

        AddPage(pageSnapshot, "Whitelist", pnSnapshot, ProcessGrid, pth_WL_SCR_D, btn_WL_SCR_D, pth_WL_SYS_D, btn_WL_SYS_D, pth_WL_NET_D, btn_WL_NET_D,
                pth_WL_SP_D, pth_WL_APT_D, pth_WL_WEB_CL_D, pth_WL_WEB_S_D, pth_WL_WEB_P_D)
        AddPage(pageLogs, "Logs", pnUserLog, dgUserLog, Label_Counter, Button_Reset)
        AddPage(pageCommandLines, "Command lines", pnCommandLines, dgvCommandline)
        AddPage(pageQuarantine, "Quarantine", Nothing, dgvQuarantinedFiles, btnClearList)
        AddPage(pageRegistration, "Registration", Nothing, Nothing, RegistrationBox, RegistrationKeyBox, RegisterButton, UnregisterButton, HomepageLink,
                RegistrationStatusLabel)
        AddPage(pageOptions, "Options", Nothing, OptionsPanel, btnSave, btnResetConfig, btnClearScanHistory, btnFullReset, btnCheckUpdates,
                btnBackupSettings, btnBackupVSProtectedFiles, btnRestoreSettings, btnRestoreVSProtectedFiles)
        AddPage(pageAppearance, "Appearance", Nothing, Nothing, btnChangeColour, btnChangeColour2, btnPanels, btnResetLayout, btnChangeBackground,
                llblHowToColor, sldMiniPromptOpacity, btnBrasaVikDirectory, lblBrasaVikDirectory, btnColorScheme, lblColorScheme,
                btnMiniPromptImageDirectory, lblMiniPromptImageDirectory, PicSpotlight, PicStartup)
        OptionsPanel.AutoScroll = True
        OptionsPanel.Controls.AddRange({WatchFoldersTextBox, ExcludeFilesTextBox, ExcludeProcessesTextBox, btnSaveExclusions, btnDefaultExclusions,
            ApplyForOtherUserBtn, WarningLabel, WatchFolderPathTextBox, ExcludeFilePathTextBox, ExcludeProcessPathTextBox, SelectedFileTextBox,
            SelectedProcessTextBox, PathBox1, PathBox2, PathBox3, PathBox4, PathBox5, PathBox6, PathBox7, PathBox8, PathBox9, PathBox10,
            rcbScan, rcbLog, rcbIncludeEMAILS, rcbIncludeRunningProcesses, rcbCheckBrasaVikScan, rcbCheckVirusTotalScan, rcbScanforNewFiles,
            rcbScanforChangedFiles, rcbScanforAutoStartEntries, rcbExcludeMicrosoftSigendAutoStartEntries, rcbVerifyWithVirusTotal,
            rcbStartBrasaVikWithWindows, rcbDisableBrasaVik, EnableWithWindows, NotifyTrayIcons, EnableProcessControl, EnableDeviceControl,
            EnableNetworkControl, EnableFileWriteBlocking, EnableRunKeyBlocking, EnableHostsBlocking, EnableSandBoxing, EnableNotifications, EnableBypass,
            ScanTime, TimeOutActivity, AutoPosition, UseDefaultIconPosition, HUDOpacityLevel, ShowHideHudControl, LoadLastAppAtStart, EnableDebug,
            AdministrationLockDownPassword, AdministrationLockSettingsPassword, ExcludedDirectoryToScan})

        ' Whitelist: remove one (Delete key, menus), delete all, the network programs
        CMAllowed.Items.Add(RemoveFromSnapshotsToolStripMenuItem)
        CMSnapshots.Items.AddRange({RemoveFromRuleListToolStripMenuItem1, DeleteAllSnapshotsToolStripMenuItem})
        AddHandler ProcessGrid.MouseDown, AddressOf Process_DataGridView_MouseDown
        AddHandler ProcessGrid.MouseWheel, AddressOf Allowed_scroll
        AddHandler RemoveFromSnapshotsToolStripMenuItem.Click, AddressOf RemoveFromSnapshotsToolStripMenuItem_Click
        AddHandler RemoveFromRuleListToolStripMenuItem1.Click, AddressOf RemoveFromRuleListToolStripMenuItem1_Click
        AddHandler DeleteAllSnapshotsToolStripMenuItem.Click, AddressOf Allowed_RowHeaderMouseClick
        AddHandler btn_WL_SCR_D.MouseClick, AddressOf btn_WL_SCR_D_Click
        AddHandler btn_WL_SYS_D.MouseClick, AddressOf btn_WL_SYS_D_Click
        AddHandler btn_WL_NET_D.MouseClick, AddressOf btn_WL_NET_D_Click
        AddHandler ConnectionsTimer.Tick, Sub() ConnectionsTimer.Stop()
        AddHandler ConnectionsTimer.Tick, AddressOf TimerTick
        AddHandler pageSnapshot.Enter, Sub() ConnectionsTimer.Start()

        ' Logs: deny a hash, the detection counter
        CMDenyAllow.Items.AddRange({DenyFileHashToolStripMenuItem, DenyProcessHashToolStripMenuItem})
        AddHandler dgUserLog.MouseDown, AddressOf Log_DataGridView_MouseDown
        AddHandler dgUserLog.MouseWheel, AddressOf Logs_scroll
        AddHandler DenyFileHashToolStripMenuItem.Click, AddressOf DenyFileHashToolStripMenuItem_Click
        AddHandler DenyProcessHashToolStripMenuItem.Click, AddressOf DenyProcessHashToolStripMenuItem_Click
        AddHandler Button_Reset.Click, AddressOf ResetDetectionCounter_Click

        ' Command-line filters
        cmsCommandlineEntry.Items.Add(RemoveCommandlineToolStripMenuItem)
        cmsCommandlineSelection.Items.Add(RemoveAllCommandlinesToolStripMenuItem)
        AddHandler dgvCommandline.MouseDown, AddressOf Commandline_cellmouseclick
        AddHandler RemoveCommandlineToolStripMenuItem.Click, AddressOf Commandline_removeentry
        AddHandler RemoveAllCommandlinesToolStripMenuItem.Click, AddressOf Commandline_removeallentries

        ' Quarantine: restore, delete, remove the record, clear all
        ContextMenuStrip2.Items.AddRange({RestoreToolStripMenuItem, DeleteToolStripMenuItem, DeleteRecordToolStripMenuItem})
        ContextMenuStrip1.Items.Add(ClearQuarantineToolStripMenuItem)
        AddHandler dgvQuarantinedFiles.MouseDown, AddressOf QuarantineGrid_MouseDown
        AddHandler dgvQuarantinedFiles.MouseWheel, AddressOf pnlQuarantine_MouseWheel
        AddHandler RestoreToolStripMenuItem.Click, AddressOf Quarantine_moveitemtooriginal
        AddHandler DeleteToolStripMenuItem.Click, AddressOf Quarantine_removeitem
        AddHandler DeleteRecordToolStripMenuItem.Click, AddressOf Quarantine_removeitemfromONLYrecord
        AddHandler ClearQuarantineToolStripMenuItem.Click, AddressOf Quarantine_removeallitems
        AddHandler btnClearList.Click, AddressOf btnClearList_Click

        ' Registration
        AddHandler RegistrationBox.TextChanged, AddressOf RegistrationBoxChangedMethod
        AddHandler RegisterButton.Click, AddressOf RegistrationMethod
        AddHandler UnregisterButton.Click, AddressOf regClearMethod
        AddHandler HomepageLink.Click, AddressOf HomepageMethod

        ' Options: save, reset, update, backup and restore, exclusions, pickers
        AddHandler btnSave.Click, Sub() SaveSettings()
        AddHandler btnResetConfig.Click, AddressOf btnResetConfig_Click
        AddHandler btnClearScanHistory.Click, AddressOf btnClearScanHistory_Click
        AddHandler btnFullReset.Click, Sub() FullReset()
        AddHandler btnCheckUpdates.Click, AddressOf CheckForUpdates_Click
        AddHandler btnBackupSettings.Click, AddressOf BackupSettings_Click
        AddHandler btnBackupVSProtectedFiles.Click, AddressOf BackupVSProtectedFiles_Click
        AddHandler btnRestoreSettings.Click, AddressOf btnRestoreSettings_Click
        AddHandler btnRestoreVSProtectedFiles.Click, AddressOf btnRestoreVSProtectedFiles_Click
        AddHandler btnSaveExclusions.Click, AddressOf SaveExclusions_Click
        AddHandler btnDefaultExclusions.Click, AddressOf DefaultSettingUsingTextbox
        AddHandler WatchFolderPathTextBox.MouseDoubleClick, AddressOf WatchFoldersMethod
        AddHandler ExcludeFilePathTextBox.MouseDoubleClick, AddressOf ExcludeFileMethod
        AddHandler ExcludeProcessPathTextBox.MouseDoubleClick, AddressOf ExcludeProcessMethod
        AddHandler SelectedFileTextBox.MouseDoubleClick, AddressOf SelectFileMethod
        AddHandler SelectedProcessTextBox.MouseDoubleClick, AddressOf SelectProcessMethod
        AddHandler PathBox1.DoubleClick, AddressOf BrowsePath1_Click
        AddHandler PathBox2.DoubleClick, AddressOf BrowsePath2_Click
        AddHandler PathBox3.DoubleClick, AddressOf BrowsePath3_Click
        AddHandler PathBox4.DoubleClick, AddressOf BrowsePath4_Click
        AddHandler PathBox5.DoubleClick, AddressOf BrowsePath5_Click
        AddHandler PathBox6.DoubleClick, AddressOf BrowsePath6_Click
        AddHandler PathBox7.DoubleClick, AddressOf BrowsePath7_Click
        AddHandler PathBox1.Leave, AddressOf ValidatePath1_Click
        AddHandler PathBox2.Leave, AddressOf ValidatePath2_Click
        AddHandler PathBox3.Leave, AddressOf ValidatePath3_Click
        AddHandler PathBox4.Leave, AddressOf ValidatePath4_Click
        AddHandler PathBox5.Leave, AddressOf ValidatePath5_Click
        AddHandler PathBox6.Leave, AddressOf ValidatePath6_Click
        AddHandler PathBox7.Leave, AddressOf ValidatePath7_Click
        AddHandler PathBox8.Leave, AddressOf ValidatePath8_Click
        AddHandler PathBox9.Leave, AddressOf ValidatePath9_Click
        AddHandler PathBox10.Leave, AddressOf ValidatePath10_Click
        AddHandler rcbScan.CheckedChanged, AddressOf rcbScan_CheckedChanged
        AddHandler rcbLog.CheckedChanged, AddressOf rcbLog_CheckedChanged
        AddHandler rcbIncludeEMAILS.CheckedChanged, AddressOf rcbIncludeEMAILS_CheckedChanged
        AddHandler rcbIncludeRunningProcesses.CheckedChanged, AddressOf rcbIncludeRunningProcesses_CheckedChanged
        AddHandler rcbCheckBrasaVikScan.CheckedChanged, AddressOf rcbCheckBrasaVikScan_CheckedChanged
        AddHandler rcbCheckVirusTotalScan.CheckedChanged, AddressOf rcbCheckVirusTotalScan_CheckedChanged
        AddHandler rcbScanforNewFiles.CheckedChanged, AddressOf rcbScanforNewFiles_CheckedChanged
        AddHandler rcbScanforChangedFiles.CheckedChanged, AddressOf rcbScanforChangedFiles_CheckedChanged
        AddHandler rcbScanforAutoStartEntries.CheckedChanged, AddressOf rcbScanforAutoStartEntries_CheckedChanged
        AddHandler rcbExcludeMicrosoftSigendAutoStartEntries.CheckedChanged, AddressOf rcbExcludeMicrosoftSigendAutoStartEntries_CheckedChanged
        AddHandler rcbStartBrasaVikWithWindows.CheckedChanged, AddressOf rcbStartBrasaVikWithWindows_CheckedChanged
        AddHandler rcbVerifyWithVirusTotal.CheckedChanged, AddressOf rcbVerifyWithVirusTotal_CheckedChanged
        AddHandler rcbDisableBrasaVik.CheckedChanged, AddressOf rcbDisableBrasaVik_CheckedChanged

        ' Appearance
        sldMiniPromptOpacity.Maximum = 100 : sldMiniPromptOpacity.Minimum = 10 : sldMiniPromptOpacity.Value = 100
        AddHandler btnChangeColour.MouseUp, AddressOf SelectColours
        AddHandler btnChangeColour2.MouseUp, AddressOf SetBackColor
        AddHandler btnPanels.MouseUp, AddressOf btnPanels_MouseUp
        AddHandler btnResetLayout.Click, AddressOf ResetLayoutToDefaults
        AddHandler btnChangeBackground.Click, AddressOf btnChangeBackground_Click
        AddHandler llblHowToColor.Click, AddressOf llblHowToColor_Click
        AddHandler sldMiniPromptOpacity.Scroll, AddressOf sldMiniPromptOpacity_Scroll
        AddHandler btnBrasaVikDirectory.Click, AddressOf btnBrasaVikDirectory_Click
        AddHandler btnColorScheme.Click, AddressOf btnColorScheme_Click
        AddHandler btnMiniPromptImageDirectory.Click, AddressOf btnMiniPromptImageDirectory_Click

        ' A page's data is read when the page is shown
        AddHandler tabs.SelectedIndexChanged, Sub() LoadSelectedPage()
        AddHandler Me.Shown, Sub() LoadSelectedPage()
    End Sub

    Private Sub AddPage(page As TabPage, caption As String, holder As Panel, fill As Control, ParamArray items As Control())
        page.Text = caption
        If fill IsNot Nothing Then fill.Dock = DockStyle.Fill
        If holder IsNot Nothing Then holder.Controls.Add(fill) : holder.Dock = DockStyle.Fill : fill = holder
        If fill IsNot Nothing Then page.Controls.Add(fill)
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange(items)
        page.Controls.Add(bar)
        tabs.TabPages.Add(page)
    End Sub

    Private Sub LoadSelectedPage()
        If tabs.SelectedTab Is pageSnapshot Then Panel7LoadData()
        If tabs.SelectedTab Is pageLogs Then Panel8LoadData()
        If tabs.SelectedTab Is pageCommandLines Then Panel9LoadData()
        If tabs.SelectedTab Is pageQuarantine Then RefreshList()
    End Sub

    ' The page numbers of the other versions (Globals.SettingsTab; 12 is the registration)
    Private ReadOnly RestorePage1 As Action = Sub() tabs.SelectedTab = pageOptions
    Private ReadOnly RestorePage2 As Action = Sub() tabs.SelectedTab = pageOptions
    Private ReadOnly RestorePage3 As Action = Sub() tabs.SelectedTab = pageAppearance
    Private ReadOnly RestorePage4 As Action = Sub() tabs.SelectedTab = pageOptions
    Private ReadOnly RestorePage5 As Action = Sub() tabs.SelectedTab = pageOptions
    Private ReadOnly RestorePage6 As Action = Sub() tabs.SelectedTab = pageOptions
    Private ReadOnly RestorePage7 As Action = Sub() tabs.SelectedTab = pageSnapshot
    Private ReadOnly RestorePage8 As Action = Sub() tabs.SelectedTab = pageLogs
    Private ReadOnly RestorePage9 As Action = Sub() tabs.SelectedTab = pageCommandLines
    Private ReadOnly RestorePage10 As Action = Sub() tabs.SelectedTab = pageQuarantine
    Private ReadOnly RestorePage11 As Action = Sub() tabs.SelectedTab = pageLogs
    Private ReadOnly RestorePage12 As Action = Sub() tabs.SelectedTab = pageRegistration
    Private ReadOnly RestorePage13 As Action = Sub() tabs.SelectedTab = pageAppearance

    Private ReadOnly GetSnapshots As Action = Sub() Panel7LoadData()
    Private ReadOnly populateUserLog As Action = Sub() Panel8LoadData()
    Private ReadOnly populateIgnoreList As Action = Sub() Panel9LoadData()
    Private ReadOnly LoadAttackPanel As Action = Sub() Panel7LoadData()
    Private ReadOnly LoadUpdatePanel As Action = Sub() Panel8LoadData()
    Private ReadOnly LoadFeedbackPanel As Action = Sub() Panel8LoadData()

    ''' <summary>
    ''' Fills the quarantine grid with the current user's quarantined files. The quarantine storage's SQL is hidden:
    ''' where its read fails, the failure is logged as the page's other handlers log theirs.
    ''' </summary>
    Private Sub RefreshList()
        Try
            dgvQuarantinedFiles.Rows.Clear()
            For Each item As UserLogItem In _Main.quarantineStorage.GetQuarantineLog(CurrentUserSid())
                dgvQuarantinedFiles.Rows.Add(item.DateTime, item.Process, item.Path, item.Hash)
            Next
            dgvQuarantinedFiles.ClearSelection()
        Catch ex As Exception
            DeveloperLog.LogError("Quarantine list failed: " & ex.Message & "@" & ex.StackTrace)
        End Try
    End Sub

    Private Sub ResetTabColors()
        For Each lb As Label In {lbMain, lbKeys, lbTranslation, lbScanningExcludes, lbNotifications, lbFirewall, lbSnapshot, lbUserLog, lbCommandLines}
            lb.ForeColor = ForeColor
            lb.BackColor = BackColor
        Next
    End Sub

    Private Sub HideAllPanels()
        For Each pn As Panel In {pnMain, pnKeys, pnTranslation, pnScanningExcludes, pnNotifications, pnFirewall, pnSnapshot, pnUserLog, pnCommandLines}
            pn.Visible = False
        Next
    End Sub

    Private ReadOnly ShowNavPanel As Action = Sub() pnl_Nav.Visible = True
    Private ReadOnly ResetDragDrop As Action = Sub() dragging = False
    Private ReadOnly SaveListedItem As Action = Sub() Globals.WhiteListChange = True
    Private ReadOnly CreateBackupDirectory As Action = Sub() Directory.CreateDirectory(VariablesSD.BrasaVikDirectory)
    Private ReadOnly RefreshSettingsView As Action = Sub() Refresh()
    Private ReadOnly RefreshScanOptions As Action = Sub() Refresh()
    Private ReadOnly RefreshOptionStates As Action = Sub() Refresh()
    Private ReadOnly UndoSettingChanges As Action = Sub() LoadSettings()

    ''' <summary>
    ''' The options that SaveSettings stored in VSSettings, read back into the option controls of the same names.
    ''' </summary>
    Private Sub LoadOptions()
        SharedLogic.LoadSettings()
        For Each f In GetType(SharedLogic).GetFields()
            Dim control = GetType(Settings).GetField(f.Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)?.GetValue(Me)
            If TypeOf control Is CheckBox Then CType(control, CheckBox).Checked = f.GetValue(Nothing)
            If TypeOf control Is TextBox Then CType(control, TextBox).Text = f.GetValue(Nothing)
            If TypeOf control Is NumericUpDown AndAlso f.Name <> NameOf(SharedLogic.LimitSandBoxingConnectionAllocation) Then CType(control, NumericUpDown).Value = f.GetValue(Nothing)
        Next
    End Sub

    Private Sub RestoreDefaults()
        BackColor = ColorTranslator.FromHtml(Globals.BackColor)
        ForeColor = ColorTranslator.FromHtml(Globals.ForeColor)
    End Sub

    Private Sub UI_LoadThemeImagesInBackground()
        PicSpotlight.BackgroundImage = My.Resources.icoFrmSettings
        PicStartup.BackgroundImage = My.Resources.icoFrmStartup
        ' The window, loaded at opacity 0, is shown now that its images are in
        Opacity = 1
    End Sub

    ' Each scan option of Settings.Options is kept in VSSettings under its box's name
    Private ReadOnly UpdateScan As Action = Sub() VSSettings.BooleanItem(NameOf(rcbScan)) = rcbScan.Checked
    Private ReadOnly UpdateLog As Action = Sub() VSSettings.BooleanItem(NameOf(rcbLog)) = rcbLog.Checked
    Private ReadOnly UpdateIncludeEMAILS As Action = Sub() VSSettings.BooleanItem(NameOf(rcbIncludeEMAILS)) = rcbIncludeEMAILS.Checked
    Private ReadOnly UpdateIncludeRunningProcesses As Action = Sub() VSSettings.BooleanItem(NameOf(rcbIncludeRunningProcesses)) = rcbIncludeRunningProcesses.Checked
    Private ReadOnly UpdateCheckBrasaVikScan As Action = Sub() VSSettings.BooleanItem(NameOf(rcbCheckBrasaVikScan)) = rcbCheckBrasaVikScan.Checked
    Private ReadOnly UpdateCheckVirusTotalScan As Action = Sub() VSSettings.BooleanItem(NameOf(rcbCheckVirusTotalScan)) = rcbCheckVirusTotalScan.Checked
    Private ReadOnly UpdateScanforNewFiles As Action = Sub() VSSettings.BooleanItem(NameOf(rcbScanforNewFiles)) = rcbScanforNewFiles.Checked
    Private ReadOnly UpdateScanforChangedFiles As Action = Sub() VSSettings.BooleanItem(NameOf(rcbScanforChangedFiles)) = rcbScanforChangedFiles.Checked
    Private ReadOnly UpdateScanforAutoStartEntries As Action = Sub() VSSettings.BooleanItem(NameOf(rcbScanforAutoStartEntries)) = rcbScanforAutoStartEntries.Checked
    Private ReadOnly UpdateExcludeMicrosoftSigendAutoStartEntries As Action = Sub() VSSettings.BooleanItem(NameOf(rcbExcludeMicrosoftSigendAutoStartEntries)) = rcbExcludeMicrosoftSigendAutoStartEntries.Checked
    Private ReadOnly UpdateVerifyWithVirusTotal As Action = Sub() VSSettings.BooleanItem(NameOf(rcbVerifyWithVirusTotal)) = rcbVerifyWithVirusTotal.Checked
    Private ReadOnly UpdateDisableBrasaVik As Action = Sub() VSSettings.BooleanItem(NameOf(rcbDisableBrasaVik)) = rcbDisableBrasaVik.Checked
    Private ReadOnly UpdateStartBrasaVikWithWindows As Action = Sub() _Main.BrasaVikService.AutoStartWithWindows(rcbStartBrasaVikWithWindows.Checked)

    ''' <summary>
    ''' Writes a value under the program's key of the current user (Settings.Grids's detection counter).
    ''' </summary>
    Private Sub RegW(name As String, value As Object)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName).SetValue(name, value)
    End Sub

    Private Function AppLocation() As String
        Return AppPaths.GetRootFolder()
    End Function

    ' What other parts of the program read from the settings

    ''' <summary>
    ''' The prefix that registry paths use for the system drive (Main.Snapshot), lower case.
    ''' </summary>
    Public Const SystemRootPath As String = "%systemdrive%\"

    Public Shared IsExperimental, TrustedPromptEnabled, SimpleMode, IsZerodayTag As Boolean
    Public Shared Timeout As Integer = 30
    Public Shared LastPromptResult As Integer

    Public Shared ReadOnly Property OSVersion As String
        Get
            Return Variables.OSVersion
        End Get
    End Property

    Public Shared ReadOnly Property DpiScale As Single
        Get
            Return DPI_SCALE
        End Get
    End Property

    Public Shared ReadOnly Property UserHasAdminRights As Boolean
        Get
            Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
        End Get
    End Property

    ''' <summary>
    ''' The SID the user log is kept under. Mono has no SID for a user (it throws NotImplementedException): there the
    ''' user's name stands for it.
    ''' </summary>
    Public Shared Function CurrentUserSid() As String
        Try
            Return WindowsIdentity.GetCurrent().User.ToString()
        Catch ex As NotImplementedException
            Return WindowsIdentity.GetCurrent().Name
        End Try
    End Function

    Private Shared Function RunningMain() As Main
        Return MainModule.Default.GetMain()
    End Function

    Public Shared Sub AddToSnapshot(item As ProcessItem)
        RunningMain().snapshotStorage.AddProcess(item)
    End Sub

    ''' <summary>
    ''' Sends the local snapshot to the server's master list, in the list's form: path|hash, comma separated.
    ''' </summary>
    Public Shared Sub SyncGlobalSnapshot()
        HttpHelper.PostSnapshot(String.Join(",", RunningMain().snapshotStorage.GetAllProcess().Select(Function(p) p.ProcessPath & "|" & p.ProcessHash)))
    End Sub

End Class
