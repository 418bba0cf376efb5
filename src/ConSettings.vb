' Lets the user pick a connection name and a version entry, test a session through the QBFC10
' session manager, and keep the outcome in My.Settings. Load fills the form from saved settings,
' and the Save button is enabled only while QBConOK is True. The test handler opens and closes a
' real session, then saves the settings and enables Save on success, or clears QBConOK on failure.
' Save writes the settings again, closes the form and, when Start.settingsFromSync is set, resumes
' the waiting export. Both handlers map the dropdown index the same way, so the two mappings and
' the dropdown order must stay in step.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic

Public Class ConSettings

    Private Sub ConSettings_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' This form is still counted in OpenForms while it closes, so a count of one means it is
        ' the last form. Skipping ApplicationExitCall keeps Application.Exit from being called
        ' again while the application is already shutting down.
        If Application.OpenForms.Count <= 1 AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
            Application.Exit()
        End If

    End Sub

    Private Sub ConSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' When opened from the sync flow, the button continues that flow instead of only
            ' saving.
            If Start.settingsFromSync Then
                BTN_Save.Text = "Continue"
            Else
                BTN_Save.Text = "Save Settings"
            End If

            ' "Unspecified" is the stored marker for no saved name. The suggested default is
            ' "IxbeBex " followed by today's date in the current culture's short format.
            If My.Settings.QBAppName = "Unspecified" Then
                'Config app name not set
                TB_ConnName.Text = "IxbeBex " & Date.Now.ToShortDateString
            Else
                'Config app name set, load it
                TB_ConnName.Text = My.Settings.QBAppName
            End If

            ' Restores the dropdown selection recorded by the last successful test or save.
            DDL_Implementation.SelectedIndex = My.Settings.QBVersionIndex

            ' Save stays unavailable until a test has succeeded, either now or in an earlier run
            ' whose result was saved.
            If My.Settings.QBConOK = False Then
                Me.BTN_Save.Enabled = False
            Else
                Me.BTN_Save.Enabled = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub LNK_ConName_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LNK_ConName.LinkClicked
        MessageBox.Show("Your connection name represents the connection between IxbeBex and the selected Quickbooks company file. Following a successful connection, QuickBooks will list the provided connection name within Integrated Applications, where you can later modify connection permissions as required.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub BTN_TestConn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_TestConn.Click
        ' Only an empty name is rejected, so a name made of spaces passes.
        If TB_ConnName.Text = "" Then
            MessageBox.Show("Please specify a connection name in the textbox above and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' An index of -1 means nothing is selected, which would leave the mapping below without a
        ' release.
        If Me.DDL_Implementation.SelectedIndex < 0 Then
            MessageBox.Show("Please specify the version of QuickBooks you are currently using and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim ConnName As String
        Dim frameWorkOK As Boolean = False
        Dim connOK As Boolean = False

        'Disable button to prevent spam clicking
        Me.BTN_TestConn.Enabled = False
        ' Both buttons stay disabled during the test, and the result branches below decide which
        ' ones come back.
        Me.BTN_Save.Enabled = False

        'Set connection variables
        ConnName = TB_ConnName.Text.ToString()

        Dim qbRelease As String = Nothing
        Dim qbImplementation As Int16 = 0

        ' Turns the dropdown position into a release code and an implementation number. For
        ' example, index 5 gives "US" and 7, while index 7 gives "UK" and 6. This table must match
        ' the one in BTN_Save_Click.
        Select Case DDL_Implementation.SelectedIndex.ToString
            Case "0"
                qbRelease = "US"
                qbImplementation = 2
            Case "1"
                qbRelease = "US"
                qbImplementation = 3
            Case "2"
                qbRelease = "US"
                qbImplementation = 4
            Case "3"
                qbRelease = "US"
                qbImplementation = 5
            Case "4"
                qbRelease = "US"
                qbImplementation = 6
            Case "5"
                qbRelease = "US"
                qbImplementation = 7
            Case "6"
                qbRelease = "CA"
                qbImplementation = 6
            Case "7"
                qbRelease = "UK"
                qbImplementation = 6
        End Select

        'Test connection
        Try
            Dim sessionManager As New Interop.QBFC10.QBSessionManager
            Dim requestMsgSet As Interop.QBFC10.IMsgSetRequest = Nothing

            ' This flag is set only after the session manager is constructed. A failure while
            ' creating it leaves the flag False, which picks the framework-install message in the
            ' handler below.
            frameWorkOK = True 'App framework OK, has everything needed to get this far

            ' The message set is created but never sent, so the test depends on this call,
            ' OpenConnection and BeginSession all succeeding.
            requestMsgSet = sessionManager.CreateMsgSetRequest(qbRelease, qbImplementation, CType(0, Int16))

            ' The connection name passed here is the name the user typed.
            sessionManager.OpenConnection("", ConnName.ToString) 'Connect and name app
            ' If BeginSession fails, the connection is closed before the exception is rethrown, so
            ' the outer handler can report it without leaving the connection open.
            Try
                sessionManager.BeginSession("", Interop.QBFC10.ENOpenMode.omDontCare) 'Start user session
            Catch
                sessionManager.CloseConnection() 'Disconnect
                Throw
            End Try

            sessionManager.EndSession() 'Terminate user session
            sessionManager.CloseConnection() 'Disconnect

            ' Reached only after the session has ended and the connection has closed without an
            ' exception.
            connOK = True
        Catch ex As Exception
            ' frameWorkOK tells the two failure kinds apart: False means the interop object could
            ' not be created, and True means the connection or session failed.
            If frameWorkOK = False Then
                'Something's wrong with our Interop DLL... the QB framework is not installed or no longer works
                MessageBox.Show("IxbeBex requires an up-to-date QuickBooks connectivity framework (QuickBooks Foundation Class 10 or later). This framework enables integrated applications like IxbeBex to communicate with QuickBooks. Please take a moment to download and install the following file before continuing:" & vbCrLf & vbCrLf & "File: QBFC10_Installer" & vbCrLf & "Publisher: Intuit, Inc." & vbCrLf & "Download Size: 8mb" & vbCrLf & "Download Location: http://www.vendor.example/downloads/framework10.zip", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Me.BTN_Save.Enabled = False
                Me.BTN_TestConn.Enabled = True
            ElseIf connOK = False Then
                'Connection failure... could be an older Fx version, vendor changes, various mis-configuration issues
                MessageBox.Show("The following error prevented IxbeBex from connecting to QuickBooks:" & vbCrLf & vbCrLf & ex.Message.ToString, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Me.BTN_Save.Enabled = False
                Me.BTN_TestConn.Enabled = True
            End If

        End Try

        ' Success saves the same fields that Load and BTN_Save_Click read, so a later opening
        ' shows this name and version with Save enabled.
        If frameWorkOK = True And connOK = True Then
            'All test OK, save app settings
            Me.Refresh()

            My.Settings.QBConOK = True
            My.Settings.QBAppName = ConnName.ToString
            My.Settings.QBRelease = qbRelease.ToString
            My.Settings.QBImplementation = qbImplementation
            My.Settings.QBVersionIndex = Me.DDL_Implementation.SelectedIndex
            My.Settings.Save()

            Me.BTN_Save.Enabled = True

            If Start.settingsFromSync = True Then
                MessageBox.Show("Connection OK! Click 'Continue' to resume building your report.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            If Start.settingsFromSync = False Then
                MessageBox.Show("Connection OK! Click 'Save Settings' to continue.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' After a success, Test stays disabled for as long as this form remains open.
            Me.BTN_TestConn.Enabled = False
        Else
            'Test failed, restore UI
            Me.Refresh()
            Me.BTN_TestConn.Enabled = True
            ' Clearing QBConOK means Save starts disabled the next time the form loads.
            My.Settings.QBConOK = False
            My.Settings.Save()
            Me.BTN_Save.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Exit Try still runs Finally, but the dialog only closes and a waiting export only resumes
    ''' once the checks below pass.
    ''' </summary>
    Private Sub BTN_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_Save.Click
        ' The Finally block uses this flag, so the form closes only when both input checks have
        ' passed.
        Dim inputOK As Boolean = False
        Try
            If TB_ConnName.Text = "" Then
                MessageBox.Show("Please specify a connection name in the textbox above and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Try
            End If

            If Me.DDL_Implementation.SelectedIndex < 0 Then
                MessageBox.Show("Please specify the version of QuickBooks you are currently using and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Try
            End If

            ' This is set before the mapping and saving. An exception after this point is
            ' swallowed by the handler below, and Finally still closes the form.
            inputOK = True

            'Set connection variables
            Dim ConnName As String = TB_ConnName.Text.ToString()

            Dim qbRelease As String = Nothing
            Dim qbImplementation As Int16 = 0

            Select Case DDL_Implementation.SelectedIndex.ToString
                Case "0"
                    qbRelease = "US"
                    qbImplementation = 2
                Case "1"
                    qbRelease = "US"
                    qbImplementation = 3
                Case "2"
                    qbRelease = "US"
                    qbImplementation = 4
                Case "3"
                    qbRelease = "US"
                    qbImplementation = 5
                Case "4"
                    qbRelease = "US"
                    qbImplementation = 6
                Case "5"
                    qbRelease = "US"
                    qbImplementation = 7
                Case "6"
                    qbRelease = "CA"
                    qbImplementation = 6
                Case "7"
                    qbRelease = "UK"
                    qbImplementation = 6
            End Select

            'Save connection
            My.Settings.QBConOK = True
            My.Settings.QBAppName = ConnName.ToString
            My.Settings.QBRelease = qbRelease.ToString
            My.Settings.QBImplementation = qbImplementation
            My.Settings.QBVersionIndex = Me.DDL_Implementation.SelectedIndex
            My.Settings.Save()
            
        Catch ex As Exception

        Finally
            If inputOK Then
                ' The form closes first, and only then does a waiting sync export resume.
                Me.Close()
                If Start.settingsFromSync = True Then
                    Start.ExportResumed()
                End If
            End If
        End Try

    End Sub
End Class
