''' <summary>
''' Clicking Button1 closes this window through Me.Close, with no other action.
''' </summary>
Public Class AnalysisKits

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
