Imports System.IO

' The prompt's versions name the controls of the one layout (UserPrompt.InitializeComponent) differently: each name is joined
' here to the control that does its job; names no control of the layout stands for are controls of their own, not shown.
Partial Public Class UserPrompt
    Inherits System.Windows.Forms.Form

    Friend LblThreatLevel, LabelDetectionType, LblThreatConfidence, labelVTScore, ProcessNameLbl, LabelName, DescriptionLbl, LabelPublisherName,
        IconPictureBox, PictureBoxIcon, PictureBox1, OKBtn, ButtonX2, SysMenuLbl, LabelX5, Label10, MainPanel, PanelResults, pxMsg, HeaderPanel, Panel1,
        ButtonX1, CloseXButton, LabelX7, SecondsLeftLabel, Label6, LabelTitle, Label3, LabelMessage, DetailLabel, Label9, TrustedPublisherLabel,
        StatusLabel, ZeroDayTagLabel, ProcessNameLabel, AllowButton, ButtonAllow, DenyButton, BlockButton, buttonKill, buttonAllowAll,
        buttonWhiteList, buttonAllowForThisSession, pictureBoxSendToVirusTotal, PictureBoxWhiteList, pictureBoxPromptClose3, textBoxSHA256,
        Label_FileHash, textBoxFilePath, userPromptText2, Label_Malicious As Control
    Friend LinkLabel1 As LinkLabel
    Friend Label1, Label2, Label5, Label7, Label8, LinkLabelMD5, LinkLabelVT, LinkLabelFA, LinkLabelUserInfo, DetectedpathLbl, VTResultsLbl,
        PercentageLabel, OpenFilePathLocationToolStripButton, RunAsAdminToolStripButton, SubmitFileToolStripButton, TrustedPictureBox,
        LocationPictureBox, LearnModePictureBox, SuspiciousFilePictureBox, resulstTxt, resulstTxt2, resulstTxt3, resulstTxt4, MoreResultsLbl,
        PictureBoxSigned, PictureBoxUnsigned, WarningIcon, TimerCountdown, ScanResultsLabel, Label_NoVT, Label_Title, Button_Allow_1,
        Button_Allow_2 As New Label

    Private Sub JoinControls()
        LblThreatLevel = lMsgState : LabelDetectionType = lMsgState
        LblThreatConfidence = lPromptInfoAction : labelVTScore = lPromptInfoAction
        ProcessNameLbl = lPromptType : LabelName = lPromptType
        DescriptionLbl = lMsgType : LabelPublisherName = lMsgType
        IconPictureBox = pbPromptTypeIcon : PictureBoxIcon = pbPromptTypeIcon : PictureBox1 = pbPromptTypeIcon
        OKBtn = tbPromptAction2 : ButtonX2 = tbPromptAction2
        SysMenuLbl = lMsgUrl : LabelX5 = lMsgUrl : Label10 = lMsgUrl
        MainPanel = pnlFilter : PanelResults = pnlFilter
        pxMsg = pnlPrompt : HeaderPanel = pnlPrompt : Panel1 = pnlPrompt
        ButtonX1 = FileBadge6 : CloseXButton = FileBadge6 : pictureBoxPromptClose3 = FileBadge6
        LabelX7 = tb_AllowToday : SecondsLeftLabel = tb_AllowToday : Label6 = tb_AllowToday
        LabelTitle = ProgramNameTitle : Label3 = ProgramNameTitle
        LabelMessage = tb_AllowAlways : DetailLabel = tb_AllowAlways : Label9 = tb_AllowAlways
        TrustedPublisherLabel = tb_AllowHour : StatusLabel = HashCodeTitle : ZeroDayTagLabel = btnX : ProcessNameLabel = HashCodeTitle
        DenyButton = btnBlock2 : buttonKill = btnBlock2
        AllowButton = btnBadge : ButtonAllow = btnBadge
        BlockButton = btnBlock1 : buttonWhiteList = FileBadge4 : buttonAllowAll = FileBadge7 : buttonAllowForThisSession = FileBadge5
        pictureBoxSendToVirusTotal = btnBlock : PictureBoxWhiteList = tb_AllowBlock
        textBoxSHA256 = tb_Filename_Hash : Label_FileHash = tb_Filename_Hash : textBoxFilePath = tb_FilePath : userPromptText2 = tb_Website
        Label_Malicious = PromptDetailsUrlAddress : LinkLabel1 = PromptDetailsUrl : Label4 = New Label
        VTThread = WorkerThread : resetEvent = PauseEvent : scansCollection = New List(Of String) : all_IOCs = New List(Of String)

        AddHandler btnBadge.Click, AddressOf AllowButton_Click
        AddHandler btnBlock2.Click, AddressOf DenyButton_Click
        AddHandler btnBlock1.Click, AddressOf BlockButton_Click
        AddHandler PromptDetailsUrl.LinkClicked, AddressOf ConfirmLink_LinkClicked
        AddHandler PromptDetailsUrlAddress.LinkClicked, AddressOf Label_Malicious_LinkClicked
        AddHandler tb_Filename_Hash.Click, AddressOf linkLabelVirusTotal_LinkClicked
        AddHandler tb_Filename_Hash.Click, AddressOf Label_FileHash_Click
        AddHandler tb_FilePath.Click, AddressOf LinkLabelFindBestAlternative_LinkClicked
        AddHandler tb_Website.Click, AddressOf LinkLabelGoToWebsite_LinkClicked
        AddHandler FileBadge6.MouseDown, AddressOf PictureBox_Close_MouseDown
        AddHandler tbPromptAction2.MouseDown, AddressOf Label_Close_MouseDown
        AddHandler MouseDown, AddressOf UserPrompt_MouseDown
        AddHandler MouseEnter, AddressOf UserPrompt_MouseEnter
        AddHandler MouseLeave, AddressOf UserPrompt_MouseLeave
        AddHandler pnlPrompt.MouseDown, AddressOf Panel1_MouseDown
        AddHandler pnlPrompt.MouseEnter, AddressOf Panel1_MouseEnter
        AddHandler pnlPrompt.MouseLeave, AddressOf Panel1_MouseLeave
        AddHandler pbPromptTypeIcon.MouseDown, AddressOf PictureBox1_MouseDown
        AddHandler pbPromptTypeIcon.MouseEnter, AddressOf PictureBox1_MouseEnter
        AddHandler pbPromptTypeIcon.MouseLeave, AddressOf PictureBox1_MouseLeave
        AddHandler PromptDetailsUrlAddress.MouseDown, AddressOf Label_Malicious_MouseDown
        AddHandler tb_Filename_Hash.MouseEnter, AddressOf Label_FileHash_MouseEnter
        AddHandler tb_Filename_Hash.MouseLeave, AddressOf Label_FileHash_MouseLeave
        AddHandler FileBadge7.MouseEnter, AddressOf pictureBoxAllowAllMouseEnter
        AddHandler FileBadge7.MouseLeave, AddressOf pictureBoxAllowAllMouseLeave
        AddHandler FileBadge6.MouseEnter, AddressOf picturePromptCloseMouseEnter
        AddHandler FileBadge6.MouseLeave, AddressOf picturePromptCloseMouseLeave
        AddHandler tb_AllowBlock.MouseEnter, AddressOf PictureBoxWhiteList_MouseEnter
        AddHandler tb_AllowBlock.MouseLeave, AddressOf PictureBoxWhiteList_MouseLeave
        AddHandler btnBlock2.MouseEnter, AddressOf pictureBoxKIllMouseEnter
        AddHandler btnBlock2.MouseLeave, AddressOf pictureBoxKIllMouseLeave
        AddHandler btnBadge.MouseEnter, AddressOf pictureBoxOKMouseEnter
        AddHandler btnBadge.MouseLeave, AddressOf pictureBoxOKMouseLeave
        AddHandler btnBlock.MouseEnter, AddressOf pictureBoxSendToVirusTotalMouseEnter
        AddHandler btnBlock.MouseLeave, AddressOf pictureBoxSendToVirusTotalMouseLeave
        AddHandler FileBadge4.MouseEnter, AddressOf pictureBoxWhiteListMouseEnter
        AddHandler FileBadge4.MouseLeave, AddressOf pictureBoxWhiteListMouseLeave
        AddHandler FileBadge5.MouseEnter, AddressOf pictureBoxAllowForThisSessionMouseEnter
        AddHandler FileBadge5.MouseLeave, AddressOf pictureBoxAllowForThisSessionMouseLeave
    End Sub

    ''' <summary>UserPrompt.Show's name for the VirusTotal report of UserPrompt.VirusTotal.</summary>
    Private ReadOnly Property scanResults As Report
        Get
            Return If(vtReport, New Report)
        End Get
    End Property

    ''' <summary>The worker thread of the prompt: the VirusTotal lookup.</summary>
    Private Sub BackgroundWork()
        ScanWithVtThread()
    End Sub

    Private Sub ShowVirusTotalResults()
        DisplayVirusTotalResults(newProcess, scanResults.Scans)
        DisplayVTResults()
    End Sub

    Private Sub ShowVerboseUserPrompt()
        ShowUserPrompt()
    End Sub

    Private Sub ResetPrompt()
        seconds = Config.CountdownSeconds
    End Sub

    Private Sub CloseUserPrompt()
        Close()
    End Sub

    Private Function IsFileMissing(filePath As String) As Boolean
        Return Not File.Exists(filePath)
    End Function

    Private Sub UpdateForm(item As ProcessItem)
        newProcess = item
        ProcessNameLabel.Text = item.ProcessPath
        Refresh()
    End Sub

    ''' <summary>Drags the borderless prompt with the mouse.</summary>
    Private Sub MoveForm()
        User32.ReleaseCapture()
        User32.SendMessage(Handle, &HA1, New IntPtr(2), IntPtr.Zero)
    End Sub

    ''' <summary>Ends the denied process if it already runs.</summary>
    Private Sub ProcessBlockInBackground()
        Try
            If newProcess.ProcessID > 0 Then Process.GetProcessById(newProcess.ProcessID).Kill()
        Catch ex As Exception
            DeveloperLog.LogError("ProcessBlockInBackground: " & ex.Message)
        End Try
    End Sub
End Class
