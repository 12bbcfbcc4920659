<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UserPrompt
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    promptTimer.Dispose()
                    promptEvent.Close()
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'User Prompt UI
    Private btn_Details As System.Windows.Forms.Button
    Private btn_TrustHash As System.Windows.Forms.Button
    Private btn_TrustBits As System.Windows.Forms.Button
    Private btn_ViewOnline As System.Windows.Forms.Button
    Private uac_link As System.Windows.Forms.LinkLabel
    Private btn_TrustPath As System.Windows.Forms.Button
    Private txt_SHA256 As System.Windows.Forms.TextBox
    Private txt_FileSize As System.Windows.Forms.TextBox
    Private txt_FileDesc As System.Windows.Forms.TextBox
    Private txt_Publisher As System.Windows.Forms.TextBox
    Private btn_Anomaly As System.Windows.Forms.Button
    Private btn_Copy As System.Windows.Forms.Button
    Private btn_Allow As System.Windows.Forms.Button
    Private btn_Block As System.Windows.Forms.Button
    Private uac_wnd_label As System.Windows.Forms.Label
    Private uac_ver_label As System.Windows.Forms.Label
    Private uac_warning_pics As System.Windows.Forms.PictureBox
    Private uac_preview_pic As System.Windows.Forms.PictureBox
    Private uac_info_pic As System.Windows.Forms.PictureBox
    Private lnkLbl_AutomatedAnalysis As System.Windows.Forms.LinkLabel
    Private pan_AutomatedAnalysis As System.Windows.Forms.Panel
    Private lbl_AutomatedAnalysisDetected As System.Windows.Forms.Label
    Private img_AutomatedAnalysis As System.Windows.Forms.PictureBox
    Private btn_FindingCashDown As System.Windows.Forms.Button
    Private lbl_FindingsCount As System.Windows.Forms.Label
    Private lbl_FindingsAnalysis As System.Windows.Forms.Label
    Private lbl_FindingsPallateAnalysis As System.Windows.Forms.Label
    Private pan_FindingsPallate As System.Windows.Forms.Panel
    Private lbl_FindingsPallateDescription As System.Windows.Forms.Label
    Private lbl_FindingsAssessmentValue As System.Windows.Forms.Label
    Private lbl_FindingsAssessmentDesc As System.Windows.Forms.Label
    Private lbl_FindingsRisklvlDesc As System.Windows.Forms.Label
    Private lbl_FindingsRisklvlValue As System.Windows.Forms.Label

    Public _Main As Main
    Private promptThread As System.Threading.Thread
    Private promptEvent As System.Threading.ManualResetEvent
    Public newProcess As ProcessItem
    Private promptClosed As Boolean
    Private currentMode As VSMode
    Private detailLines As List(Of String)
    Private promptWidth As Integer
    Private promptHeight As Integer
    Private analysisReport As Report
    Private detailsShown As Boolean
    Private isElevated As Boolean
    Private countdown As Integer
    Private trustRequested As Boolean
    Private blockRequested As Boolean
    Private isSigned As Boolean
    Private findingsCount As Integer
    Private promptTimer As System.Threading.Timer
    Private timerTicks As Integer
    Private isClosing As Boolean
    Private autoAllowed As Boolean
    Private riskLevel As Integer
    Private fileHash As String
End Class
