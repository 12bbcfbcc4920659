Imports System.IO

''' <summary>
''' The prompt options UserPrompt.vb names Config.*: the settings window's shared options where it has them.
''' </summary>
Public NotInheritable Class Config
    Public Shared PromptAllows, VerboseMode, AutoAllow, ScanRiskyLocations As Boolean

    Public Shared ReadOnly Property CountdownSeconds As Integer
        Get
            Return Settings.Timeout
        End Get
    End Property

    Public Shared ReadOnly Property CountdownEnabled As Boolean
        Get
            Return AppState.PromptTimerEnabled
        End Get
    End Property

    Public Shared ReadOnly Property DpiScale As Single
        Get
            Return Settings.DpiScale
        End Get
    End Property
End Class

''' <summary>
''' User log and folders the prompt uses.
''' </summary>
Public NotInheritable Class Engine
    Public Shared ReadOnly DownloadsPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "downloads").ToLower
    Public Shared ReadOnly TempPath As String = Path.GetTempPath().ToLower

    Public Shared Sub AddUserLogItem(item As UserLogItem)
        MainModule.Default.GetMain.UserLogs.AddUserLog(item)
    End Sub

    Public Shared Function IsUnrecognized(item As ProcessItem) As Boolean
        Return Not NameManager.GetWhitelist().Contains(item)
    End Function
End Class

Public NotInheritable Class ProcessHelper
    Public Shared Function IsScript(item As ProcessItem) As Boolean
        Return item.IsWScript OrElse item.IsCScript OrElse item.IsCmd OrElse item.IsPowerShell
    End Function

    Public Shared Function IsInstaller(item As ProcessItem) As Boolean
        Return UserPrompt.IsInstallerFile(item.ProcessPath)
    End Function
End Class

Public NotInheritable Class AppImages
    Public Shared ReadOnly Property PromptIcon As Image
        Get
            Return My.Resources.prompt_bg
        End Get
    End Property
End Class

''' <summary>
''' Hidden texts of the prompt: they decode nothing. _5 is also the VirusTotal key and a Replace pattern, so it is its own name.
''' </summary>
Public NotInheritable Class localstrings
    Public Const _0 = "", _1 = "", _2 = "", _3 = "", _4 = "", _5 = "_5", _6 = "", _7 = "", _8 = ""
End Class

Public NotInheritable Class TextResources
    Public Shared Function GetText(text As String, index As Integer) As String
        Return text
    End Function

    ' Settings.Window's texts: shown texts, hidden
    Public Const Message2 As String = "", Message3 As String = "", Message4 As String = "", Message6 As String = "", Message13 As String = "", Menu8 As String = ""
End Class

''' <summary>
''' Credentials of the snapshot server (HttpHelper): none are set, so HttpHelper sends nothing.
''' </summary>
Public NotInheritable Class LocalSettings
    Public Shared subscriberID As String = ""
    Public Shared subscriberKey As String = ""
    Public Shared machinename As String = ""
    Public Shared method_syncmasterlist As Boolean
End Class

''' <summary>
''' The prompt's globals (UserPrompt.Actions). The Trusted* paths are not known: each is its own name, so none matches a path.
''' </summary>
Public Module PromptGlobals
    Public Const TrustedVMwareTools = "TrustedVMwareTools", TrustedSysErrorLog = "TrustedSysErrorLog", TrustedSysInstall = "TrustedSysInstall",
        TrustedAutoIt3Install = "TrustedAutoIt3Install", TrustedDotNet = "TrustedDotNet", TrustedHDAudio = "TrustedHDAudio",
        TrustedDriverStore = "TrustedDriverStore", TrustedHpPrint = "TrustedHpPrint", TrustedOutlookInstall = "TrustedOutlookInstall",
        TrustedAutoDesk = "TrustedAutoDesk", TrustedIntel = "TrustedIntel", TrustedVMwareToolsInstall = "TrustedVMwareToolsInstall",
        TrustedsfconfigInstall = "TrustedsfconfigInstall", TrustedProgramFilesBackup = "TrustedProgramFilesBackup",
        TrustedVMwareWinNat = "TrustedVMwareWinNat", TrustedVMwareAuthD = "TrustedVMwareAuthD", TrustedVMwareHGFS = "TrustedVMwareHGFS",
        TrustedVMwareCF = "TrustedVMwareCF", TrustedVMwareToolsD = "TrustedVMwareToolsD", TrustedVMDriverX = "TrustedVMDriverX",
        TrustedVMwareDHCP = "TrustedVMwareDHCP", TrustedhpWia = "TrustedhpWia", TrustedVMwarePlugin = "TrustedVMwarePlugin",
        TrustedVMwareUSBArb = "TrustedVMwareUSBArb"
    Public Const TabCharacter = vbTab, ScanReason_BlockOnce = "", lang_IOCsFound = ""
    Public ExclusionItems As New List(Of String)
    Public BlockedItems As New List(Of UserLogItem)
    Public PendingExclusionItem, LUA_ProcessHash, LastQuarantinedFile As String
    Public UserNotifyOfLowIntegrityLaunch, PromptNonModal, IsTrustedModeON, TrustedModeDisabledByUser As Boolean
    Public SelectedUserLogItemIndex As Integer = -1

    Public Sub DoAddUserLogItem(item As UserLogItem)
        Engine.AddUserLogItem(item)
    End Sub

    Public Sub DoAddBlockedItem(item As UserLogItem)
        BlockedItems.Add(item)
    End Sub

    Public Sub ThreadSafeAddToDictionary(item As ProcessItem)
        NameManager.AddToWhitelist(item)
    End Sub

    Public Sub ThreadSafeAddToInclusionList(commandLine As String)
        NameManager.AddCommandLine(commandLine)
    End Sub

    Public Function GetQuarantineFolder() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Quarantine")
    End Function
End Module

Namespace Global.VoodooBase64
    ''' <summary>
    ''' Hidden texts of HttpHelper: they decode nothing.
    ''' </summary>
    Public NotInheritable Class Base64
        Public Shared Function Decode(text As String) As String
            Return text
        End Function
    End Class
End Namespace
