''' <summary>
''' The Users Guide, opened from Start's Help menu.
''' </summary>
Public Class UsersGuideTests

    ''' <summary>
    ''' The guide opens from Start's Help menu on topic 0, the introduction, with no Next link, and
    ''' the body then walks topic 3 forward and back through its pages.
    ''' </summary>
    <Fact>
    Public Sub OpensOnTheIntroductionAndPagesThroughTopicThree()
        OnUi(Sub()
                 Dim start = TelvoTra.My.MyProject.Forms.Start
                 start.Show()
                 start.FSM_HelpGuide.PerformClick()
                 Dim guide = TelvoTra.My.MyProject.Forms.UsersGuide
                 Assert.True(WaitFor(Function() guide.Visible))
                 Assert.Equal(0, guide.ListBox1.SelectedIndex)
                 Assert.Equal("Introduction", guide.GroupBox1.Text)
                 Assert.False(guide.LNK_Next.Visible)
                 Assert.NotEmpty(guide.TextBox1.Text)

                 ' Choosing topic 3 loads its first page, and the Next link must appear and be
                 ' enabled, so this topic is expected to span several pages.
                 guide.ListBox1.SelectedIndex = 3
                 Dim firstPage As String = guide.TextBox1.Text
                 Assert.True(guide.LNK_Next.Visible AndAlso guide.LNK_Next.Enabled)
                 Assert.False(guide.LNK_Previous.Enabled)
                 Dim pages As New List(Of String) From {firstPage}
                 ' The loop stops when Next disables on the last page, so pages ends up with every
                 ' page's text, the first included.
                 While guide.LNK_Next.Enabled
                     ClickLink(guide.LNK_Next)
                     pages.Add(guide.TextBox1.Text)
                 End While
                 Assert.True(pages.Count > 1)
                 ' Equal counts before and after Distinct mean no page text repeats.
                 Assert.Equal(pages.Count, pages.Distinct().Count())
                 ' LBL_CurPage counts from zero, so four collected pages should leave the label at
                 ' "3".
                 Assert.Equal(CStr(pages.Count - 1), guide.LBL_CurPage.Text)
                 Assert.True(guide.LNK_Previous.Enabled)
                 ' Stepping back until Previous disables must land on page "0" with the first
                 ' page's text.
                 While guide.LNK_Previous.Enabled
                     ClickLink(guide.LNK_Previous)
                 End While
                 Assert.Equal(firstPage, guide.TextBox1.Text)
                 Assert.Equal("0", guide.LBL_CurPage.Text)
             End Sub)
    End Sub

End Class
