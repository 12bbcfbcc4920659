''' <summary>
''' Licence, trial and appearance state of the program (Main.Shown, Settings).
''' </summary>
Public NotInheritable Class Globals

    ' Licence and trial
    Public Shared StartTime As DateTime
    Public Shared TrialEndDate As DateTime
    Public Shared FirstRun As Boolean
    Public Shared FirstRunQuery As Boolean
    Public Shared VerificationFailed As Boolean
    Public Shared IsLicensed As Boolean
    Public Shared LicenseStatus As String = ""
    Public Shared SubscriptionDays As Integer
    Public Shared PremiumPrompt As Boolean
    Public Shared POCRunOnce As Boolean
    Public Shared HideFeaturePanels As Boolean
    Public Shared AutoUpdate As Boolean
    Public Shared SettingsTab As Integer
    Public Shared MachineName As String
    Public Shared HardwareID As String

    ' Appearance
    Public Shared OpacityLevel As Integer = 100
    Public Shared NormalColor As String
    Public Shared ForeColor As String
    Public Shared HighColor As String
    Public Shared LowColor As String
    Public Shared BackColor As String
    Public Shared MapColor As String
    Public Shared BackgroundMode As String
    Public Shared PathtoOriginalImage As String
    Public Shared PathtoOriginalImageAfterColorChange As String

    Public Shared WhiteListChange As Boolean
    Public Shared ScanHistoryPassword As String = ""
    Public Shared strWinDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Windows).ToLower()

    ''' <summary>
    ''' The e-mail and code the user registered with (Utilities.Register keeps them)
    ''' </summary>
    Public Shared Property LicenseName As String
        Get
            Return Setting.LocalEmail
        End Get
        Set(value As String)
            Setting.LocalEmail = value
        End Set
    End Property

    Public Shared Property LicenseKey As String
        Get
            Return Setting.LocalRegCode
        End Get
        Set(value As String)
            Setting.LocalRegCode = value
        End Set
    End Property

    Public Shared ReadOnly Property TrialDaysLeft As Integer
        Get
            Return (TrialEndDate - DateTime.Now).Days
        End Get
    End Property

    ''' <summary>
    ''' Settings.Options names the fore colour so
    ''' </summary>
    Public Shared Property ForeColour As String
        Get
            Return ForeColor
        End Get
        Set(value As String)
            ForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' Settings of a first run: the trial query is asked once the trial has run for a while (Main.Shown)
    ''' </summary>
    Public Shared Sub ApplyFirstRunSettings()
        FirstRun = False
        FirstRunQuery = True
        VSSettings.BooleanItem("FirstRunQuery") = True
    End Sub

    ''' <summary>
    ''' The protected files were restored into the snapshot file: the Main form reads them anew.
    ''' </summary>
    Public Shared Sub RefreshProtectedFiles()
        MainModule.Default.GetMain().snapshotStorage = New SnapShotStorage(Variables.GetVSProtectedFilesPath())
    End Sub

End Class

''' <summary>
''' Snapshot, scan and system variables (Main.Snapshot, Settings).
''' </summary>
Public NotInheritable Class Variables

    Public Shared ActiveAdvSnapshot As Boolean = True
    Public Shared ActiveGlobalSnapshot As Boolean = True
    Public Shared IsSmartEnabled As Boolean
    Public Shared IsSmartEnabledFromTrayMenu As Boolean
    Public Shared ActiveSystemScan As Boolean
    Public Shared ActiveVSAutomaticScan As Boolean
    Public Shared OSVersion As String = SystemInfo.WindowsVersion

    Public Shared Function GetVSSettingsLocation() As String
        Return VSSettings.FilePath
    End Function

    ''' <summary>
    ''' The protected files are the snapshot of allowed programs.
    ''' </summary>
    Public Shared Function GetVSProtectedFilesPath() As String
        Return Main.Path.lc
    End Function

End Class

''' <summary>
''' Variables of the How It Works window.
''' </summary>
Public NotInheritable Class GlobalVariables
    Public Shared ShowSlideShowOnTheStartUp As Boolean
End Class

''' <summary>
''' Registration data (Utilities).
''' </summary>
Public NotInheritable Class Setting
    Public Shared GlobalOSVersion As String
    Public Shared Ukey As String
    Public Shared HardWareFingerPrint As String
    Public Shared UProcessID As String
    Public Shared LocalEmail As String
    Public Shared LocalRegCode As String
    Public Shared LocalExpiryDate As Date
    Public Shared IsFreeEdition As Boolean
End Class

''' <summary>
''' The current protection mode (Main.Modes).
''' </summary>
Public NotInheritable Class Configs
    Public Shared CurrentVSMode As VSMode
End Class

''' <summary>
''' Holder of hidden texts (Main.Snapshot): it decodes nothing.
''' </summary>
Public NotInheritable Class Prefix
    Public Const BodyText8 As String = ""
    Public Const HeaderText6 As String = ""
    Public Const Field1 As String = ""
End Class
