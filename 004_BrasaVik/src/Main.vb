' Declares the program's main window as a designer-generated partial Windows Forms class, with its
' tray menu, notify icon, labels, picture boxes, timers and background workers. It also keeps
' state fields for defence status, a block count, the last mode and loading progress. The process
' handlers, help and mini prompt forms, and utility objects are held as fields for the rest of the
' class to share. Dispose tears the window down by releasing one process watcher and the service
' connection before the designer components and the base form.
#Region " Imports "

Imports System.Data.SQLite
Imports System.Threading

Imports System.Resources
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Management
Imports System.ServiceProcess
Imports System.ServiceModel

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Main
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Designer container for the form's components. Dispose closes the watcher and the service only
  ''' when this is set, so if it is Nothing that cleanup is skipped.
  ''' </summary>
  Private components As System.ComponentModel.IContainer
  Private ToolTip1 As System.Windows.Forms.ToolTip
  Private TrayContextMenu As System.Windows.Forms.ContextMenuStrip
  Private ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
  Private ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem4 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem5 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
  Private ToolStripMenuItem6 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem7 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem8 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem9 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem10 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripMenuItem11 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
  Private ToolStripMenuItem12 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
  Private ToolStripMenuItem13 As System.Windows.Forms.ToolStripMenuItem
  Private Label1 As System.Windows.Forms.Label
  Private ToolStripMenuItem14 As System.Windows.Forms.ToolStripMenuItem
  Private ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
  Private PictureBox1 As System.Windows.Forms.PictureBox
  Private Timer1 As System.Windows.Forms.Timer
  Private BackgroundWorker1 As System.ComponentModel.BackgroundWorker
  Private BackgroundWorker2 As System.ComponentModel.BackgroundWorker
  Private ToolStripMenuItem15 As System.Windows.Forms.ToolStripMenuItem
  Private PictureBox2 As System.Windows.Forms.PictureBox
  Private Timer2 As System.Windows.Forms.Timer
  Private NotifyIcon1 As System.Windows.Forms.NotifyIcon
  Private ToolStripMenuItem16 As System.Windows.Forms.ToolStripMenuItem

  '' The New Process Handler
  Dim Handler As BrasaVik.NewProcessHandler
  Dim HandlerXP As BrasaVik.NewProcessHandlerXP

  '' The thread handler
  Dim var_Thread As Threading.Thread

  '' Quick help form (How it works)
  Dim HIW As BrasaVik.HowItWorks

  '' Mini Prompt Access
  Public MiniPromptForm As BrasaVik.MiniPrompt

  Dim util As BrasaVik.Utilities
  Dim rx As BrasaVik.RegistryUtils

  Dim settingsPath As String

  '' Normally, Update Notifications will be displayed immediately
  '' However if the user dismisses the Update from the TimedPrompt
  '' it will be this true and the notification will not be displayed
  '' again until the session is restarted.

  '' The form is moving
  Dim Moving As Boolean

  '' The form is Minimising to the tray
  Dim Hiding As Boolean

  Dim BrasaVikActiveIcon As Image
  Dim BrasaVikDisabledIcon As Icon

  Dim BrasaVikActiveColor As Color

  '' Enable the flashing of icons
  Dim BrasaVikFlashIcons As Boolean

  Dim DefenceActive As Boolean
  Dim ThreatBlockCount As Integer
  Dim LastMode As VSMode
  Dim DefenceFirstDisabled As Boolean

  '' Interval to wait between informing user of DefTempDisabled.
  Dim DefenceReactivateInterval As Integer

  Dim VS_MetroStyle As Boolean
  Dim VS_TitlebarMetro As Boolean

  Dim VS_Loaded As Boolean

  Dim ProcessNewMode As VSMode

  ''' <summary>
  ''' Unlike Timer1 and Timer2, a System.Timers.Timer raises Elapsed on a thread-pool thread by
  ''' default, so any handler that touches controls must marshal back to the UI thread.
  ''' </summary>
  Dim modeTimer As System.Timers.Timer

  Dim ContinueLoading As Boolean
  Dim LoadTestCount As Integer

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        ' The comparison on SystemInfo.WindowsVersion decides which of the two watchers is
        ' disposed, and only that one is released here.
        If SystemInfo.WindowsVersion >= "" Then
          newProcessWatcher.Dispose()
        Else
          newProcessWatcherXP.Dispose()
        End If
        ' The service is closed inside the same guarded branch, so it stays open when Dispose runs
        ' with disposing set to False.
        BrasaVikService.Close()
        components.Dispose()
      End If
    Finally
      ' This runs in Finally so the base form is disposed even if disposing a watcher or closing
      ' the service throws.
      MyBase.Dispose(disposing)
    End Try
  End Sub

End Class
