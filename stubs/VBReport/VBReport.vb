' Stand-in for AdvanceSoftware.VBReport, the commercial Excel report engine that XlsReport (GARTENIX.PC.Common.VBPrint10) wraps.
' Only what XlsReport calls; the template is filled with ClosedXML, one worksheet per page.
Imports ClosedXML.Excel

Namespace AdvanceSoftware.VBReport
	Public Class CellReport
		Implements IDisposable
		Public Property FileName As String
		Public Property Keyword As String = "**"
		Public Property ExcelMode As Boolean
		Public ReadOnly Property Pdf As New PdfSetting
		Public ReadOnly Property Page As Page
		Public ReadOnly Property Report As Report
		''' <summary>The workbook being filled; after Report.End it holds the finished pages only.</summary>
		Public ReadOnly Property Book As XLWorkbook
		Friend Sheet As IXLWorksheet
		Friend Pages As Integer
		Private Templates As Dictionary(Of String, IXLWorksheet)
		Private SheetName As String
		Private ReadOnly Marks As New Dictionary(Of String, IXLCell)

		Public Sub New()
			_Page = New Page(Me)
			_Report = New Report(Me)
		End Sub
		Public Function Cell(ByVal name As String, Optional ByVal cx As Integer = 0, Optional ByVal cy As Integer = 0) As Cell
			Return New Cell(Find(name, cx, cy))
		End Function
		' A keyword cell of the current page (found when the page began), or else a cell address.
		Friend Function Find(ByVal name As String, ByVal cx As Integer, ByVal cy As Integer) As IXLCell
			Dim c As IXLCell = Nothing
			If Not Marks.TryGetValue(name, c) Then c = Sheet.Cell(name)
			Return Sheet.Cell(c.Address.RowNumber + cy, c.Address.ColumnNumber + cx)
		End Function
		Friend Sub OpenTemplate()
			_Book = New XLWorkbook(FileName)
			Templates = Book.Worksheets.ToDictionary(Function(w) w.Name)
			' The template sheets step aside so that the pages can take their names.
			For Each w In Templates.Values
				w.Name = "#" & w.Position
			Next
		End Sub
		Friend Sub StartPage(ByVal name As String)
			EndPage()
			If name Is Nothing Then name = If(SheetName, Templates.Keys.First())
			Dim pageName = name, k = 1
			While Book.Worksheets.Contains(pageName)
				k += 1
				pageName = $"{name} ({k})"
			End While
			Sheet = Templates(name).CopyTo(pageName)
			SheetName = name
			Pages += 1
			Marks.Clear()
			For Each c In Sheet.CellsUsed()
				Dim s = c.GetString()
				If s.StartsWith(Keyword) AndAlso Not Marks.ContainsKey(s) Then Marks.Add(s, c)
			Next
		End Sub
		' Keyword cells that nothing filled are cleared.
		Friend Sub EndPage()
			If Sheet Is Nothing Then Return
			For Each m In Marks
				If m.Value.GetString() = m.Key Then m.Value.Clear(XLClearOptions.Contents)
			Next
			Sheet = Nothing
		End Sub
		Friend Sub Finish()
			EndPage()
			For Each w In Templates.Values
				w.Delete()
			Next
		End Sub
		Public Sub Dispose() Implements IDisposable.Dispose
			Book?.Dispose()
		End Sub
	End Class

	Public Class Report
		Private ReadOnly R As CellReport
		Friend Sub New(ByVal r As CellReport)
			Me.R = r
		End Sub
		' The name only tells reports apart when debugging.
		Public Sub Start(Optional ByVal name As String = Nothing)
			R.Pages = 0
		End Sub
		' Output goes to a workbook made from the template in FileName.
		Public Sub File()
			R.OpenTemplate()
		End Sub
		Public Sub [End]()
			R.Finish()
		End Sub
	End Class

	Public Class Page
		Private ReadOnly R As CellReport
		Friend Sub New(ByVal r As CellReport)
			Me.R = r
		End Sub
		' A new page is a copy of the named template sheet; without a name, of the last page's one.
		Public Sub Start(Optional ByVal sheetName As String = Nothing, Optional ByVal pageInfo As String = Nothing)
			R.StartPage(sheetName)
		End Sub
		Public Sub [Next](Optional ByVal pageBreak As Boolean = True)
			R.StartPage(Nothing)
		End Sub
		' Copies the page's row rowNo onto the count rows below it.
		Public Sub Repeat(ByVal rowNo As Integer, Optional ByVal count As Integer = 1)
			For i = 1 To count
				R.Sheet.Row(rowNo).CopyTo(R.Sheet.Row(rowNo + i))
			Next
		End Sub
		Public Sub [End]()
			R.EndPage()
		End Sub
		Public WriteOnly Property Name As String
			Set(ByVal value As String)
				R.Sheet.Name = value
			End Set
		End Property
		Public ReadOnly Property TotalCount As Integer
			Get
				Return R.Pages
			End Get
		End Property
	End Class

	Public Class Cell
		Friend ReadOnly C As IXLCell
		Friend Sub New(ByVal c As IXLCell)
			Me.C = c
		End Sub
		Public Property Value As Object
			Get
				Return If(C.DataType = XLDataType.Number, CObj(C.GetDouble()), C.GetString())
			End Get
			Set(ByVal value As Object)
				C.Value = XLCellValue.FromObject(value)
			End Set
		End Property
		Public ReadOnly Property Attr As New CellAttr(Me)
		Public ReadOnly Property Drawing As Drawing
			Get
				Return New Drawing(C)
			End Get
		End Property
		' Sizes in mm. Excel keeps a column width in characters (7 px each plus 5 px, at 96 dpi)
		' and a row height in points.
		Public Property ColWidth As Double
			Get
				Return (C.WorksheetColumn().Width * 7 + 5) * 25.4 / 96
			End Get
			Set(ByVal value As Double)
				C.WorksheetColumn().Width = (value * 96 / 25.4 - 5) / 7
			End Set
		End Property
		Public Property RowHeight As Double
			Get
				Return C.WorksheetRow().Height * 25.4 / 72
			End Get
			Set(ByVal value As Double)
				C.WorksheetRow().Height = value * 72 / 25.4
			End Set
		End Property
	End Class

	Public Class CellAttr
		Private ReadOnly Cell As Cell
		Friend Sub New(ByVal cell As Cell)
			Me.Cell = cell
		End Sub
		Public WriteOnly Property BackColor As Color
			Set(ByVal value As Color)
				Cell.C.Style.Fill.BackgroundColor = XLColor.FromColor(value)
			End Set
		End Property
		' A palette colour: the low byte of the value is the Excel palette index.
		Public WriteOnly Property BackColor2 As Integer
			Set(ByVal value As Integer)
				Cell.C.Style.Fill.BackgroundColor = XLColor.FromIndex(value And &HFF)
			End Set
		End Property
	End Class

	Public Class Drawing
		Private ReadOnly C As IXLCell
		Friend Sub New(ByVal c As IXLCell)
			Me.C = c
		End Sub
		' Places the image (a Metafile too) at the cell, moved by width and height mm, and disposes it.
		Public Sub AddImage(ByVal image As Image, ByVal width As Double, ByVal height As Double)
			Using image
				Using s As New IO.MemoryStream
					image.Save(s, System.Drawing.Imaging.ImageFormat.Png)
					s.Position = 0
					C.Worksheet.AddPicture(s).MoveTo(C, CInt(width * 96 / 25.4), CInt(height * 96 / 25.4))
				End Using
			End Using
		End Sub
	End Class

	' PDF settings; this stand-in makes no PDF, so they are only kept.
	Public Class PdfSetting
		Public Property EmbedFonts As String()
		Public Property EUDCFiles As String()()
	End Class
End Namespace
