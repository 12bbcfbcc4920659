Imports System.IO
Imports System.Security.Principal

' The shared state that the versions of the settings window name differently. Each name is joined to the storage
' or object that does its work; what no other part does is written here. Hidden-text holders decode nothing.

''' <summary>
''' Page and startup state of the settings window (Settings.Window).
''' </summary>
Public NotInheritable Class AppSettings
    Public Shared StartupComplete As Boolean
    Public Shared AllowDirectoryMonitoring As Boolean
    Public Shared AllowAnimation As Boolean
    Public Shared MinimizeToTray As Boolean

    ''' <summary>
    ''' The page the window opens on: Main sets it as Globals.SettingsTab.
    ''' </summary>
    Public Shared Property _ActivePage As Integer
        Get
            Return Globals.SettingsTab
        End Get
        Set(value As Integer)
            Globals.SettingsTab = value
        End Set
    End Property

    Public Shared Property SerialNumberCode As String
        Get
            Return Globals.LicenseKey
        End Get
        Set(value As String)
            Globals.LicenseKey = value
        End Set
    End Property

    Public Shared Property SerialNumberStatus As String
        Get
            Return Globals.LicenseStatus
        End Get
        Set(value As String)
            Globals.LicenseStatus = value
        End Set
    End Property
End Class

''' <summary>
''' Registration, network whitelist and prompt state (Settings.Pages, Settings.Registration, UserPrompt.Results).
''' </summary>
Public NotInheritable Class AppState
    Public Shared BuiltInNetWhitelist01, BuiltInNetWhitelist02, BuiltInNetWhitelist03, BuiltInNetWhitelist04, BuiltInNetWhitelist05, BuiltInNetWhitelist06,
        BuiltInNetWhitelist07, BuiltInNetWhitelist08, BuiltInNetWhitelist09, BuiltInNetWhitelist10, BuiltInNetWhitelist11, BuiltInNetWhitelist12 As String
    Public Shared ExtraNetWhitelist01, ExtraNetWhitelist02, ExtraNetWhitelist03, ExtraNetWhitelist04, ExtraNetWhitelist05, ExtraNetWhitelist06, ExtraNetWhitelist07,
        ExtraNetWhitelist08, ExtraNetWhitelist09, ExtraNetWhitelist10, ExtraNetWhitelist11, ExtraNetWhitelist12, ExtraNetWhitelist13, ExtraNetWhitelist14 As String
    Public Shared CustomWhitelistScr, CustomWhitelistSys, CustomWhitelistNet, CustomWhitelistSp, CustomWhitelistApt, CustomWhitelistWebCl, CustomWhitelistWebS, CustomWhitelistWebP As String
    Public Shared NetworkProcesses As New List(Of String)
    Public Shared CompactView As Boolean
    Public Shared CurrentPage As Integer
    Public Shared DisabledButtonColor, NavActiveBackColor, NavActiveForeColor, UserLevel As String
    Public Shared Exclusions As String = VSSettings.StringItem("Exclusions")
    Public Shared Watcherlist As String = VSSettings.StringItem("Watcherlist")
    Public Shared RegInfo As String = VSSettings.StringItem("RegInfo")
    Public Shared RegKey As String = VSSettings.StringItem("RegKey")
    Public Shared RegistrationActive, SyncLicense As Boolean
    Public Shared RegistrationName, RegistrationEmail As String
    Public Shared RegistrationDate As Date
    Public Shared SavedMode As Integer = -1
    Public Shared NextPromptLeft, DefaultTimeout As Integer
    Public Shared PromptTimerEnabled, ScanOffline As Boolean

    Public Shared ReadOnly Property IsAdministrator As Boolean
        Get
            Return Settings.UserHasAdminRights
        End Get
    End Property

    Public Shared ReadOnly Property DpiScale As Single
        Get
            Return Settings.DpiScale
        End Get
    End Property

    Public Shared ReadOnly Property PromptTimeout As Integer
        Get
            Return Settings.Timeout
        End Get
    End Property

    Public Shared ReadOnly Property MainFormTop As Integer
        Get
            Return My.Forms.Main.Top
        End Get
    End Property

    Public Shared ReadOnly Property MainFormLeft As Integer
        Get
            Return My.Forms.Main.Left
        End Get
    End Property

    ''' <summary>
    ''' The registration that Utilities confirmed becomes the program's licence data.
    ''' </summary>
    Public Shared Sub SaveLicenseState()
        Globals.LicenseName = RegistrationName
        Globals.LicenseKey = RegKey
    End Sub
End Class

''' <summary>
''' Folders of the program (Settings.Pages, Settings.Registration, Settings.Options): its own folder.
''' </summary>
Public NotInheritable Class AppPaths
    Public Shared Function DataFolder() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
    End Function

    Public Shared Function GetRootFolder() As String
        Return DataFolder()
    End Function

    Public Shared Function GetDataFolder() As String
        Return DataFolder()
    End Function
End Class

Public NotInheritable Class VariablesSD
    Public Shared ReadOnly Property BrasaVikDirectory As String
        Get
            Return AppPaths.DataFolder()
        End Get
    End Property

    Public Shared Sub AppRestart()
        Application.Restart()
    End Sub
End Class

''' <summary>
''' Protection state that a reset clears (Settings.Paths).
''' </summary>
Public NotInheritable Class ShieldState
    Public Shared Barrel As Object
    Public Shared IgnoredItems As New List(Of ProcessItem)
    Public Shared IsReset As Boolean
End Class

''' <summary>
''' The user log and the snapshot of the running Main form (Settings.Paths, Settings.Pages).
''' </summary>
Public NotInheritable Class UserDatabase
    Public Const NULL_STR As String = ""

    Public Shared Function GetUserLogs(sid As String) As IList(Of UserLogItem)
        Return My.Forms.Main.UserLogs.GetUserLog(sid)
    End Function

    Public Shared Sub ClearUserLogs(sid As String)
        My.Forms.Main.UserLogs.ClearUserLog(sid)
    End Sub

    Public Shared Sub Clear()
        My.Forms.Main.snapshotStorage.ClearAll()
    End Sub

    Public Shared Sub ClearSettings()
        VSSettings.Reset()
    End Sub
End Class

Public NotInheritable Class UserLog
    Public Shared Function GetEntries(sid As String) As IList(Of UserLogItem)
        Return UserDatabase.GetUserLogs(sid)
    End Function
End Class

''' <summary>
''' Snapshot changes of Settings.Colours and Settings.Grids: the snapshot is Main's snapshot storage; a denied hash is
''' kept as a denied entry of the user log.
''' </summary>
Public NotInheritable Class CommonDb
    Public Shared Sub RemoveSnapshots(item As ProcessItem)
        My.Forms.Main.snapshotStorage.RemoveProcess(item)
    End Sub

    Public Shared Sub DeleteSnapshots(sid As String)
        My.Forms.Main.snapshotStorage.ClearAll()
    End Sub

    Public Shared Sub InsertCaught(item As ProcessItem)
        My.Forms.Main.UserLogs.AddUserLog(New UserLogItem(DateTime.Now, Settings.CurrentUserSid(), My.Strings.Denied, item.ProcessName, item.ProcessPath, item.ProcessHash))
    End Sub
End Class

Public NotInheritable Class ProcessRegistry
    Public Shared Sub RemoveProcess(item As ProcessItem)
        Globals.WhiteListChange = True
    End Sub
End Class

Public NotInheritable Class DatabaseManager
    Public Shared Sub BeginTransaction()
    End Sub
End Class

''' <summary>
''' Colours of the window's buttons and panels (Settings.Theme), as HTML colour texts.
''' </summary>
Public NotInheritable Class UIColors
    Public Shared FormPanelBackground, FormPanelSecondaryAccentText, FormButtonBackground, FormButtonText, FormButtonSelectedBackground,
        FormButtonHoverBackground, FormActionButtonBackground, FormActionButtonText As String
End Class

''' <summary>
''' Process names that Settings.VerifyButtons looks for: hidden names, so each is its own identifier.
''' </summary>
Public NotInheritable Class ProcessNames
    Public Const Firefox = "Firefox", Outlook = "Outlook", Thunderbird = "Thunderbird", InternetExplorer = "InternetExplorer", Superfish = "Superfish",
        MediaPlayer = "MediaPlayer", Vlc = "Vlc", FlashPlayer = "FlashPlayer", GomPlayer = "GomPlayer", AcrobatReader = "AcrobatReader",
        FoxitReader = "FoxitReader", SumatraPdf = "SumatraPdf", WpsWriter = "WpsWriter", MsOffice = "MsOffice", LibreOfficeWriter = "LibreOfficeWriter",
        WinRar = "WinRar", SevenZip = "SevenZip", BrasaVik = "BrasaVik", BrasaVikAssistant = "BrasaVikAssistant", BrasaVikSolo = "BrasaVikSolo",
        Svchost = "Svchost", SvchostAlternate = "SvchostAlternate", WinWord = "WinWord", PowerPoint = "PowerPoint", Excel = "Excel", MsAccess = "MsAccess",
        OneNote = "OneNote", OutlookEx = "OutlookEx", OneDrive = "OneDrive", Shockwave = "Shockwave", RealPlayer = "RealPlayer", Apple = "Apple",
        VbsFile = "VbsFile", Hwp = "Hwp"
End Class

''' <summary>
''' The options of the settings window (SettingsForm_Designer.SaveSettings), kept in VSSettings under their names.
''' </summary>
Public NotInheritable Class SharedLogic
    Public Shared NotifyTrayIcons, EnableProcessControl, EnableDeviceControl, EnableNetworkControl, EnableFileWriteBlocking, EnableRunKeyBlocking,
        EnableSandBoxing, EnableSandBoxingNotification, EnableBypassSandBoxing, EnableCheckDropFileAllocation, EnableSandBoxingConnectionHistory,
        EnableSandBoxingLimitConnectionAllocation, EnableSandBoxingRegistryControl, EnableSandBoxingDefaultRegistryValues, EnableSandBoxingsBlockNetworkControl,
        EnableSandBoxingCloudScanning, EnableSandBoxingFileSystemControl, EnableSandBoxingHideBrowser, EnableSandBoxingPrivacyModeBrowser, EnableStartInTray,
        EnableSandBoxingShowAllProcesses, EnableAutomatedThreadManagement, EnableScrapeMemory, AutoPosition, UseDefaultIconPosition, ShowHideHudControl,
        LoadLastAppAtStart, EnableDebug, AcceptSessionsForYourHelp, VerboseDebugPerApplication, AlwaysRemoveAdWare, NetworkEnabledAtStartup,
        DisableNetworkingAfterHoldDown, DisableNetworkingAfterHoldDownAllowAlerts, EnableNetworkingAfterDisabling, EnableReportingPerApplication,
        EnableReportingPerDevice, EnableReportingPerCategory, EnableReportingWeekly, EnableActivityControl, EnableServiceControl, EnableWMICControl,
        EnableShadowProcessControl, EnableAPIHASHMonitoring, EnableDropFileControl, EnableRunOnceKeyBlocking, EnableRunServicesKeyBlocking,
        EnableRunServicesOnceKeyBlocking, EnableRunOnceExKeyBlocking, EnableBrowserExtensionKeyBlocking, EnableImageFileExecutionOptionKeyBlocking,
        EnableTerminateOnUnknownDropFiles, EnableRestrictMACAddressChanges, EnableDisableUACAltering, EnableDisableTaskManager, EnableDisableRegistryEditor,
        EnableDisableGPEdit, EnableWithWindows As Boolean
    Public Shared ScanTime, TimeOutActivity, LimitFileWriteAllocations, LimitRegistryWriteAllocations, LimitRunKeyWriteAllocations,
        LimitSandBoxingConnectionAllocation, LimitSourceImageAllocation, LimitSandboxingFileWriteAllocation, PEFilesAllowedRegistryPerInterval As Integer
    Public Shared HudOpacityLevel, ReportingWeekly As Double
    Public Shared AdministrationLockDownPassword, AdministrationLockSettingsPassword, AdministrationLockAllowedDevicesPassword,
        AdministrationLockAllowedApplicationsPassword, AdministrationLockAllowedNetworkClientsPassword, AdministrationLockAllowedNetworkProtocolsPassword,
        AdministrationLockAllowedNetworkPortsPassword, AdministrationLockAdvancedSandBoxingControlPassword, CheckLastHash, CheckGoogleHash, CheckAvgHash,
        CheckAviraHash, CheckAvastHash, CheckYANDEXHash, CheckFSecureHash, CheckKasperskyHash, CheckESETHash, CheckDrWebHash, CheckAVGCloudHash,
        ExcludedApplicationSources, FileBasedBlockedTCPConnectionsExcluded, AddWindowsServicesExcluded, AddStartUpProgramsExcluded, AddWindowsNetworksExcluded,
        AddWSCFirewallExcluded, AddWindowsFirewallStaticTCPExcluded, AddKnownDependentServicesExcluded, ExcludedDirectoryToScan, PEDirectoryTime, WindowsAlerts,
        ValidApplicationDataBase, ValidApplicationFiles, ValidFontDirectory, ValidApplicationSources, ValidApplicationsDatabase2, ServiceDataBase,
        ProcessLockDirectory, ServiceLockDirectory, ScheduledTasksPoint, ExeAssociationPoint, RunServicesPoint, UserInitLogonPoint, ShellPoint, DllPoint,
        AppInitPoint, AppIdPoint, AutoAdminLogonPoint, NotifyDllPoint, WinLogonHandlerListPoint, EXEPath, DirPath, LSPPath, GroupWindowsProperlyKeys,
        GroupWindowsExceptionsRun, GroupServicesOnce, GroupServices, GroupWindowsProtectionKeys, GroupWindowsPolicies, GroupWindowsExceptionsRunOnce,
        GroupIFEORunKeys, GroupWinLogonRun, GroupWinLogonUserInit, GroupWinLogonShellKeys, GroupWinLogonNotifyHandlerKeys, FileReadBlockedWriteAllowed,
        WindowsProtectionExclusionDirectory, AlwaysAllowedTCPConnections, AllowAllTCPConnections, FileLockedKeys, RegistryLockedKeys, SandBoxingBlockedNewKeys,
        SandBoxingRegistryAllowedKeys, XLOCALSCAN, XSENSITIVESCAN, ProcessExclusionDirectory, NetworkExclusion, ServicesLockDirectory, ActiveConnectionsFireWall,
        LimitMacAddressChange, SourcesToScan, SourcesLockedDueToScans, ActiveExceptionsRun, ActiveCommandsRun, ShellSafePoint, DllSafePoint, AppInitSafePoint,
        AppIdSafePoint, ActiveRegistrySoftwareAllow, ActiveRegistrySoftwareBlock, ScheduledTasksSafePoint, DropPointKeys As String

    ''' <summary>
    ''' Writes every option to VSSettings under its own name.
    ''' </summary>
    Public Shared Sub SaveSettings()
        For Each f In GetType(SharedLogic).GetFields()
            VSSettings.StringItem(f.Name) = Convert.ToString(f.GetValue(Nothing), Globalization.CultureInfo.InvariantCulture)
        Next
    End Sub

    ''' <summary>
    ''' Reads back every option that VSSettings holds under its name.
    ''' </summary>
    Public Shared Sub LoadSettings()
        For Each f In GetType(SharedLogic).GetFields()
            Dim value = VSSettings.StringItem(f.Name)
            If value <> "" Then f.SetValue(Nothing, Convert.ChangeType(value, f.FieldType, Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub
End Class

''' <summary>
''' Licence synchronisation after a registration (Settings.Registration): the licence server is asked again.
''' </summary>
Public NotInheritable Class LicenseSync
    Public Shared Sub Run()
        Dim util As New Utilities
        AppState.RegistrationActive = util.IsRegistered(Globals.LicenseName, Globals.LicenseKey, Setting.LocalExpiryDate)
    End Sub
End Class

''' <summary>
''' Rescan after the window closed (Settings.Window): the running processes are taken into the snapshot again.
''' </summary>
Public NotInheritable Class ProcessScan
    Public Shared Sub GetProcesses()
        My.Forms.Main.TakeAdvancedSnapshot()
    End Sub
End Class

' Holders of hidden texts: they decode nothing.
Public NotInheritable Class StringVault
    Public Shared Function GetString(text As String, n As Integer) As String
        Return text
    End Function
End Class

Public NotInheritable Class EncodedStrings
    Public Shared Function Decode(text As String, n As Integer) As String
        Return text
    End Function
End Class

Public NotInheritable Class StringCipher
    Public Shared Function Decrypt(text As String, n As Integer) As String
        Return text
    End Function
End Class

Public NotInheritable Class Common
    Public Shared Function ReturnRandomString(text As String, n As Integer) As String
        Return text
    End Function
End Class

Public NotInheritable Class translation
    Public Const attack = "", updatetitle = "", feedbacktitle = "", appversion = "", chosen = "", asafeaction = "", asafe = "", updatetext = "",
        blocked_until = "", lbTitle_Panel9 = ""
End Class

Namespace My
    ''' <summary>
    ''' Texts of Settings.Grids: shown or compared texts are ""; the registry value name is its identifier.
    ''' </summary>
    Friend NotInheritable Class Strings
        Public Const Detected = "", Allowed = "", Denied = "", ProcessDenied = "", ProcessAllowed = "", FileDetected = "", FileHash = "",
            DoYouWantToDeleteAllSnapshots = "", DoYouWantToDeleteThisSnapshoot = "", DoyouWanttoRemoveProcess = "", DoYouReallyWantToAddThheFile = "",
            DoyouWanttoDenythefileagain = "", DoYouReallyWantToAddThheProcess = "", DoYouWantToResetToZero = "", HKCUSOFTSCounter = "HKCUSOFTSCounter"
    End Class
End Namespace
