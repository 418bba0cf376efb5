''' <summary>
''' The second record viewer: RecView1's grid, filter box and CSV/Excel export over the line items
''' in LineItemResults.
''' </summary>
Public Class RecView2
    Inherits RecView1

    Public Sub New()
        MyBase.New()
        TableName = "LineItemResults"
        Me.Name = "RecView2"
        Me.Text = "Export Results - Line Items"
    End Sub
End Class
