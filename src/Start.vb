' Drives the main window of a desktop export tool that pulls QuickBooks tables using field choices
' stored in a local SQL Server Compact database. One shared connection is opened when the form
' loads, used by the export button to save and check field selections, and closed when the form
' closes. Export runs as a public state cycle: the button (or ExportResumed) locks the UI and sets
' isSyncUnderway. ExportCancelled or ExportComplete then unlock it, close any helper forms and, on
' completion, open the result viewers. Handlers check isLoading so that control events raised
' during startup do nothing.
Imports System.Data.SqlServerCe
Imports System.Windows.Forms

Public Class Start
    ''' <summary>
    ''' Set when an export starts and cleared by ExportCancelled and ExportComplete; while it is
    ''' true, FormClosing refuses to close the window.
    ''' </summary>
    Public isSyncUnderway As Boolean = False
    ''' <summary>
    ''' True only while Start_Load runs, so event handlers return at once instead of acting on
    ''' controls still being filled.
    ''' </summary>
    Dim isLoading As Boolean = False
    Dim LoadFailure As Boolean = False
    Dim ConnFailure As Boolean = False
    ''' <summary>
    ''' Records whether the connection settings form was opened from the export path (True) or from
    ''' the menu (False).
    ''' </summary>
    Public settingsFromSync As Boolean = False
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Single connection shared by this form, opened in Start_Load and closed in FormClosing; the
    ''' export click issues its commands on it.
    ''' </summary>
    Public ui_conn As New SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
    Private Sub Start_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Cancelling the close keeps the form alive while an export is running; the user must
        ' press Cancel first.
        If isSyncUnderway Then
            MessageBox.Show("IxbeBex is currently communicating with QuickBooks. Please click the 'Cancel' button to abort your export request then try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
            Exit Sub
        End If
        Try
            ui_conn.Close()
        Catch ex As Exception

        Finally
            ' Closing this window ends the application when it is the last open form. The check
            ' skips closes that Application.Exit itself triggered, so Exit is not called again
            ' from its own shutdown.
            If Application.OpenForms.Count <= 1 AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
                Application.Exit()
            End If
        End Try
    End Sub
    Private Sub Start_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        isLoading = True
        LBL_Status.Text = "Initializing ... "
        LBL_Status.Refresh()

        Dim ini As New sqlceCommand

        Try
            ui_conn.Open()
            ini.Connection = ui_conn
            ' Any failure in opening the connection or preparing the form lands in the Catch
            ' below.
            Call PrepStartLoad()
        Catch ex As Exception
            MessageBox.Show("IxbeBex encountered an error during startup and should be restarted. Should this issue persist, please notify Tech Support." & vbCrLf & vbCrLf & "Details: Initialization" & ex.Message.ToString & ".", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Exit Sub inside Catch still runs the Finally block, so the status label is cleared
            ' and the tabs are enabled even after a startup error.
            Exit Sub
        Finally
            LBL_Status.Text = ""
            LBL_Status.Refresh()
            ini.Dispose()
            TabControl1.Enabled = True
            isLoading = False
        End Try
    End Sub
    Private Sub BTN_Export_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_Export.Click
        If isLoading Then Exit Sub

        Dim hasErrors As Boolean = False
        Dim SubFieldCt As Object
        Dim SelectedItem1 As String = DDL_Target.SelectedItem.ToString
        ' Drop-down entries starting with "-" or "[" count as non-table placeholders, so an entry
        ' like "[Select]" is rejected before any database work.
        Select Case SelectedItem1.Chars(0)
            Case "-", "["
                MessageBox.Show("Please specify a table to export and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Case Else
                'do nothing, proceed
        End Select

        Dim ComChk As New sqlceCommand
        ComChk.Connection = ui_conn
        ' Only when the second tab is showing are the grid's checkbox states written back to
        ' Fields. On any other tab, the selections already stored for the table are used as they
        ' are.
        If TabControl1.SelectedIndex = 1 Then
            For Each row As DataGridViewRow In GRD_Fields.Rows
                ' Column 0 holds the include checkbox and column 1 holds the field name; rows with
                ' an empty name are skipped.
                Dim FieldSet As Boolean = row.Cells(0).Value.ToString
                Dim FieldName As String = row.Cells(1).Value.ToString
                If FieldName <> "" Then
                    ComChk.CommandText = "Update Fields Set IsIncluded = @IsIncluded Where FieldName = @FieldName AND FieldType = @FieldType"
                    ComChk.Parameters.Clear()
                    ' The flag is stored as the text produced by CStr, not as a bit value.
                    ComChk.Parameters.AddWithValue("@IsIncluded", CStr(FieldSet))
                    ComChk.Parameters.AddWithValue("@FieldName", FieldName)
                    ComChk.Parameters.AddWithValue("@FieldType", SelectedItem1)
                    ComChk.ExecuteNonQuery()
                End If
            Next
        End If

        ' Counts the fields included for the chosen table; for example, three ticked fields give 3
        ' and the export proceeds, while 0 stops it with a message.
        ComChk.CommandText = "SELECT Count(RowID) From Fields Where FieldType = @FieldType AND IsIncluded = 'TRUE'"
        ComChk.Parameters.Clear()
        ComChk.Parameters.AddWithValue("@FieldType", SelectedItem1)
        SubFieldCt = ComChk.ExecuteScalar
        ComChk.Dispose()
        ' A DBNull result is handled like an empty selection, with a separate advisory.
        If SubFieldCt IsNot DBNull.Value Then
            If CInt(SubFieldCt) = 0 Then
                hasErrors = True
                MessageBox.Show("Please review Field Settings to confirm that at least one field is included in your export request.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            hasErrors = True
            MessageBox.Show("Please open Export Options click the checkbox next to each field you wish include in your export from this QuickBooks table; at least one field must be included.", "IxbeBex Advisory", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        If hasErrors Then Exit Sub

        Dim qcswarn As Boolean = My.Settings.QBConOK
        ' Until the saved connection test has passed, the settings form is opened instead and the
        ' export stops. ExportResumed can start it later.
        If qcswarn = False Then
            MessageBox.Show("Please take a moment to setup and test your connection to QuickBooks." & vbCrLf & vbCrLf & "Tip: QuickBooks should be open before attempting a connection.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            settingsFromSync = True
            ConSettings.Show()
            Exit Sub
        End If

        ' Locks the tabs and the export button and enables Cancel before the export routine
        ' starts, then repaints so the status shows right away.
        TabControl1.Enabled = False
        LBL_Status.Text = "Status: Connecting to QuickBooks ... "
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        LBL_Status.Visible = True
        BTN_Export.Enabled = False
        BTN_Cancel.Enabled = True
        Me.Refresh()

        isSyncUnderway = True
        Call StartFireExport()
    End Sub
    ''' <summary>
    ''' Repeats the export button's UI setup without its field checks. It returns silently when the
    ''' connection still isn't confirmed.
    ''' </summary>
    Public Sub ExportResumed()
        Dim qcswarn As Boolean = My.Settings.QBConOK
        If qcswarn = False Then Exit Sub

        TabControl1.Enabled = False
        LBL_Status.Text = "Status: Connecting to QuickBooks ... "
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        LBL_Status.Visible = True
        BTN_Export.Enabled = False
        BTN_Cancel.Enabled = True
        Me.Refresh()

        isSyncUnderway = True
        Call StartFireExport()
    End Sub
    Public Sub ExportCancelled()
        isSyncUnderway = False
        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        LBL_Status.Visible = False
        BTN_Cancel.Enabled = False
        BTN_Export.Enabled = True
        TabControl1.Enabled = True

        Dim SyncSlide2_Open As Boolean = False
        ' Scanning OpenForms by name avoids touching the SyncSlide2 default instance unless it is
        ' open, because referencing it would create a new one.
        For Each frmx As Form In Application.OpenForms
            If frmx.Name.ToString = "SyncSlide2" Then
                SyncSlide2_Open = True
            End If
        Next
        If SyncSlide2_Open Then SyncSlide2.Close()
    End Sub
    Public Sub ExportComplete()
        isSyncUnderway = False
        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        LBL_Status.Visible = False
        BTN_Cancel.Enabled = False
        BTN_Export.Enabled = True
        TabControl1.Enabled = True

        Dim RecView1_Open As Boolean = False
        Dim RecView2_Open As Boolean = False
        Dim SyncSlide2_Open As Boolean = False
        For Each frmx As Form In Application.OpenForms
            ' The viewer names are compared in upper case, while SyncSlide2 is matched with exact
            ' case.
            If frmx.Name.ToString.ToUpper = "RECVIEW1" Then
                RecView1_Open = True
            End If
            If frmx.Name.ToString.ToUpper = "RECVIEW2" Then
                RecView2_Open = True
            End If
            If frmx.Name.ToString = "SyncSlide2" Then
                SyncSlide2_Open = True
            End If
        Next
        ' Any existing viewers are closed and then shown again, so each completed export opens
        ' fresh windows. The second viewer appears only when RB_IncludeItems is checked.
        If RecView1_Open Then RecView1.Close()
        If RecView2_Open Then RecView2.Close()
        If SyncSlide2_Open Then SyncSlide2.Close()

        RecView1.Show()
        If RB_IncludeItems.Checked Then RecView2.Show()
    End Sub
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        If isLoading Then Exit Sub
        Call StartTabChange()
    End Sub

    Private Sub BTN_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_Cancel.Click
        If isLoading Then Exit Sub

        ' The abort call comes before the UI reset. isSyncUnderway is not cleared here, so it
        ' stays as the abort routine leaves it.
        StartAbortExport()

        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        LBL_Status.Visible = False
        BTN_Cancel.Enabled = False
        BTN_Export.Enabled = True
        TabControl1.Enabled = True

        ' Reruns the routine the target drop-down's change handler uses, once the controls are
        ' unlocked.
        StartTargetChange()
    End Sub

    Private Sub DDL_Target_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDL_Target.SelectedIndexChanged
        If isLoading Then Exit Sub
        Call StartTargetChange()
    End Sub

    Private Sub UsersGuideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FSM_HelpGuide.Click
        UsersGuide.Show()
    End Sub
    Private Sub ConnectionSettingsToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FSM_ConSettings.Click
        If isLoading Then Exit Sub

        settingsFromSync = False
        ' Opened from the menu, so settingsFromSync is cleared to tell the settings form it is not
        ' part of an export.
        ConSettings.Show()
    End Sub
    Private Sub ExitIxbeBexToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FSM_Exit.Click
        ' Goes through FormClosing, so an export in progress blocks this exit as well.
        Me.Close()
    End Sub
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FSM_About.Click
        About.Show()
    End Sub
    Private Sub FSM_StartGuide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FSM_StartGuide.Click
        UsersGuide.Show()
    End Sub
    Private Sub OtherToolsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OtherToolsToolStripMenuItem.Click
        AnalysisKits.Show()

    End Sub
End Class
