' Event handlers for the UserPrompt form's links and image buttons. Each link handler builds a URL
' from on-form text and passes it to Process.Start, which opens the system's default handler for
' it; any exception is written to DeveloperLog instead of propagating. Each hover handler swaps a
' control's background between its Active and Idle resource images, and every MouseEnter sets
' draggingCrossButton. The class also declares the delegate types used to call form updates and
' closes through a delegate.
Partial Public Class UserPrompt
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' MouseEnter handlers set this flag. It is cleared only by the close and whitelist picture-box
    ''' MouseLeave handlers, and then only when the pointer is outside the form. The other
    ''' MouseLeave handlers leave it unchanged.
    ''' </summary>
    Private draggingCrossButton As Boolean

    ''' <summary>
    ''' The SHA-256 text is appended as the last path segment of the address, so the box must hold
    ''' only the hash.
    ''' </summary>
    Private Sub linkLabelVirusTotal_LinkClicked(m As Object, o As EventArgs)
        Try
            System.Diagnostics.Process.Start("https://www.virustotal.com/en/file/" + textBoxSHA256.Text)
        Catch ex As Exception
            DeveloperLog.LogError("User Prompt: " + ex.Message + ": " + ex.StackTrace)
        End Try
    End Sub

    Private Sub LinkLabelFindBestAlternative_LinkClicked(m As Object, o As EventArgs)
        Try
            System.Diagnostics.Process.Start("http:/" + textBoxFilePath.Text)
        Catch ex As Exception
            DeveloperLog.LogError("User Prompt: " + ex.Message + " " + ex.StackTrace)
        End Try
    End Sub

    Private Sub LinkLabelGoToWebsite_LinkClicked(m As Object, o As EventArgs)
        Try
            ' A scheme is prepended to the label text, so the label must hold a host and path
            ' without its own scheme.
            System.Diagnostics.Process.Start("http://" + userPromptText2.Text)
        Catch ex As Exception
            DeveloperLog.LogError("User Prompt: " + ex.Message + " " + ex.StackTrace)
        End Try
    End Sub

    Private Sub pictureBoxAllowAllMouseEnter(m As Object, o As EventArgs)
        ' The Allow All and Allow For This Session buttons share these images, so changing the
        ' resource changes both buttons.
        Me.buttonAllowAll.BackgroundImage = My.Resources.AllowAll_Active
        draggingCrossButton = True
    End Sub

    Private Sub pictureBoxAllowAllMouseLeave(m As Object, o As EventArgs)
        Me.buttonAllowAll.BackgroundImage = My.Resources.allowAll_Idle
    End Sub

    Private Sub picturePromptCloseMouseEnter(m As Object, o As EventArgs)
        pictureBoxPromptClose3.BackgroundImage = My.Resources.Close_Active
        draggingCrossButton = True
    End Sub

    Private Sub picturePromptCloseMouseLeave(m As Object, o As EventArgs)
        pictureBoxPromptClose3.BackgroundImage = My.Resources.Close_Idle
        ' PointToClient converts the screen position of the mouse to form coordinates. Moving from
        ' the close box onto another part of the form therefore keeps the flag set; only leaving
        ' the form clears it.
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            draggingCrossButton = False
        End If
    End Sub

    Private Sub PictureBoxWhiteList_MouseEnter(m As Object, o As EventArgs)
        ' This picture box uses the cross_box images, which are separate from the whitelist_button
        ' images on buttonWhiteList.
        PictureBoxWhiteList.BackgroundImage = My.Resources.cross_box_active
        draggingCrossButton = True
    End Sub

    Private Sub PictureBoxWhiteList_MouseLeave(m As Object, o As EventArgs)
        PictureBoxWhiteList.BackgroundImage = My.Resources.cross_box_idle
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then
            draggingCrossButton = False
        End If
    End Sub

    Private Sub pictureBoxKIllMouseEnter(m As Object, o As EventArgs)
        Me.buttonKill.BackgroundImage = My.Resources.Kill_Active
        draggingCrossButton = True
    End Sub

    Private Sub pictureBoxKIllMouseLeave(m As Object, o As EventArgs)
        Me.buttonKill.BackgroundImage = My.Resources.Kill_Idle
    End Sub

    Private Sub pictureBoxOKMouseEnter(m As Object, o As EventArgs)
        Me.buttonAllow.BackgroundImage = My.Resources.OkButton_Active
        draggingCrossButton = True
    End Sub

    Private Sub pictureBoxOKMouseLeave(m As Object, o As EventArgs)
        Me.buttonAllow.BackgroundImage = My.Resources.okButton_Idle
    End Sub

    Private Sub pictureBoxSendToVirusTotalMouseEnter(m As Object, o As EventArgs)
        pictureBoxSendToVirusTotal.BackgroundImage = My.Resources.SendToVirusTotalActive
        draggingCrossButton = True
    End Sub

    Private Sub pictureBoxSendToVirusTotalMouseLeave(m As Object, o As EventArgs)
        pictureBoxSendToVirusTotal.BackgroundImage = My.Resources.SendToVirusTotal_Idle
    End Sub

    Private Sub pictureBoxWhiteListMouseEnter(m As Object, o As EventArgs)
        buttonWhiteList.BackgroundImage = My.Resources.whitelist_button_active
        draggingCrossButton = True
    End Sub

    Private Sub pictureBoxWhiteListMouseLeave(m As Object, o As EventArgs)
        buttonWhiteList.BackgroundImage = My.Resources.whitelist_button_idle
    End Sub

    Private Sub pictureBoxAllowForThisSessionMouseEnter(m As Object, o As EventArgs)
        Me.buttonAllowForThisSession.BackgroundImage = My.Resources.AllowAll_Active
        draggingCrossButton = True
    End Sub

    Private Sub pictureBoxAllowForThisSessionMouseLeave(m As Object, o As EventArgs)
        Me.buttonAllowForThisSession.BackgroundImage = My.Resources.allowAll_Idle
    End Sub

    ''' <summary>
    ''' User Prompt Thread-Safe Control Updater
    ''' </summary>
    Private Sub UpdateUserPromptForm()
        ' The method takes no arguments so it matches UpdateUserPromptFormDelegate. Its data comes
        ' from the newProcess field, which must be assigned before the call.
        Me.UpdateForm(newProcess)
    End Sub

    Public Delegate Sub CloseFormDelegate()
    ''' <summary>
    ''' Any method wrapped by this delegate must take the same four parameters in this order:
    ''' message, process item, engine count, and panel flag.
    ''' </summary>
    Public Delegate Sub OpenMiniPromptDelegate(ByVal miniPromptMessage As String, processItem As ProcessItem, VirusTotalEngineCount As Integer, showVirusTotalPanel As Boolean)
    ''' <summary>
    ''' Delegate used to update objects in UserPromot in a thread-safe manner
    ''' </summary>
    Public Delegate Sub UpdateUserPromptFormDelegate()
End Class
