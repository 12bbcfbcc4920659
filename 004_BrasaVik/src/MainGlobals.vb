''' <summary>
''' Global variables and constants of the Main form and of Utilities.
''' </summary>
Public Module MainGlobals

    ' Start-up (Main.Load)
    Public MODE_DEV_LOCKED As Boolean = False
    Public MODE_DEV As String = ""
    Public MODE_PREF As Integer = VSMode.SmartOFF
    Public DEV_LOCK_VALUE As String
    Public RUN_AS_ADMIN_VALUE As String
    Public MINI_PROMPT_ENABLED As Boolean = True
    Public USER_IS_ALLOWED_CHROOT As Boolean = False
    Public READY_FOR_APP As Boolean = False
    Public DPI_SCALE As Single = 1.0F

    ' Settings stored when the form closes (Main.Monitor)
    Public power_proc_flag As Boolean
    Public power_proc_interval As Integer
    Public power_proc_delay As Integer
    Public theme_file As String = ""
    Public CheckSignerCert As Boolean
    Public Debug_Admin_Flag As Boolean
    Public Enforce_Windows_Certstore_Updated As Boolean
    Public Last_Cert_Store_Update As Date
    Public Quick_Exit As Boolean

    ' Version of Windows
    Public ReadOnly VersionString As String = SystemInfo.WindowsVersion
    Public ReadOnly WindowsVersion As String = SystemInfo.WindowsVersion

    ' Monitoring (Main.Monitor)
    Public last_cmd_line_param As String
    Public extExpiredTime As Integer
    Public quick_exit_flag As Boolean
    Public browser_check_flag As Boolean
    Public exit_cmd_pause As Boolean
    Public block_smart_on As Boolean
    Public block_smart_off As Boolean
    Public smart_trigger_flag As Boolean
    Public smart_allowed_flag As Boolean

    ' Mode, window and menu (Main.Modes)
    Public LastVSMode As VSMode
    Public ConflictModeEnabled As Boolean
    Public PopupIsOpen As Boolean
    Public MainWindowMode As String = ""
    Public HideInFullScreen As Boolean
    Public KeepOnTop As Boolean
    Public OpacityPercent As Integer = 100
    Public auto_enable_vs As Boolean
    Public auto_hide_zeropoint_IfUNableToAnalyse As Boolean
    Public auto_do_not_disturb_enabled As Boolean
    Public ShowDeveloperPrompt As Boolean

    ' Process names of the browsers
    Public Const BROWSER_MOZILLA As String = "firefox"
    Public Const BROWSER_IEXPLORE As String = "iexplore"
    Public Const BROWSER_CHROME As String = "chrome"
    Public Const BROWSER_BRAVE As String = "brave"
    Public Const BROWSER_VIVALDI As String = "vivaldi"
    Public Const BROWSER_KONQUEROR As String = "konqueror"
    Public Const BROWSER_SLEIPNIR As String = "sleipnir"
    Public Const BROWSER_DOLPHIN As String = "dolphin"
    Public Const BROWSER_KMELEON As String = "k-meleon"
    Public Const BROWSER_AVANT As String = "avant"
    Public Const BROWSER_BUTTERFLY As String = "butterfly"
    Public Const BROWSER_FIREWEBGAMES As String = "firewebgames"
    Public Const BROWSER_FLOCK As String = "flock"
    Public Const BROWSER_METIS As String = "metis"
    Public Const BROWSER_NETSCAPENAVIGATOR As String = "netscape"
    Public Const BROWSER_ORBITALACCESS As String = "orbitalaccess"
    Public Const BROWSER_OPERA As String = "opera"
    Public Const BROWSER_RUSHBROWSER As String = "rushbrowser"
    Public Const BROWSER_STREAMBROWSER As String = "streambrowser"
    Public Const BROWSER_UPTIV As String = "uptiv"
    Public Const BROWSER_UC As String = "ucbrowser"
    Public Const BROWSER_WEBKIT As String = "webkit"
    Public Const BROWSER_TORCH As String = "torch"
    Public Const BROWSER_MAXTHON As String = "maxthon"
    Public Const BROWSER_MANDOLIN As String = "mandolin"
    Public Const BROWSER_LUNASCAPE As String = "lunascape"
    Public Const BROWSER_PALEMOON As String = "palemoon"
    Public Const BROWSER_EXPLORERPRIME As String = "explorerprime"
    Public Const BROWSER_EDGE As String = "msedge"
    Public Const BROWSER_CHROMIUM As String = "chromium"
    Public Const BROWSER_SEAMONKEY As String = "seamonkey"
    Public Const BROWSER_WATERFOX As String = "waterfox"
    Public Const BROWSER_YANDEX As String = "yandex"
    Public Const BROWSER_COMODODRAGON As String = "dragon"

    ' The same browsers, numbered (Main.Monitor compares the foreground process with each)
    Public Const browser_proc_1 As String = BROWSER_MOZILLA
    Public Const browser_proc_2 As String = BROWSER_IEXPLORE
    Public Const browser_proc_3 As String = BROWSER_CHROME
    Public Const browser_proc_4 As String = BROWSER_BRAVE
    Public Const browser_proc_5 As String = BROWSER_VIVALDI
    Public Const browser_proc_6 As String = BROWSER_KONQUEROR
    Public Const browser_proc_7 As String = BROWSER_SLEIPNIR
    Public Const browser_proc_8 As String = BROWSER_DOLPHIN
    Public Const browser_proc_9 As String = BROWSER_KMELEON
    Public Const browser_proc_10 As String = BROWSER_AVANT
    Public Const browser_proc_11 As String = BROWSER_BUTTERFLY
    Public Const browser_proc_12 As String = BROWSER_FIREWEBGAMES
    Public Const browser_proc_13 As String = BROWSER_FLOCK
    Public Const browser_proc_14 As String = BROWSER_METIS
    Public Const browser_proc_15 As String = BROWSER_NETSCAPENAVIGATOR
    Public Const browser_proc_16 As String = BROWSER_ORBITALACCESS
    Public Const browser_proc_17 As String = BROWSER_OPERA
    Public Const browser_proc_18 As String = BROWSER_RUSHBROWSER
    Public Const browser_proc_19 As String = BROWSER_STREAMBROWSER
    Public Const browser_proc_20 As String = BROWSER_UPTIV
    Public Const browser_proc_21 As String = BROWSER_UC
    Public Const browser_proc_22 As String = BROWSER_WEBKIT
    Public Const browser_proc_23 As String = BROWSER_TORCH
    Public Const browser_proc_24 As String = BROWSER_MAXTHON
    Public Const browser_proc_25 As String = BROWSER_MANDOLIN
    Public Const browser_proc_26 As String = BROWSER_LUNASCAPE
    Public Const browser_proc_27 As String = BROWSER_PALEMOON
    Public Const browser_proc_28 As String = BROWSER_EXPLORERPRIME
    Public Const browser_proc_29 As String = BROWSER_EDGE
    Public Const browser_proc_30 As String = BROWSER_CHROMIUM
    Public Const browser_proc_31 As String = BROWSER_SEAMONKEY
    Public Const browser_proc_32 As String = BROWSER_WATERFOX
    Public Const browser_proc_33 As String = BROWSER_YANDEX
    Public Const browser_proc_34 As String = BROWSER_COMODODRAGON

    ' Web addresses and requests (Utilities)
    Public Const VIRUS_TOTAL_HOME As String = "https://www.virustotal.com/"
    ' The internet check and the licence server are settings (App.config): here both point at the licence stand-in
    Public ReadOnly HTTP_GOOGLE As String = Configuration.ConfigurationManager.AppSettings("InternetCheckAddress")
    Public Const HTTP_REQUEST_POST As String = "POST"
    Public Const HTTP_CONTENT_TYPE_NAME As String = "Content-Type"
    Public Const HTTP_CONTENT_TYPE As String = "application/x-www-form-urlencoded"
    Public Const UNCPATHPREFIX As String = "\\?\"
    Public Const UNCPATHPREFIXLONG As String = "\\?\UNC\"

    ' Registration (Utilities)
    Public ReadOnly REGISTRATION_SCRIPT_LOCATION As String = Configuration.ConfigurationManager.AppSettings("RegistrationAddress")
    Public Const WHITE_KNIGHT_REGISTRATION_QUERY As String = "email={0}&regcode={1}&fingerprint={2}&ukey={3}&pid={4}&os={5}"
    Public Const WHITE_KNIGHT_REGISTRATION_VALID As String = "VALID"
    Public Const NONE As String = "NONE"
    Public Const NA As String = "NA"
    Public Const INSTALL_SUCCESSFULL_MESSAGE As String = ""
    Public Const PREMIUM_RENEW_MESSAGE As String = ""
    Public Const MESSAGE_FREE_EDITION As String = ""
    Public Const PREMIUM_NOT_VALID_MESSAGE As String = ""
    Public Const PREMIUM_BROWSE_MESSAGE As String = ""
    Public Const INTERNET_FAILED_MESSAGE As String = ""
    Public Const CHECK_INTERNET_MESSAGE As String = ""
    Public Const SOMETHING_WENT_WRONG_MESSAGE As String = ""

    ' Setting keys (Utilities); Main.Shown stores the machine name and the fingerprint under the same keys
    Public Const SETTING_OS_VERSION As String = "SETTING_OS_VERSION"
    Public Const SETTING_UKEY As String = "MachineName"
    Public Const SETTING_HARDWARE_FINGERPRINT As String = "HardwarePrintScan"
    Public Const SETTING_LOCAL_EXPIRY_DATE As String = "SETTING_LOCAL_EXPIRY_DATE"

    ''' <summary>
    ''' Holder of hidden messages: it decodes nothing and returns its text as given.
    ''' </summary>
    Public Function TranslateMessage(text As String, n As Integer) As String
        Return text
    End Function

End Module
