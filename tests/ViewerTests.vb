''' <summary>
''' The record views opened at the end of an export, the slides shown every
''' third export, and Help > About and Other Tools.
''' </summary>
Public Class ViewerTests

    ''' <summary>
    ''' Exports a table over the sample's date span and waits for the export to end with RecView1
    ''' open.
    ''' </summary>
    Private Sub Export(start As TelvoTra.Start, table As String, Optional lineItems As Boolean = False)
        ' The fixed dates span the sample data, and the line-items option is set only when asked
        ' for.
        start.DDL_Target.SelectedItem = table
        start.DTP_Start.Value = #1/1/2026#
        start.DTP_End.Value = #6/30/2026#
        If lineItems Then start.RB_IncludeItems.Checked = True
        start.BTN_Export.PerformClick()
        ' The export runs while isSyncUnderway is true; once it ends, RecView1 must be among the
        ' open forms.
        Assert.True(WaitFor(Function() Not start.isSyncUnderway))
        Assert.NotNull(OpenForm("RecView1"))
    End Sub

    ''' <summary>
    ''' The rows the grid shows, each as the texts of its cells.
    ''' </summary>
    Private Function GridRows(view As TelvoTra.RecView1) As List(Of String())
        ' Cells with no value become "", and rows come in grid order, so the filter and CSV checks
        ' can compare strings.
        Return view.DataGridView1.Rows.Cast(Of DataGridViewRow) _
            .Select(Function(r) r.Cells.Cast(Of DataGridViewCell).Select(Function(c) If(c.Value Is Nothing, "", c.Value.ToString)).ToArray()).ToList()
    End Function

    ''' <summary>
    ''' The grid shows its table's rows with RowID hidden; the filter keeps the rows in which some
    ''' column contains the text (as SQL's LIKE, without regard to case), and clearing it shows all.
    ''' </summary>
    Private Sub CheckGridAndFilter(view As TelvoTra.RecView1, table As String, text As String)
        Assert.Equal("RowID", view.DataGridView1.Columns(0).Name)
        Assert.False(view.DataGridView1.Columns(0).Visible)
        Dim all = GridRows(view)
        ' Both sides go through CLng so the count from Scalar compares as the same type as the
        ' grid's row count.
        Assert.Equal(CLng(Scalar("SELECT Count(*) From " & table)), CLng(all.Count))
        ' The first cell of each row, the hidden RowID, identifies the rows expected to match a
        ' case-insensitive substring search over all cells.
        Dim expected = all.Where(Function(r) r.Any(Function(c) c.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0)).Select(Function(r) r(0)).ToList()
        ' The text must match some rows but not all, so the filter visibly narrows the grid; with
        ' 10 rows, 1 to 9 matches pass.
        Assert.InRange(expected.Count, 1, all.Count - 1)

        ' Setting the text alone applies the filter, and the remaining RowIDs must equal the
        ' expected ones in the same order.
        view.TB_MajorFilter1.Text = text
        Assert.Equal(expected, GridRows(view).Select(Function(r) r(0)).ToList())
        view.TB_MajorFilter1.Text = ""
        Assert.Equal(all.Count, GridRows(view).Count)
    End Sub

    <Fact>
    Public Sub RecView1ListsAndFiltersExportResultsAndSavesThemForExcel()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Export(start, "Classes")
                 Dim view = TelvoTra.My.MyProject.Forms.RecView1
                 CheckGridAndFilter(view, "ExportResults", "Class B")

                 ' A GUID in "N" form keeps the temporary file name unique between runs, and
                 ' Finally deletes the file.
                 Dim target As String = Path.Combine(Path.GetTempPath(), "ViewerTests_" & Guid.NewGuid().ToString("N") & ".csv")
                 Try
                     Dim shown = Answering(Sub()
                                               SaveAs(target, Sub() ClickLink(view.LinkLabel1))
                                           End Sub)
                     ' The save must finish with nothing collected in shown.
                     Assert.Empty(shown)
                     Dim lines = File.ReadAllLines(target)
                     ' Every column name, hidden RowID included, is followed by a comma, so
                     ' columns RowID and Name give the header "RowID,Name,".
                     Dim columns = view.DataGridView1.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.Name & ",")
                     Assert.Equal(String.Concat(columns), lines(0))
                     ' Each data line is the row's cell texts, each followed by a comma, in grid
                     ' order.
                     Assert.Equal(GridRows(view).Select(Function(r) String.Concat(r.Select(Function(c) c & ","))), lines.Skip(1))

                     ' The last Excel application must have opened the saved file with one sheet
                     ' row per CSV line, maximized, with the header row frozen and columns fitted.
                     Dim excel = Microsoft.Office.Interop.Excel.ApplicationClass.Last
                     Assert.NotNull(excel)
                     Assert.Equal(target, excel.FileName)
                     Assert.Equal(lines.Length, excel.Sheet.Rows.Count)
                     Assert.True(excel.Visible AndAlso excel.ScreenUpdating)
                     Assert.Equal(Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized, excel.WindowState)
                     Assert.Equal(1, excel.FrozenRows)
                     Assert.True(excel.Sheet.ColumnsFitted)
                     ' After the save, the link shows its usual text and can be clicked again.
                     Assert.Equal("Export to CSV/Excel", view.LinkLabel1.Text)
                     Assert.True(view.LinkLabel1.Enabled)
                 Finally
                     File.Delete(target)
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub AnExportWithLineItemsOpensRecView2OnLineItemResults()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Export(start, "Invoices", True)
                 ' RecView2 is polled for because it may open only after RecView1.
                 Assert.True(WaitFor(Function() OpenForm("RecView2") IsNot Nothing))
                 Dim lines = TelvoTra.My.MyProject.Forms.RecView2
                 ' The ItemName column marks this grid as the line-item results.
                 Assert.True(lines.DataGridView1.Columns.Contains("ItemName"))
                 CheckGridAndFilter(lines, "LineItemResults", "Service B")
             End Sub)
    End Sub

    <Fact>
    Public Sub EveryThirdExportShowsTheNextSlideAndTheCountStartsAgainAfter27()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Dim slides As New List(Of Integer)
                 ' The slide opens when the export starts and Start closes it when the export ends.
                 Dim exportAndWatch = Sub()
                                          start.BTN_Export.PerformClick()
                                          Dim slide = OpenForm("SyncSlide2")
                                          If slide IsNot Nothing Then slides.Add(CType(slide, TelvoTra.SyncSlide2).curSlide)
                                          Assert.True(WaitFor(Function() Not start.isSyncUnderway))
                                          Assert.Null(OpenForm("SyncSlide2"))
                                      End Sub
                 start.DDL_Target.SelectedItem = "Classes"
                 For i As Integer = 1 To 3
                     exportAndWatch()
                 Next
                 ' Three exports show exactly one slide, numbered 1, and leave QBTick at 3.
                 Assert.Equal({1}, slides)
                 Assert.Equal(3, TelvoTra.My.MySettings.Default.QBTick)

                 ' With QBTick at 26, the next export is the 27th and shows slide 9 (27 / 3), and
                 ' the one after shows none and resets QBTick to 0.
                 TelvoTra.My.MySettings.Default.QBTick = 26
                 exportAndWatch()
                 Assert.Equal({1, 9}, slides)
                 exportAndWatch()
                 Assert.Equal({1, 9}, slides)
                 Assert.Equal(0, TelvoTra.My.MySettings.Default.QBTick)
                 Assert.NotNull(OpenForm("RecView1"))
             End Sub)
    End Sub

    <Fact>
    Public Sub HelpOpensAboutAndOtherTools()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 start.FSM_About.PerformClick()
                 Dim about = TelvoTra.My.MyProject.Forms.About
                 Assert.True(WaitFor(Function() about.Visible))
                 ' The logo is checked only by the size of its image against the resource.
                 Assert.Equal(TelvoTra.My.Resources.Resources.ddLogo2_w2.Size, about.Img_Logo.BackgroundImage.Size)
                 ' The label must read "Version " followed by the version of the assembly that
                 ' holds About.
                 Assert.Equal("Version " & GetType(TelvoTra.About).Assembly.GetName().Version.ToString(), about.LBL_Version.Text)
                 about.BTN_OK.PerformClick()
                 Assert.True(WaitFor(Function() OpenForm("About") Is Nothing))
                 Assert.True(start.Visible)

                 start.OtherToolsToolStripMenuItem.PerformClick()
                 Assert.True(WaitFor(Function() OpenForm("AnalysisKits") IsNot Nothing))
             End Sub)
    End Sub

    ''' <summary>
    ''' Runs body while a timer answers the save dialog (under Mono a modal form in OpenForms) as a
    ''' user does: the file name typed into its name box, then Save.
    ''' </summary>
    Private Sub SaveAs(fileName As String, body As Action)
        ' answered makes sure the dialog is handled only once, since the timer keeps ticking until
        ' it is disposed.
        Dim answered As Boolean = False
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' The dialog is found as a visible open form whose type name is
                                   ' "DialogForm".
                                   Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "DialogForm" AndAlso f.Visible)
                                   If dialog Is Nothing OrElse answered Then Exit Sub
                                   answered = True
                                   ' The name box is the ComboBox that already holds the proposed
                                   ' name "IxbeBex_Records.csv".
                                   Dim nameBox = Descendants(dialog).OfType(Of ComboBox).First(Function(c) c.Text = "IxbeBex_Records.csv")
                                   nameBox.Text = fileName
                                   ' Clicking the dialog's AcceptButton saves, as pressing Enter
                                   ' would.
                                   CType(dialog.AcceptButton, Button).PerformClick()
                               End Sub
        timer.Start()
        Try
            ' Ticks are handled while the dialog's modal message loop runs inside body.
            body()
        Finally
            ' Disposing in Finally stops the timer even when body throws.
            timer.Dispose()
        End Try
        Assert.True(answered, "No save dialog was shown.")
    End Sub

    Private Function Descendants(parent As Control) As IEnumerable(Of Control)
        ' Depth first, each child is followed by its own descendants, and parent itself is left
        ' out.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

End Class
