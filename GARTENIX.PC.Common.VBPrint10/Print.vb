''' <summary>
''' The report preview: shows each page (sheet) of a finished XlsReport as read-only cell text on
''' its own tab; the designer part creates SaveFileDialog1, through which the button saves the
''' workbook as .xlsx, and opens the form maximised.
''' </summary>
Public Class Print

    Private ReadOnly _Book As ClosedXML.Excel.XLWorkbook

    Public Sub New(ByVal xlsReport As Xls.XlsReport)
        InitializeComponent()
        _Book = xlsReport.cellreport.Book
        For Each ws In _Book.Worksheets
            Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                .RowHeadersVisible = False, .ColumnHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
            Dim lastCol = ws.LastColumnUsed().ColumnNumber()
            grid.ColumnCount = lastCol
            For r = 1 To ws.LastRowUsed().RowNumber()
                Dim row = ws.Row(r)
                grid.Rows.Add(Enumerable.Range(1, lastCol).Select(Function(c) row.Cell(c).GetFormattedString()).ToArray())
            Next
            Dim page As New TabPage(ws.Name)
            page.Controls.Add(grid)
            TabControl1.TabPages.Add(page)
        Next
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        If SaveFileDialog1.ShowDialog(Me) = DialogResult.OK Then
            _Book.SaveAs(SaveFileDialog1.FileName)
        End If
    End Sub

End Class
