' A stand-in for Excel and its interop assembly. Excel is a host program and is not rebuilt: this
' holds only what RecView1 calls. CreateObject("Excel.Application") makes ApplicationClass, whose
' Workbooks.Open reads the saved CSV file into its sheet, and which keeps the state RecView1 sets on
' it (ApplicationClass.Last is the one made last, for the tests to read).
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlWindowState
        xlNormal
        xlMinimized
        xlMaximized
    End Enum

    Public Interface Application
        Property Visible As Boolean
        Property DisplayAlerts As Boolean
        Property ScreenUpdating As Boolean
        Property WindowState As XlWindowState
        ReadOnly Property Workbooks As Workbooks
        ReadOnly Property ActiveSheet As Object
        ReadOnly Property ActiveWindow As Window
    End Interface

    Public Interface Workbooks
        Sub Open(ByVal Filename As String)
    End Interface

    Public Interface Window
        Property FreezePanes As Boolean
    End Interface

    Public Interface _Worksheet
        ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Range
        ReadOnly Property Columns As Range
        ReadOnly Property Application As Application
    End Interface

    Public Interface Range
        ReadOnly Property EntireRow As Range
        Sub [Select]()
        Sub AutoFit()
    End Interface

    ''' <summary>
    ''' Excel itself, one window with one sheet: the file last opened.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class ApplicationClass
        Implements Application, Workbooks, Window

        Public Shared Property Last As ApplicationClass

        Public Sub New()
            Last = Me
        End Sub

        Public Property Visible As Boolean Implements Application.Visible
        Public Property DisplayAlerts As Boolean Implements Application.DisplayAlerts
        Public Property ScreenUpdating As Boolean Implements Application.ScreenUpdating
        Public Property WindowState As XlWindowState Implements Application.WindowState
        Public Property FileName As String
        Public Property Sheet As Worksheet
        ''' <summary>Rows above the frozen panes (0 while the panes are not frozen).</summary>
        Public Property FrozenRows As Integer

        Public ReadOnly Property Workbooks As Workbooks Implements Application.Workbooks
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object Implements Application.ActiveSheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window Implements Application.ActiveWindow
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Opens a CSV file as the sheet; a missing file throws FileNotFoundException.
        ''' </summary>
        Public Sub Open(ByVal Filename As String) Implements Workbooks.Open
            Dim newSheet As New Worksheet(Me)
            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(Filename)
                parser.SetDelimiters(",")
                Do Until parser.EndOfData
                    newSheet.Rows.Add(parser.ReadFields())
                Loop
            End Using
            Me.FileName = Filename
            Sheet = newSheet
            FrozenRows = 0
        End Sub

        ''' <summary>
        ''' Freezing keeps the rows above the selection fixed.
        ''' </summary>
        Public Property FreezePanes As Boolean Implements Window.FreezePanes
            Get
                Return FrozenRows > 0
            End Get
            Set(ByVal value As Boolean)
                FrozenRows = 0
                If value AndAlso Sheet IsNot Nothing AndAlso Sheet.Selection IsNot Nothing Then FrozenRows = Sheet.Selection.Row - 1
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A sheet: the rows of the file, each a list of cell texts.
    ''' </summary>
    Public Class Worksheet
        Implements _Worksheet

        Private ReadOnly owner As ApplicationClass
        Public ReadOnly Rows As New List(Of String())
        Public Property Selection As CellRange
        Public Property ColumnsFitted As Boolean

        Public Sub New(ByVal owner As ApplicationClass)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Range Implements _Worksheet.Cells
            Get
                Return New CellRange(Me, Row, Column)
            End Get
        End Property

        Public ReadOnly Property Columns As Range Implements _Worksheet.Columns
            Get
                Return New CellRange(Me, 0, 0)
            End Get
        End Property

        Public ReadOnly Property Application As Application Implements _Worksheet.Application
            Get
                Return owner
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A cell (Row and Column from 1), a whole row (Column 0) or all columns (both 0).
    ''' </summary>
    Public Class CellRange
        Implements Range

        Private ReadOnly sheet As Worksheet
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer

        Public Sub New(ByVal sheet As Worksheet, ByVal Row As Integer, ByVal Column As Integer)
            Me.sheet = sheet
            Me.Row = Row
            Me.Column = Column
        End Sub

        Public ReadOnly Property EntireRow As Range Implements Range.EntireRow
            Get
                Return New CellRange(sheet, Row, 0)
            End Get
        End Property

        Public Sub [Select]() Implements Range.Select
            sheet.Selection = Me
        End Sub

        Public Sub AutoFit() Implements Range.AutoFit
            sheet.ColumnsFitted = True
        End Sub
    End Class

End Namespace
