Public Class SyncSlide2

    ' The slide to show, 1 to 9, set by Mod1.StartFireExport before Show.
    Public curSlide As Integer

    Private Sub SyncSlide2_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OpenForms still counts this form while it closes, so a count of one means it is the last.
        ' Under Mono, Exit raises FormClosing again with ApplicationExitCall, which must not call
        ' Exit once more.
        If Application.OpenForms.Count <= 1 AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
            Application.Exit()
        End If
    End Sub

    Private Sub SyncSlide2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Slides 1 to 3 are Slide_GK, 4 to 6 Slide_MA and 7 to 9 Slide_TT.
        Dim slides() As Image = {My.Resources.Resources.Slide_GK_1, My.Resources.Resources.Slide_GK_2, My.Resources.Resources.Slide_GK_3, _
                                 My.Resources.Resources.Slide_MA_1, My.Resources.Resources.Slide_MA_2, My.Resources.Resources.Slide_MA_3, _
                                 My.Resources.Resources.Slide_TT_1, My.Resources.Resources.Slide_TT_2, My.Resources.Resources.Slide_TT_3}
        If curSlide >= 1 AndAlso curSlide <= 9 Then
            Img_Slide.BackgroundImage = slides(curSlide - 1)
        End If
    End Sub
End Class
