' Shows every row of one SQL Server Compact table in a grid, filters the rows as the user types,
' and exports the shown rows to a CSV file that Excel then opens. Load and the filter handler
' share one DataSet whose "temp" table is bound to the grid, and each refill empties that table
' before rebinding it. The export reads the same table, so it writes whatever rows the last filter
' left. Every query runs on Start.ui_conn.
Imports System.Data.SqlServerCe
Imports System.Text
Imports System.IO
Imports Microsoft.Office.Interop

Public Class RecView1

    ''' <summary>
    ''' isLoading stops the filter handler from querying while Load fills the grid; isSearching
    ''' makes it ignore text changes that arrive while a query is being rebuilt.
    ''' </summary>
    Dim isLoading As Boolean = False
    Dim isSearching As Boolean = False

    ''' <summary>
    ''' Holds the single "temp" table that Load, the filter and the export all read or refill.
    ''' </summary>
    Dim domains As New DataSet
    ' The table shown; RecView2 shows LineItemResults.
    Friend TableName As String = "ExportResults"

    Private Sub RecView1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Errors while releasing the DataSet are ignored so the exit check in Finally still runs.
        Try
            domains.Tables.Clear()
            domains.Dispose()
        Catch ex As Exception

        Finally
            ' OpenForms still contains this form during FormClosing, so a count of 1 means it is
            ' the last one open and the application ends with it. Under Mono, Exit raises FormClosing
            ' again with ApplicationExitCall, which must not call Exit once more.
            If Application.OpenForms.Count <= 1 AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
                Application.Exit()
            End If
        End Try
    End Sub

    Private Sub RecView1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        isLoading = True

        'Fills Records
        domains.Tables.Add("temp")
        ' TableName is joined into the SQL text as it stands, so it must name an existing table.
        Dim Names As String = "SELECT * From " & TableName
        Using cmd As New SqlCeDataAdapter(Names, Start.ui_conn)
            cmd.Fill(domains, "temp")
        End Using
        DataGridView1.DataSource = domains.Tables("temp")
        ' The first column is hidden in the grid but stays in the table, so it is still written by
        ' the export.
        DataGridView1.Columns(0).Visible = False

        For Each column As DataGridViewColumn In DataGridView1.Columns
            ' Sorting is turned off on every column, so the grid keeps the order the query
            ' returned.
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        isLoading = False
    End Sub

    Private Sub TB_MajorFilter1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TB_MajorFilter1.TextChanged
        If isLoading Then Exit Sub
        If isSearching Then Exit Sub

        Dim ValueDict As String = TB_MajorFilter1.Text.ToString
        ' Apostrophes and commas become semicolons, so typed text cannot close the quoted LIKE
        ' pattern it is placed in.
        ValueDict = Replace(ValueDict, "'", ";")
        ValueDict = Replace(ValueDict, ",", ";")

        'Clear all rows
        If ValueDict = "" Then
            ' An empty box reloads the whole table instead of building a WHERE clause with no
            ' conditions.
            isSearching = True
            DataGridView1.DataSource = Nothing
            domains.Tables("temp").Rows.Clear()

            Dim AllQuery As String = "SELECT * From " & TableName
            Using cmd As New SqlCeDataAdapter(AllQuery, Start.ui_conn)
                cmd.Fill(domains, "temp")
            End Using
            DataGridView1.DataSource = domains.Tables("temp")
            isSearching = False
            Exit Sub
        End If

        isSearching = True
        ' The grid is unbound before the rows are cleared; Fill appends to the existing table, so
        ' without Clear each search would add to the previous results.
        DataGridView1.DataSource = Nothing
        domains.Tables("temp").Rows.Clear()

        Dim strs As New System.Text.StringBuilder
        Dim Names As New SqlCeCommand()
        Names.Connection = Start.ui_conn
        ' Lists the table's columns so that every column except RowID is matched against the text.
        Dim SelectQuery2 As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = '" & TableName & "'"
        Names.CommandText = SelectQuery2
        Dim rdr2 As SqlCeDataReader
        rdr2 = Names.ExecuteReader()

        Dim SelectQuery As String = ""
        Dim checkColumns As String
        Do While rdr2.Read
            If rdr2.Item(0) IsNot DBNull.Value Then
                If rdr2.Item(0).ToString <> "RowID" Then
                    strs.Append(" " + rdr2.Item(0).ToString + " LIKE '%" + ValueDict + "%' OR")
                End If
            End If
        Loop
        ' Example with columns Name and City and text "ab": the builder holds " Name LIKE '%ab%'
        ' OR City LIKE '%ab%' OR"; Trim drops the leading space, and the two TrimEnd calls strip
        ' "R" and then "O", leaving "Name LIKE '%ab%' OR City LIKE '%ab%' ".
        SelectQuery = strs.ToString.Trim(" ")
        SelectQuery = SelectQuery.TrimEnd("R")
        SelectQuery = SelectQuery.TrimEnd("O")

        checkColumns = "SELECT * From " & TableName & " Where (" & SelectQuery & ")"
        Using cmd As New SqlCeDataAdapter(checkColumns, Start.ui_conn)
            cmd.Fill(domains, "temp")
        End Using

        Names.Dispose()
        rdr2.Dispose()
        DataGridView1.DataSource = domains.Tables("temp")
        isSearching = False

    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked

        ' The link is disabled during the export so a second click cannot start another one.
        LinkLabel1.Text = "Exporting ..."
        LinkLabel1.Enabled = False

        Dim Abort As Boolean = False
        Dim saveFileDialog1 As New SaveFileDialog
        Try
            saveFileDialog1.Filter = "CSV Files (*.csv)|"
            saveFileDialog1.FileName = "IxbeBex_Records.csv"
            saveFileDialog1.DefaultExt = ".csv"
            saveFileDialog1.AddExtension = True

            Dim myFile As String = ""
            If saveFileDialog1.ShowDialog() = DialogResult.OK Then
                myFile = saveFileDialog1.FileName.ToString
                Me.Refresh()
            Else
                LinkLabel1.Text = "Export to CSV/Excel"
                LinkLabel1.Enabled = True
                Exit Sub
            End If

            Dim sw As StreamWriter = Nothing
            Dim fs As FileStream = Nothing
            Dim delim As Char = ","
            Dim usefile As String = myFile
            Try
                fs = New FileStream(usefile, FileMode.Create)
                sw = New StreamWriter(fs)

                ' First we will write the headers.
                For Each dc As DataColumn In domains.Tables("temp").Columns
                    ' Every header and value, including the last one in a row, is followed by a
                    ' comma, and each row ends with a newline.
                    sw.Write(dc.ColumnName.ToString & delim)
                Next
                sw.Write(vbNewLine)

                ' Now write all the Rows
                For Each dr As DataRow In domains.Tables("temp").Rows
                    For Each dc As DataColumn In domains.Tables("temp").Columns
                        sw.Write(dr(dc).ToString & delim)
                    Next
                    sw.Write(vbNewLine)
                Next
                ' Abort is cleared only after all rows were written; an exception sets it and
                ' shows the error instead.
                Abort = 0
            Catch oEx As Exception
                Abort = 1
                MessageBox.Show("The export file could not be written: " & vbCrLf & vbCrLf & oEx.Message, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If Abort = 0 Then
                    Try
                        ' The writer is closed before Excel opens the file, so all buffered text
                        ' is on disk.
                        sw.Close()
                        fs.Close()
                        sw.Dispose()
                        fs.Dispose()

                        ' Excel starts hidden, with alerts and screen updates off, while the
                        ' workbook is prepared; it is shown maximised at the end.
                        Dim xlobj As Excel.Application = CType(CreateObject("Excel.Application"), Excel.Application)
                        With xlobj
                            .Visible = False
                            .DisplayAlerts = False
                            .ScreenUpdating = False
                            .WindowState = Excel.XlWindowState.xlMinimized
                        End With

                        Me.Refresh()
                        xlobj.Workbooks.Open(myFile)

                        'Select Row one and freeze pane
                        Dim worksheet As Excel._Worksheet = CType(xlobj.ActiveSheet, Excel._Worksheet)
                        ' Selecting row 2 before setting FreezePanes keeps row 1, the header,
                        ' fixed while scrolling.
                        Dim cellA1 As Excel.Range = CType(worksheet.Cells(2, 1), Excel.Range)
                        cellA1.EntireRow.Select()
                        worksheet.Application.ActiveWindow.FreezePanes = True
                        cellA1.Select()
                        'autofit columns
                        worksheet.Columns.AutoFit()

                        xlobj.Visible = True
                        xlobj.ScreenUpdating = True
                        xlobj.WindowState = Excel.XlWindowState.xlMaximized
                    Catch AnException As Exception
                        ' If Excel cannot be started or the sheet cannot be formatted, the user is
                        ' only told where the CSV was saved.
                        MessageBox.Show("Your export file was successfully saved to the following location: " & vbCrLf & vbCrLf & myFile.ToString, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End Try
                Else
                    ' On failure the writer and stream are released and Excel is not opened; an
                    ' error while disposing the writer is ignored.
                    Try
                        If sw IsNot Nothing Then sw.Dispose()
                    Catch
                    End Try
                    If fs IsNot Nothing Then fs.Dispose()
                End If
            End Try

            LinkLabel1.Text = "Export to CSV/Excel"
            LinkLabel1.Enabled = True
        Catch ex As Exception
        Finally
            ' Finally also runs after the cancel branch's Exit Sub, so the dialog is disposed on
            ' every path.
            saveFileDialog1.Dispose()
        End Try
    End Sub
End Class
