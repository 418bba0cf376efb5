' Gates program startup behind a one-time agreement acknowledgement that is tied to this machine's
' processor. On load, the form stays hidden while it reads the stored host processor and the
' acceptance flag from the Startup table's OpenMode row. It then reads the local processor id
' through WMI. If the stored host is "Undefined" or matches, and acceptance is already recorded,
' it shows Start and closes itself; otherwise it becomes visible. Continue writes the local id and
' acceptance back through the connection opened in Load.
Imports System.Data.SqlServerCe
Imports System.Management

Public Class Reg_EULA
    ''' <summary>
    ''' Opened once in Load and kept open so the Continue handler can reuse it; it is released only
    ''' when the form closes.
    ''' </summary>
    Dim temp_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = <password>")
    ''' <summary>
    ''' Filled in Load and stored by Continue, so the value written is the one detected when the
    ''' form loaded.
    ''' </summary>
    Dim thisCPU As String = ""
    Dim ToBeClosed As Boolean = False

    Private Sub Reg_EULA_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            temp_conn.Close()
            temp_conn.Dispose()
        Catch

        Finally
            ' Ends the application only when this is the last open form and the close did not come
            ' from Application.Exit, so closing after Start.Show leaves Start running.
            If Application.OpenForms.Count <= 1 AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
                Application.Exit()
            End If
        End Try

    End Sub

    Private Sub CB_Acknowledge_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Acknowledge.CheckedChanged
        ' Continue works only while the box is checked; Load clears the box, so the button starts
        ' disabled.
        If CB_Acknowledge.Checked = True Then
            BTN_Continue.Enabled = True
        Else
            BTN_Continue.Enabled = False
        End If
    End Sub

    Private Sub BTN_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_Cancel.Click
        Me.Close()
    End Sub

    Private Sub Reg_EULA_Load_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stays hidden until the checks decide whether the agreement must be shown at all.
        Me.Visible = False
        Dim CMD_Main As New SqlCeCommand

        Dim Subtitute_Licensing As Boolean = False
        Dim OpenInOpposedMode As Boolean = False
        Dim MultiUse_License As Boolean = False

        OpenInOpposedMode = False
        BTN_Continue.Enabled = False
        BTN_Cancel.Enabled = True
        CB_Acknowledge.Checked = False
        CB_Acknowledge.Select()

        'Retrieve LicenseAssigned from startup
        Dim LicensingApproved As Boolean = False
        Dim HostCPU As String = ""


        Try
            temp_conn.Open()
            CMD_Main.Connection = temp_conn
            CMD_Main.CommandText = "SELECT HostCPU From Startup Where ConfigName = 'OpenMode'"
            ' Both values come from the single OpenMode row; any failure here, including opening
            ' the database, leads to an error message and the form closing.
            HostCPU = CMD_Main.ExecuteScalar
            CMD_Main.CommandText = "SELECT IsEULAok From Startup Where ConfigName = 'OpenMode'"
            LicensingApproved = CMD_Main.ExecuteScalar
            Subtitute_Licensing = False
        Catch ex As Exception
            Subtitute_Licensing = True
        Finally
            CMD_Main.Dispose()
        End Try

        If Subtitute_Licensing = True Then
            MessageBox.Show("IxbeBex encountered an error while attempting to connect to its backend database. Should this problem persist, please reinstall IxbeBex.", "IxbeBex Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ToBeClosed = True
            ' Skips processor detection; ToBeClosed is True, so the form closes without ever being
            ' shown.
            GoTo SkipLicensingOver
        End If


        'Get this machine's Processor info 
        thisCPU = "0000000000000000"
        Try
            Dim searcher As New ManagementObjectSearcher( _
                   "Select ProcessorId From Win32_Processor")
            Dim queryCollection As ManagementObjectCollection = searcher.Get()
            Dim m As ManagementObject
            ' Takes the first processor reporting a non-empty id other than "Not Applicable"; if
            ' none does, the preset value stays.
            For Each m In queryCollection
                If Not m("ProcessorID") Is Nothing Then
                    If Not m("ProcessorID").ToString = "" Then
                        If Not m("ProcessorID").ToString = "Not Applicable" Then
                            thisCPU = m("ProcessorID").ToString
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch
            ' On a WMI failure, this fixed value is compared and stored just like a detected id.
            thisCPU = "EEEEEEEEEEEEEEEE"
        End Try


        ' Example: with "Undefined" stored and acceptance True, Start opens directly; with a
        ' stored id differing from thisCPU, the agreement is shown even though IsEULAok is True.
        If HostCPU = "Undefined" Then
            OpenInOpposedMode = False
        Else
            If Not HostCPU = thisCPU Then
                OpenInOpposedMode = True
            End If
        End If


        If OpenInOpposedMode = True Then
            ToBeClosed = False
        Else
            If LicensingApproved = True Then
                Start.Show()
                ToBeClosed = True
            End If
        End If

SkipLicensingOver:
        If ToBeClosed = True Then
            ' Close is queued with BeginInvoke so it runs after the Load handler returns, rather
            ' than during form creation.
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
        Else
            Me.Visible = True
        End If

    End Sub

    Private Sub BTN_Continue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_Continue.Click
        Dim CMD_Main As New SqlCeCommand
        Try
            CMD_Main.Connection = temp_conn
            ' Records this processor and the acceptance, so a later Load on the same processor
            ' skips the agreement. If the update throws, the form stays open and Start is not
            ' shown.
            CMD_Main.CommandText = "Update Startup Set HostCPU = @HostCPU, IsEULAok = 'True' Where ConfigName = 'OpenMode'"
            CMD_Main.Parameters.AddWithValue("@HostCPU", thisCPU)
            CMD_Main.ExecuteNonQuery()
            Start.Show()
            Me.Close()

        Catch ex As Exception

        Finally
            CMD_Main.Dispose()
        End Try
    End Sub
End Class
