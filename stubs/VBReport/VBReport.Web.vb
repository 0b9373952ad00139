' Stand-in for AdvanceSoftware.VBReport.Web, the web flavour of the commercial report engine that
' XlsReport (GARTENIX.PC.Common.VBPrint10) wraps. It shares the desktop classes' code.
Namespace AdvanceSoftware.VBReport.Web
	Public Class WebCellReport
		Inherits VBReport.CellReport
		Public Shadows ReadOnly Property Page As New Page(Me)
		Public Shadows ReadOnly Property Report As New Report(Me)
		Public Shadows Function Cell(ByVal name As String, Optional ByVal cx As Integer = 0, Optional ByVal cy As Integer = 0) As Cell
			Return New Cell(Find(name, cx, cy))
		End Function
	End Class

	Public Class Cell
		Inherits VBReport.Cell
		Friend Sub New(ByVal c As ClosedXML.Excel.IXLCell)
			MyBase.New(c)
		End Sub
		Public Shadows ReadOnly Property Drawing As Drawing
			Get
				Return New Drawing(C)
			End Get
		End Property
	End Class

	Public Class Drawing
		Inherits VBReport.Drawing
		Friend Sub New(ByVal c As ClosedXML.Excel.IXLCell)
			MyBase.New(c)
		End Sub
	End Class

	Public Class Page
		Inherits VBReport.Page
		Friend Sub New(ByVal r As VBReport.CellReport)
			MyBase.New(r)
		End Sub
	End Class

	Public Class Report
		Inherits VBReport.Report
		Friend Sub New(ByVal r As VBReport.CellReport)
			MyBase.New(r)
		End Sub
	End Class
End Namespace
