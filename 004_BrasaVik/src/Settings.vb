' Holds the designer-side half of the Settings window, a Windows Forms Form subclass whose private
' fields are the check boxes, numeric spinners, text boxes, panels, grids, context menus, track
' bar and buttons that make up the settings screen. Its Dispose override first releases the
' designer's component container and then hands off to the base Form. Every control field is
' Private, so only members of this partial class can reach them. The public _Main field is the
' form's only link to a Main instance. A few plain fields at the end keep state between event
' handlers: a grid hit-test result, a path string, a column index, a row/column pair and two
' flags.
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes MyBase.Dispose run even if disposing the container throws, so the
        ' form's window handle and child controls are still released on that path.
        Try
            ' disposing is True only on an explicit Dispose call. When it is False, on the
            ' finalizer path, other managed objects may already be finalized, so the container is
            ' left alone. The Nothing check covers a form whose container was never created, which
            ' would otherwise raise a NullReferenceException here.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The same disposing flag is passed through so Form releases its unmanaged resources
            ' on both paths and its managed ones only on the explicit path.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Control fields are declared without WithEvents, so no method can attach to their events
    ''' through a Handles clause. Each event a handler needs must be wired with AddHandler, and a
    ''' control that is never instantiated stays Nothing.
    ''' </summary>
    Private ChkPush As CheckBox
    Private NumLogCount As NumericUpDown
    Private NumLogInterval As NumericUpDown
    Private ChkIgnoreList As CheckBox
    Private ChkRunStartup As CheckBox
    Private ChkPB As CheckBox
    Private BtnZoomPB As Button
    Private ChkGoverned As CheckBox
    Private ChkVistaSize As CheckBox
    Private BtnOpenProg As Button
    Private Button1 As Button
    Private NumTaskScanInterval As NumericUpDown
    Private ChkTrayScanning As CheckBox
    Private ChkTrayUpdating As CheckBox
    Private ChkTrayUpdate As CheckBox
    Private Button2 As Button
    Private LblDBFName As Label
    Private LblDBFDescript As Label
    Private LblDBFDate As Label
    Private LblListType1 As Label
    Private LblFPID As Label
    Private LblListname1 As Label
    Private LblListname2 As Label
    Private TxtFName As TextBox
    Private TxtDescript As TextBox
    Private TxtDate As TextBox
    Private Label1 As Label
    Private Label2 As Label
    Private Label3 As Label
    Private ChkAddWB As CheckBox
    Private ChkAddBB As CheckBox
    Private ChkAddGL As CheckBox
    Private ChkAddML As CheckBox
    Private LblListTypes As Label
    Private LblWB As Label
    Private LblBB As Label
    Private ChkWhitelist As CheckBox
    Private ChkBlacklist As CheckBox
    Private ChkGraylist As CheckBox
    Private BtnBlackAllow As Button
    Private BtnBlackDeny As Button
    Private Button3 As Button
    Private Button4 As Button
    Private LblChild4 As Label
    Private BtnGrayDenySelfDestruct As Button
    Private BtnMalwareDeleteCurrentTask As Button
    Private TxtView As TextBox
    Private TextBox1 As TextBox
    Private TextBox2 As TextBox
    Private BtnRoamingAllow As Button
    Private BtnRoamingDeny As Button
    ''' <summary>
    ''' Panels act as containers: controls added to a panel's Controls collection move, hide and
    ''' disable together with it. Setting Visible or Enabled on one of these panels therefore
    ''' affects every child at once.
    ''' </summary>
    Private PnlRoaming As Panel
    Private PnlBlack As Panel
    Private PnlMalware As Panel
    Private PnlWhite As Panel
    Private PnlGray As Panel
    Private BtnWhiteDeleteAllow As Button
    Private BtnMalwareUnloadDelete As Button
    Private BtnGrayDenyUnload As Button
    Private BtnGrayAllowBlock As Button
    Private BtnGrayAllowUnblock As Button
    Private BtnGrayAllowRun As Button
    Private BtnGrayDenyDelete As Button
    Private BtnGrayDenyBlock As Button
    Private Button5 As Button
    Private Button6 As Button
    Private Button7 As Button
    Private PnlTrayRunning As Panel
    Private LblService As Label
    Private PnlTrayUpdate As Panel
    Private BtnDownloadDBF As Button
    Private BtnCheckDBF As Button
    Private Panel3 As Panel
    Private Label4 As Label
    Private TxtNewVersion As TextBox
    Private TxtCurrentVersion As TextBox
    Private TxtNewDBF As TextBox
    Private TxtcurrentDBF As TextBox
    Private Label5 As Label
    Private Label6 As Label
    Private TextBox3 As TextBox
    Private TextBox4 As TextBox
    Private TextBox5 As TextBox
    Private TextBox6 As TextBox
    Private ChkHistoryTask As CheckBox
    Private ChkHistoryAdmin As CheckBox
    Private ChkHistoryLogin As CheckBox
    Private ChkHistoryOnedrive As CheckBox
    Private ChkHistoryWindeflt As CheckBox
    Private ChkHistoryControl As CheckBox
    Private ChkHistoryVistaUAC As CheckBox
    Private ChkHistoryUNCPath As CheckBox
    Private ChkHistoryAutorunAdd As CheckBox
    Private ChkHistoryAutorunChange As CheckBox
    Private ChkHistoryAutorunStatup As CheckBox
    Private ChkHistoryService As CheckBox
    Private BtnClearHistory As Button
    Private BtnDeleteHistoryEntry As Button
    Private LblLogs As Label
    Private TxtUserlog As TextBox
    Private LblTraycolor As Label
    Private Label7 As Label
    Private TxtLogPath As TextBox
    Private TxtHistoryFName As TextBox
    Private LblHistoryPath As Label
    Private BtnHistoryFolder As Button
    Private Label8 As Label
    Private Panel4 As Panel
    Private Label9 As Label
    Private Label10 As Label
    Private Label11 As Label
    Private Label12 As Label
    Private Label13 As Label
    Private Label14 As Label
    Private BtnLogFolder As Button
    Private Label15 As Label
    Private Label16 As Label
    Private TextBox7 As TextBox
    Private Label17 As Label
    Private Label18 As Label
    Private BtnClearFullHistory As Button
    Private TextBox8 As TextBox
    Private BtnExportFullHistory As Button
    Private BtnHideService As Button
    Private ChkHistoryLogins As CheckBox
    Private ChkHistoryLogoffs As CheckBox
    Private Panel5 As Panel
    Private Label19 As Label
    Private Label20 As Label
    Private BtnStartService As Button
    Private Button8 As Button
    Private PictureBox1 As PictureBox
    Private ChkHistoryFlows As CheckBox
    Private PictureBox2 As PictureBox
    Private Label21 As Label
    Private Label22 As Label
    Private CheckBox3 As CheckBox
    Private CheckBox4 As CheckBox
    Private CheckBox5 As CheckBox
    Private CheckBox6 As CheckBox
    Private CheckBox7 As CheckBox
    Private CheckBox8 As CheckBox
    Private CheckBox9 As CheckBox
    Private ChkVREnable As CheckBox
    Private Panel6 As Panel
    Private Button9 As Button
    ''' <summary>
    ''' A DataGridView.HitTest call on a grid like this returns the same HitTestInfo type that is
    ''' kept in Menu6CellClick below, so a hit on this grid can be stored there.
    ''' </summary>
    Private DGViewVR As DataGridView
    ''' <summary>
    ''' A ContextMenuStrip only appears for a control whose ContextMenuStrip property is set to it,
    ''' or when its Show method is called. The menu item fields below belong to a strip only after
    ''' they are added to its Items collection.
    ''' </summary>
    Private VRMenu As ContextMenuStrip
    Private CMenu As ContextMenuStrip
    Private ToSysToolStripMenuItem As ToolStripMenuItem
    Private VreMenuEnableToolStripMenuItem As ToolStripMenuItem
    Private VreMenuDisableToolStripMenuItem As ToolStripMenuItem
    Private VreMenuExceptionToolStripMenuItem As ToolStripMenuItem
    Private DGViewVRE As DataGridView
    Private ExceptionsOffToolStripMenuItem As ToolStripMenuItem
    Private ExceptionsOnToolStripMenuItem As ToolStripMenuItem
    Private ExmenuMenu As ContextMenuStrip
    Private ExmenuRemoveToolStripMenuItem As ToolStripMenuItem
    Private ToolStripMenuItem1 As ToolStripMenuItem
    Private ToolStripMenuItem2 As ToolStripMenuItem
    Private ToolStripMenuItem3 As ToolStripMenuItem
    ''' <summary>
    ''' A DataGridViewTextBoxColumn belongs to whichever grid's Columns collection it is added to.
    ''' The field name alone does not tie a column to a particular grid, and one column instance can
    ''' be in only one grid at a time.
    ''' </summary>
    Private VRVColumn As DataGridViewTextBoxColumn
    Private BtnVREAllow As Button
    Private BtnVREDeny As Button
    Private BtnVRAllow As Button
    Private BtnToSystem As Button
    Private BtnVRDeny As Button
    Private Button10 As Button
    Private LblVRUpdate As Label
    Private Button11 As Button
    Private Button12 As Button
    Private Button13 As Button
    ''' <summary>
    ''' NumericUpDown.Value is a Decimal bounded by Minimum and Maximum, which default to 0 and 100.
    ''' Assigning a value outside that range throws ArgumentOutOfRangeException, so values loaded
    ''' from storage need to be clamped first.
    ''' </summary>
    Private NumVRUpdate As NumericUpDown
    Private ChkVREAllow As CheckBox
    Private CheckBox10 As CheckBox
    Private LblVRChance As Label
    ''' <summary>
    ''' TrackBar.Value is an Integer between Minimum and Maximum, which default to 0 and 10. An
    ''' out-of-range assignment throws ArgumentOutOfRangeException, just as it does for the numeric
    ''' spinners.
    ''' </summary>
    Private TracVRChance As TrackBar
    Private LblVRChanceB As Label
    Private ChkVRenableScans As CheckBox
    Private LblVRExceptions As Label
    Private BtnVRExceptionsAdd As Button
    Private BMenu6 As ContextMenuStrip
    Private AddAllowByHash As ToolStripMenuItem
    Private DenyBH As ContextMenuStrip
    Private DenyByHash As ToolStripMenuItem
    Private AllowByHash As ContextMenuStrip
    Private AllowUnBH As ToolStripMenuItem
    Private DenyMenu As ContextMenuStrip
    Private DenyDeleteOnReboot As ToolStripMenuItem
    Private PnlVREerror As Panel
    Private Panel7 As Panel
    Private DgviewVREerror As DataGridView
    Private DgviewVREerror1 As DataGridView
    Private VREerrorColumn As DataGridViewTextBoxColumn
    Private VRErrroColumn1 As DataGridViewTextBoxColumn
    Private VRErrroColumn As DataGridViewTextBoxColumn
    Private VREerrorColumn1 As DataGridViewTextBoxColumn
    Private Column1 As DataGridViewTextBoxColumn
    Private Column2 As DataGridViewTextBoxColumn
    Private Column3 As DataGridViewTextBoxColumn
    Private Column4 As DataGridViewTextBoxColumn
    Private Column5 As DataGridViewTextBoxColumn
    Private Column6 As DataGridViewTextBoxColumn
    Private Column7 As DataGridViewTextBoxColumn
    Private Column8 As DataGridViewTextBoxColumn
    Private Label23 As Label
    Private BtnVREeAdd As Button
    Private BtnVREeRefresh As Button
    Private CheckBox11 As CheckBox
    Private BtnVREeClear As Button
    Private TxtVRE As TextBox
    Private TextBox9 As TextBox
    Private TextBox10 As TextBox
    Private TextBox11 As TextBox
    Private Label24 As Label
    Private CheckBox12 As CheckBox
    Private Label25 As Label
    Private BtnVREeComplete As Button
    Private Label26 As Label
    Private NumHistoryAge As NumericUpDown
    Private CheckBox13 As CheckBox
    Private CheckBox14 As CheckBox
    Private Label27 As Label
    Private CheckBox15 As CheckBox
    Private CheckBox16 As CheckBox
    Private CheckBox17 As CheckBox
    Private CheckBox18 As CheckBox
    Private CheckBox19 As CheckBox
    Private CheckBox20 As CheckBox
    Private CheckBox21 As CheckBox
    Private CheckBox22 As CheckBox
    Private CheckBox23 As CheckBox
    Private CheckBox24 As CheckBox
    Private Button14 As Button
    Private CheckBox25 As CheckBox
    Private CheckBox26 As CheckBox
    Private CheckBox27 As CheckBox

    ''' <summary>
    ''' The field is Public and not ReadOnly, so any code holding this form can replace it. It is
    ''' Nothing until assigned, and any member that dereferences it needs the assignment to happen
    ''' first.
    ''' </summary>
    Public _Main As Main

    ''' <summary>
    ''' A class-level Dim is Private. HitTestInfo gives RowIndex and ColumnIndex, and each is -1
    ''' when the point is not over a cell; a click on the column header, for example, yields
    ''' RowIndex -1. Keeping it in a field keeps the hit location available after the event that
    ''' produced it has returned.
    ''' </summary>
    Dim Menu6CellClick As DataGridView.HitTestInfo
    ''' <summary>
    ''' Starts as Nothing rather than a path, so the first reader sees no earlier value.
    ''' </summary>
    Dim Lastpath As String
    ''' <summary>
    ''' Defaults to 0, which is also the index of a grid's first column, so an unset value looks the
    ''' same as column 0.
    ''' </summary>
    Dim VRELastCol As Integer
    ''' <summary>
    ''' Both flags default to False and hold their value across events until code resets them.
    ''' </summary>
    Dim vreAllowSwitch As Boolean
    Dim vreuserConfirm As Boolean
    ''' <summary>
    ''' This pair starts at 0,0, which is the top-left cell of any grid with at least one row and
    ''' column, so an unset position looks the same as that cell.
    ''' </summary>
    Dim currentcolumn As Integer
    Dim currentrow As Integer

End Class
