Public Class About

    Private Sub About_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OpenForms still counts this form while it closes, so a count of one means it is the last.
        ' Under Mono, Exit raises FormClosing again with ApplicationExitCall, which must not call
        ' Exit once more.
        If Application.OpenForms.Count <= 1 AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
            Application.Exit()
        End If
    End Sub

    Private Sub About_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LBL_Name.Text = My.Application.Info.ProductName
        LBL_Version.Text = "Version " & My.Application.Info.Version.ToString
        Me.Text = "About " & My.Application.Info.ProductName
    End Sub

    Private Sub BTN_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_OK.Click
        Me.Close()
    End Sub
End Class
