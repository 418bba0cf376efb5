''' <summary>
''' The target list and the Field Settings tab of the Start window.
''' </summary>
Public Class StartWindowTests

    <Fact>
    Public Sub PickingATableSetsExportAndTheOptionBoxes()
        OnUi(Sub()
                 Dim start = ShownStart()
                 start.DDL_Target.SelectedItem = "Invoices"
                 Assert.True(start.BTN_Export.Enabled)
                 ' A transaction table such as Invoices enables all three option boxes.
                 Assert.True(start.BOX_Dates.Enabled AndAlso start.BOX_Items.Enabled AndAlso start.BOX_Custom.Enabled)
                 start.RB_IncludeItems.Checked = True
                 ' Switching to Classes disables the boxes and turns the item choice back to
                 ' excluded, even though include was checked just before.
                 start.DDL_Target.SelectedItem = "Classes"
                 Assert.False(start.BOX_Dates.Enabled OrElse start.BOX_Items.Enabled OrElse start.BOX_Custom.Enabled)
                 Assert.True(start.RB_ExcludeItems.Checked)
                 ' Item Groups forces items to be included but keeps that choice locked.
                 start.DDL_Target.SelectedItem = "Item Groups"
                 Assert.True(start.RB_IncludeItems.Checked)
                 Assert.False(start.BOX_Items.Enabled)
                 ' The list heading is not a table. Choosing it shows a message and disables
                 ' Export, and Answering closes the box so the test can go on.
                 Dim shown = Answering(Sub() start.DDL_Target.SelectedItem = "----- List Tables -----")
                 Assert.Contains(shown, Function(m) m.Contains("check your target table selection"))
                 Assert.False(start.BTN_Export.Enabled)
                 ' Index 0 is not a table either; any message it shows is answered but not
                 ' checked, and Export must then report that no table is chosen.
                 Answering(Sub() start.DDL_Target.SelectedIndex = 0)
                 shown = Answering(Sub() start.BTN_Export.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("specify a table to export"))
             End Sub)
    End Sub

    <Fact>
    Public Sub FieldChoicesAreSavedOnLeavingTheTabAndExportNeedsOneField()
        OnUi(Sub()
                 Dim start = ShownStart()
                 start.DDL_Target.SelectedItem = "Classes"
                 ' Opening the Field Settings tab fills GRD_Fields from the Fields rows of the
                 ' chosen type, and in a fresh data file every row is ticked.
                 start.TabControl1.SelectedIndex = 1
                 Dim rows = start.GRD_Fields.Rows.Cast(Of DataGridViewRow).ToList()
                 Assert.Equal(CLng(Scalar("SELECT Count(*) From Fields Where FieldType = 'Classes'")), CLng(rows.Count))
                 Assert.All(rows, Sub(r) Assert.True(CBool(r.Cells(0).Value)))
                 Dim field As String = CStr(rows(1).Cells(1).Value)
                 ' Unticking changes only the grid; the choice reaches the data file when the tab
                 ' is left, which the next check confirms.
                 rows(1).Cells(0).Value = False
                 start.TabControl1.SelectedIndex = 0
                 Assert.Equal("False", Scalar("SELECT IsIncluded From Fields Where FieldType = 'Classes' AND FieldName = '" & field & "'"))
                 start.TabControl1.SelectedIndex = 1
                 ' Coming back reloads the grid from the data file, so row 1 must show the saved,
                 ' unticked state.
                 Assert.False(CBool(start.GRD_Fields.Rows(1).Cells(0).Value))

                 ' These rows are unticked without leaving the tab. Export must still save them,
                 ' because the count below finds no included field.
                 For Each row As DataGridViewRow In start.GRD_Fields.Rows
                     row.Cells(0).Value = False
                 Next
                 Dim shown = Answering(Sub() start.BTN_Export.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("at least one field is included"))
                 Assert.Equal(0L, CLng(Scalar("SELECT Count(*) From Fields Where FieldType = 'Classes' AND IsIncluded = 'TRUE'")))
                 ' A refused export leaves Export enabled for another try.
                 Assert.True(start.BTN_Export.Enabled)
             End Sub)
    End Sub

End Class
