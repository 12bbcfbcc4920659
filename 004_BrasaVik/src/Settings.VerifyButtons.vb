' Shows which of a fixed set of applications are running by restyling one status button per
' application on the Settings form. VerifyButtons first gives every status button a regular
' 8-point font. It then takes one snapshot of the running processes, and for each process whose
' lowercased name equals one of the ProcessNames values it gives the matching button a bold font
' and a foreground colour. Font family names and colour strings all come from
' EncodedStrings.Decode with an integer index. Any exception during the reset or the scan is
' passed to DeveloperLog.LogError and does not reach the caller.
Imports BrasaVik.DialoguesWindow
Imports System.Security.Cryptography
Imports System.Diagnostics.Eventing.Reader
Imports System.Data.SQLite
Imports System.Net.Mail
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Management
Imports System.Security.Permissions

Partial Public Class Settings
    Inherits Form

    ''' <summary>
    ''' Refreshes the running-state styling of the status buttons from a fresh process list. It
    ''' takes no arguments and returns nothing, so it can be called again at any time to redraw the
    ''' buttons. Each call creates new Font objects for every button it touches.
    ''' </summary>
    Private Sub VerifyButtons()
        ' One Try covers both the reset and the scan, so an exception raised for one button or one
        ' process ends the whole method. Buttons updated before it keep their new style, and the
        ' rest keep whatever style they had.
        Try
            ' Set process button fonts to default '
            btn_firefox_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0), 8, FontStyle.Regular)
            ' Every reset uses size 8 and FontStyle.Regular, and only the family name picked by
            ' the Decode index differs between buttons. This method resets only Font, not
            ' ForeColor, so a button keeps any colour it was given by an earlier match.
            btn_outlook_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5), 8, FontStyle.Regular)
            btn_thunderbird_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7), 8, FontStyle.Regular)
            btn_iexplore_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Regular)
            btn_superfish_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Regular)
            btn_wmp_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6), 8, FontStyle.Regular)
            btn_vlc_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7), 8, FontStyle.Regular)
            btn_flash_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Regular)
            btn_gom_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5), 8, FontStyle.Regular)
            btn_acrobat_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7), 8, FontStyle.Regular)
            btn_foxit_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 8, FontStyle.Regular)
            btn_sumatrapdf_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6), 8, FontStyle.Regular)
            btn_wps_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Regular)
            btn_msoffice_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 8, FontStyle.Regular)
            btn_libreoffice_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 8), 8, FontStyle.Regular)
            btn_winrar_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5), 8, FontStyle.Regular)
            btn_7zip_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Regular)
            btn_brasavik_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6), 8, FontStyle.Regular)
            btn_brasavikassistant_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Regular)
            btn_brasaviksolo_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Regular)
            btn_svchost_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4), 8, FontStyle.Regular)
            btn_winword_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 8), 8, FontStyle.Regular)
            btn_excel_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4), 8, FontStyle.Regular)
            btn_msaccess_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 8, FontStyle.Regular)
            btn_onenote_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4), 8, FontStyle.Regular)
            btn_outlook_ex_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0), 8, FontStyle.Regular)
            btn_onedrive_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Regular)
            btn_shockwave_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Regular)
            btn_realplayer_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Regular)
            btn_apple_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 8, FontStyle.Regular)
            btn_vbsfile_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4), 8, FontStyle.Regular)
            btn_hwp_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Regular)
            ' GetProcesses returns an array taken at this moment. A process started after this
            ' line is not seen until the next call, and one that exits after it is still in the
            ' array.
            Dim vbsprocess() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
            ' Index into the snapshot. The loop visits positions 0 to Length - 1, so an empty
            ' array skips the scan and leaves every button in its reset state.
            Dim vbsprocnt As Integer = 0
            ' The condition is tested before each pass against the Length of the same array, so
            ' the number of processes examined is fixed for the whole scan.
            Do While vbsprocnt < vbsprocess.Length
                ' Each If below stands alone rather than forming an ElseIf chain, so every process
                ' is compared with all names in turn. ProcessName is the executable name without
                ' its extension, and it is lowercased again for each comparison. Reading
                ' ProcessName can throw if the process has already exited, which sends control to
                ' the Catch.
                Dim vbsp As Process = vbsprocess(vbsprocnt)
                ' Firefox '
                If vbsp.ProcessName.ToLower = ProcessNames.Firefox Then
                    ' A match sets a bold 8-point font with the family from Decode index 2.
                    ' Several instances of one program, such as two Firefox processes, just apply
                    ' the same style again. If no Firefox process is in the snapshot, the button
                    ' keeps the regular font set before the loop.
                    btn_firefox_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Bold)
                    ' FromHtml parses the decoded string as an HTML colour name or hex value. A
                    ' string it cannot parse throws and is handled by the Catch, which stops the
                    ' scan at this process.
                    btn_firefox_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0))
                End If
                ' Outlook '
                If vbsp.ProcessName.ToLower = ProcessNames.Outlook Then
                    btn_outlook_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0), 8, FontStyle.Bold)
                    btn_outlook_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0))
                End If
                ' Thunderbird '
                If vbsp.ProcessName.ToLower = ProcessNames.Thunderbird Then
                    btn_thunderbird_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6), 8, FontStyle.Bold)
                    btn_thunderbird_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0))
                End If
                ' Internet Explorer '
                If vbsp.ProcessName.ToLower = ProcessNames.InternetExplorer Then
                    btn_iexplore_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7), 8, FontStyle.Bold)
                    btn_iexplore_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0))
                End If
                ' Internet Client '
                If vbsp.ProcessName.ToLower = ProcessNames.Superfish Then
                    btn_superfish_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Bold)
                    btn_superfish_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2))
                End If
                ' WMP '
                If vbsp.ProcessName.ToLower = ProcessNames.MediaPlayer Then
                    btn_wmp_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6), 8, FontStyle.Bold)
                    btn_wmp_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1))
                End If
                ' VLC '
                If vbsp.ProcessName.ToLower = ProcessNames.Vlc Then
                    btn_vlc_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Bold)
                    btn_vlc_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6))
                End If
                ' Flash Player '
                If vbsp.ProcessName.ToLower = ProcessNames.FlashPlayer Then
                    btn_flash_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Bold)
                    btn_flash_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 8))
                End If
                ' GOM Player '
                If vbsp.ProcessName.ToLower = ProcessNames.GomPlayer Then
                    btn_gom_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 8), 8, FontStyle.Bold)
                    btn_gom_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6))
                End If
                ' Acrobat Reader '
                If vbsp.ProcessName.ToLower = ProcessNames.AcrobatReader Then
                    btn_acrobat_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Bold)
                    btn_acrobat_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5))
                End If
                ' Foxit Reader '
                If vbsp.ProcessName.ToLower = ProcessNames.FoxitReader Then
                    btn_foxit_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Bold)
                    btn_foxit_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3))
                End If
                ' SumatraPDF '
                If vbsp.ProcessName.ToLower = ProcessNames.SumatraPdf Then
                    btn_sumatrapdf_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4), 8, FontStyle.Bold)
                    btn_sumatrapdf_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0))
                End If
                ' WPS Writer '
                If vbsp.ProcessName.ToLower = ProcessNames.WpsWriter Then
                    ' From WPS Writer through BrasaVik Solo the bold font is 10 points instead of
                    ' 8. Those buttons grow when their program is running and go back to 8 points
                    ' at the next reset.
                    btn_wps_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0), 10, FontStyle.Bold)
                    btn_wps_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6))
                End If
                ' MS Office '
                If vbsp.ProcessName.ToLower = ProcessNames.MsOffice Then
                    btn_msoffice_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6), 10, FontStyle.Bold)
                    btn_msoffice_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2))
                End If
                ' LibreOffice Writer '
                If vbsp.ProcessName.ToLower = ProcessNames.LibreOfficeWriter Then
                    btn_libreoffice_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 10, FontStyle.Bold)
                    btn_libreoffice_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4))
                End If
                ' WinRar '
                If vbsp.ProcessName.ToLower = ProcessNames.WinRar Then
                    btn_winrar_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 10, FontStyle.Bold)
                    btn_winrar_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4))
                End If
                ' 7zip '
                If vbsp.ProcessName.ToLower = ProcessNames.SevenZip Then
                    ' Each branch builds its Font from its own Decode index, so the bold family
                    ' can differ from the family used for the same button in the reset block. Here
                    ' the reset uses index 3 and the bold font also uses index 3.
                    btn_7zip_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 10, FontStyle.Bold)
                    btn_7zip_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6))
                End If
                ' BrasaVik '
                If vbsp.ProcessName.ToLower = ProcessNames.BrasaVik Then
                    btn_brasavik_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 10, FontStyle.Bold)
                    btn_brasavik_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1))
                End If
                ' BrasaVikAssistant '
                If vbsp.ProcessName.ToLower = ProcessNames.BrasaVikAssistant Then
                    btn_brasavikassistant_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 10, FontStyle.Bold)
                    btn_brasavikassistant_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7))
                End If
                ' BrasaVik Solo '
                If vbsp.ProcessName.ToLower = ProcessNames.BrasaVikSolo Then
                    btn_brasaviksolo_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7), 10, FontStyle.Bold)
                    btn_brasaviksolo_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2))
                End If
                ' SVCHOST '
                If vbsp.ProcessName.ToLower = ProcessNames.Svchost Then
                    btn_svchost_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 8), 8, FontStyle.Bold)
                    btn_svchost_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1))
                End If
                ' Either of two process names marks the same svchost button. If both are running,
                ' whichever comes later in the snapshot decides the font family. The colour is the
                ' same in both branches (Decode index 1).
                If vbsp.ProcessName.ToLower = ProcessNames.SvchostAlternate Then
                    btn_svchost_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0), 8, FontStyle.Bold)
                    btn_svchost_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1))
                End If
                ' WINWORD '
                If vbsp.ProcessName.ToLower = ProcessNames.WinWord Then
                    btn_winword_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2), 8, FontStyle.Bold)
                    btn_winword_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3))
                End If
                ' POWERPNT '
                If vbsp.ProcessName.ToLower = ProcessNames.PowerPoint Then
                    btn_winword_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7), 8, FontStyle.Bold)
                    btn_winword_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6))
                End If
                ' EXCEL '
                If vbsp.ProcessName.ToLower = ProcessNames.Excel Then
                    btn_excel_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5), 8, FontStyle.Bold)
                    btn_excel_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3))
                End If
                ' MSACCESS '
                If vbsp.ProcessName.ToLower = ProcessNames.MsAccess Then
                    btn_msaccess_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Bold)
                    btn_msaccess_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5))
                End If
                ' ONENOTE '
                If vbsp.ProcessName.ToLower = ProcessNames.OneNote Then
                    btn_onenote_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 6), 8, FontStyle.Bold)
                    btn_onenote_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7))
                End If
                ' OUTLOOK '
                If vbsp.ProcessName.ToLower = ProcessNames.OutlookEx Then
                    ' This branch compares against ProcessNames.OutlookEx and updates
                    ' btn_outlook_ex_ac_status, a different button from the earlier Outlook
                    ' branch. If the two ProcessNames values are equal, one running process turns
                    ' both buttons bold.
                    btn_outlook_ex_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 8, FontStyle.Bold)
                    btn_outlook_ex_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 8))
                End If
                ' ONEDRIVE '
                If vbsp.ProcessName.ToLower = ProcessNames.OneDrive Then
                    btn_onedrive_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5), 8, FontStyle.Bold)
                    btn_onedrive_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 8))
                End If
                ' shockwave '
                If vbsp.ProcessName.ToLower = ProcessNames.Shockwave Then
                    btn_shockwave_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0), 8, FontStyle.Bold)
                    btn_shockwave_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 0))
                End If
                ' realplayer '
                If vbsp.ProcessName.ToLower = ProcessNames.RealPlayer Then
                    btn_realplayer_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 3), 8, FontStyle.Bold)
                    btn_realplayer_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 4))
                End If
                ' Like every branch, a match here can only turn a button bold. Nothing in the loop
                ' turns one back to regular, which is why the reset has to run before the scan on
                ' every call.
                If vbsp.ProcessName.ToLower = ProcessNames.Apple Then
                    btn_apple_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5), 8, FontStyle.Bold)
                    btn_apple_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7))
                End If
                If vbsp.ProcessName.ToLower = ProcessNames.VbsFile Then
                    btn_vbsfile_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 1), 8, FontStyle.Bold)
                    btn_vbsfile_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2))
                End If
                ' The last branch follows the same pattern at 8 points. Adding an application
                ' means adding a reset line above, a branch here and a ProcessNames value; the
                ' branch alone would leave its button bold after that program exits.
                If vbsp.ProcessName.ToLower = ProcessNames.Hwp Then
                    btn_hwp_ac_status.Font = New Font(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 7), 8, FontStyle.Bold)
                    btn_hwp_ac_status.ForeColor = ColorTranslator.FromHtml(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 5))
                End If
                ' Dispose releases the Process object once all comparisons for it are done, so
                ' vbsp must not be used after this line.
                vbsp.Dispose()
                ' The index is advanced last so that every branch sees the same process. Without
                ' this step the loop would test the same process forever.
                vbsprocnt += 1
            Loop
        Catch ex As Exception
            ' The log entry is the decoded index-2 string, the exception message, the same string
            ' again, then the stack trace. Nothing is rethrown, so a caller cannot tell that the
            ' refresh stopped part way through.
            DeveloperLog.LogError(EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2) & ex.Message & EncodedStrings.Decode("eXwZk3a5aSBLyE1y", 2) & ex.StackTrace)
        End Try
    End Sub
End Class
