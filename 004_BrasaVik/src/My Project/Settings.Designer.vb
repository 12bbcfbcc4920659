'------------------------------------------------------------------------------
' My.Settings: the VirusTotal and prompt settings UserPrompt.VirusTotal uses. DPI and PromptSelection are the settings
' window's DpiScale and LastPromptResult.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property FilterWhitelistedProcesses() As Boolean
            Get
                Return CType(Me("FilterWhitelistedProcesses"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FilterWhitelistedProcesses") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property FilterProgramFilesProcesses() As Boolean
            Get
                Return CType(Me("FilterProgramFilesProcesses"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FilterProgramFilesProcesses") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property UseVT() As Boolean
            Get
                Return CType(Me("UseVT"), Boolean)
            End Get
            Set(value As Boolean)
                Me("UseVT") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property SelfLearnMode() As Boolean
            Get
                Return CType(Me("SelfLearnMode"), Boolean)
            End Get
            Set(value As Boolean)
                Me("SelfLearnMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property UsesTotalToday() As Integer
            Get
                Return CType(Me("UsesTotalToday"), Integer)
            End Get
            Set(value As Integer)
                Me("UsesTotalToday") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property UsesTotalDetected() As Integer
            Get
                Return CType(Me("UsesTotalDetected"), Integer)
            End Get
            Set(value As Integer)
                Me("UsesTotalDetected") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SuspiciousThreshold() As String
            Get
                Return CType(Me("SuspiciousThreshold"), String)
            End Get
            Set(value As String)
                Me("SuspiciousThreshold") = value
            End Set
        End Property

        ' Where VirusTotalScanner sends its requests (the VirusTotal API; a stand-in server in tests)
        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://www.virustotal.com")>
        Public Property VirusTotalUrl() As String
            Get
                Return CType(Me("VirusTotalUrl"), String)
            End Get
            Set(value As String)
                Me("VirusTotalUrl") = value
            End Set
        End Property

        Public ReadOnly Property DPI() As Single
            Get
                Return Global.BrasaVik.Settings.DpiScale
            End Get
        End Property

        Public Property PromptSelection() As Integer
            Get
                Return Global.BrasaVik.Settings.LastPromptResult
            End Get
            Set(value As Integer)
                Global.BrasaVik.Settings.LastPromptResult = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.BrasaVik.My.MySettings
            Get
                Return Global.BrasaVik.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
