'------------------------------------------------------------------------------
' My.Resources of the program: the texts come from Resources.resx; the art is a blank placeholder
' (Blank.png / Blank.ico, embedded) standing in for the pictures the first commit did not carry.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("BrasaVik.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Private Function GetStream(ByVal name As String) As Global.System.IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream("BrasaVik." & name)
        End Function

        Private Function GetBitmap() As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(GetStream("Blank.png"))
        End Function

        Private Function GetIcon() As Global.System.Drawing.Icon
            Return New Global.System.Drawing.Icon(GetStream("Blank.ico"))
        End Function

        Friend ReadOnly Property CancelButtonText() As String
            Get
                Return ResourceManager.GetString("CancelButtonText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FormText() As String
            Get
                Return ResourceManager.GetString("FormText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MLFont() As String
            Get
                Return ResourceManager.GetString("MLFont", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NextButtonText() As String
            Get
                Return ResourceManager.GetString("NextButtonText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShieldIcon() As Global.System.Drawing.Icon
            Get
                Return GetIcon()
            End Get
        End Property

        Friend ReadOnly Property ZeroPointActive() As Global.System.Drawing.Icon
            Get
                Return GetIcon()
            End Get
        End Property

        Friend ReadOnly Property ZeroPointIdle() As Global.System.Drawing.Icon
            Get
                Return GetIcon()
            End Get
        End Property

        Friend ReadOnly Property ZeroPointInactive() As Global.System.Drawing.Icon
            Get
                Return GetIcon()
            End Get
        End Property

        Friend ReadOnly Property AllowAll_Active() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property allowAll_Idle() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property AppIconBlack() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property AppIconWhite() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property BackgroundImage() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property BrasaVikLocked() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property BrasaVikSmartModeOFF() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property BrasaVikSmartModeON() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property btnDFSNBT() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property Close_Active() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property Close_Idle() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property cross_box_active() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property cross_box_idle() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property DisableEnableGreen() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property HeaderLogoBlack() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property HeaderLogoWhite() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property HiddenDisableImage() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property History() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property How_It_Works() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property ico_btn_close() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property ico_msg_action_learningmode() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property icoFrmSettings() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property icoFrmSettingsTransparentImage() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property icoFrmStartup() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property icoFrmStartupTransparentImage() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property img_btn_badge_004() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property img_btn_badge_006() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property img_btn_badge_018() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property Img_btn_badge_021() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property img_btn_Prompt_Information_Website() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property img_btn_Prompt_View_Details3() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property Kill_Active() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property Kill_Idle() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property OkButton_Active() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property okButton_Idle() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property prompt_bg() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property prompt_btn_block() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property prompt_btn_block_all() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property prompt_btn_prompt_badge() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property ScanAllowRed() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property SendToVirusTotal_Idle() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property SendToVirusTotalActive() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property Settings_Image() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property shield_off() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property VirusPiece() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property Warning() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property whitelist_button_active() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property

        Friend ReadOnly Property whitelist_button_idle() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap()
            End Get
        End Property
    End Module
End Namespace
