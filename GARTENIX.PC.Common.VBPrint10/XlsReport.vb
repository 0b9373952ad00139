' Wraps a report library that has two parallel object models, a desktop CellReport and a web
' WebCellReport, behind one set of classes so that callers write cell, page and report code once.
' XlsReport picks the model when it is constructed and creates the one engine instance, plus a
' Report and a Page wrapper bound to that same engine. Cell wrappers are created per call, each
' with its own Drawing wrapper over the same engine cell. Every wrapper keeps both engine fields
' and a _UseWebClass flag fixed by its constructor, and every member branches on that flag, so
' only one field is ever set per instance. The disposal check lives only in XlsReport members; the
' Cell, Drawing, Page and Report wrappers forward calls without it.
Imports System.Runtime.InteropServices
Imports System.Drawing

Namespace Xls
#Region "Cell class"
	''' <summary>
	''' Holds exactly one engine cell, in _WebCell or _Cell, chosen by which constructor overload
	''' ran; every member below branches on _UseWebClass to reach the non-null one.
	''' </summary>
	Public Class Cell
		Private _WebCell As AdvanceSoftware.VBReport.Web.Cell = Nothing
		Private _Cell As AdvanceSoftware.VBReport.Cell = Nothing
		Private _Drawing As Drawing = Nothing
		''' <summary>
		''' Set once by the constructor and never changed, so a Cell never switches engines during
		''' its life.
		''' </summary>
		Private _UseWebClass As Boolean = False

		''' <summary>
		''' The private parameterless constructor prevents a Cell with no backing engine cell;
		''' callers obtain instances through XlsReport.Cell, which uses the Friend overloads.
		''' </summary>
		Private Sub New()
		End Sub
		''' <summary>
		''' CellReportクラスからCellオブジェクトを作成する
		''' </summary>
		''' <param name="webcellreport">WebCellReportオブジェクト</param>
		''' <param name="cellStr">セル番地（例:"B2"）</param>
		''' <remarks></remarks>
		Friend Sub New(ByVal webcellreport As AdvanceSoftware.VBReport.Web.WebCellReport, ByVal cellStr As String)
			' The Drawing is built from the same engine cell fetched here, so images added through
			' Cell.Drawing go to this cell address.
			_UseWebClass = True
			_WebCell = webcellreport.Cell(cellStr)
			_Drawing = New Drawing(_WebCell)
		End Sub
		''' <summary>
		''' CellReportクラスからCellオブジェクトを作成する
		''' </summary>
		''' <param name="webcellreport">WebCellReportオブジェクト</param>
		''' <param name="cellStr">セル番地（例:"B2"）</param>
		''' <param name="cx">追加幅</param>
		''' <param name="cy">追加高さ</param>
		''' <remarks></remarks>
		Friend Sub New(ByVal webcellreport As AdvanceSoftware.VBReport.Web.WebCellReport, ByVal cellStr As String, ByVal cx As Integer, ByVal cy As Integer)
			_UseWebClass = True
			' cx and cy go unchanged to the engine's Cell(cellStr, cx, cy); this wrapper neither
			' checks nor interprets them.
			_WebCell = webcellreport.Cell(cellStr, cx, cy)
			_Drawing = New Drawing(_WebCell)
		End Sub
		''' <summary>
		''' CellReportクラスからCellオブジェクトを作成する
		''' </summary>
		''' <param name="cellreport">CellReportオブジェクト</param>
		''' <param name="cellStr">セル番地（例:"B2"）</param>
		''' <remarks></remarks>
		Friend Sub New(ByVal cellreport As AdvanceSoftware.VBReport.CellReport, ByVal cellStr As String)
			' Desktop counterpart of the web constructor: only _Cell is filled and _WebCell stays
			' Nothing.
			_UseWebClass = False
			_Cell = cellreport.Cell(cellStr)
			_Drawing = New Drawing(_Cell)
		End Sub
		''' <summary>
		''' CellReportクラスからCellオブジェクトを作成する
		''' </summary>
		''' <param name="cellreport">CellReportオブジェクト</param>
		''' <param name="cellStr">セル番地（例:"B2"）</param>
		''' <param name="cx">追加幅</param>
		''' <param name="cy">追加高さ</param>
		''' <remarks></remarks>
		Friend Sub New(ByVal cellreport As AdvanceSoftware.VBReport.CellReport, ByVal cellStr As String, ByVal cx As Integer, ByVal cy As Integer)
			_UseWebClass = False
			' The three arguments are forwarded as-is, as in the web overload.
			_Cell = cellreport.Cell(cellStr, cx, cy)
			_Drawing = New Drawing(_Cell)
		End Sub
		''' <summary>
		''' セルに印字する文字情報
		''' </summary>
		Public Property Value() As Object
			Get
				' Returns the engine's value as Object with no conversion; setting and then
				' reading gives back whatever the engine stores.
				If _UseWebClass Then
					Return _WebCell.Value
				Else
					Return _Cell.Value
				End If
			End Get
			Set(ByVal value As Object)
				If _UseWebClass Then
					_WebCell.Value = value
				Else
					_Cell.Value = value
				End If
			End Set
		End Property
		''' <summary>
		''' セルに指定した色を付加する
		''' </summary>
		Public WriteOnly Property BackColor As xlColor
			Set(ByVal value As xlColor)
				' Writes the xlColor enum into the engine attribute BackColor2. BackDrawingColor
				' below writes a separate attribute, BackColor, so the two setters do not go
				' through each other.
				If _UseWebClass Then
					_WebCell.Attr.BackColor2 = value
				Else
					_Cell.Attr.BackColor2 = value
				End If
			End Set
		End Property
		''' <summary>
		''' System.Drawing.Colorのインスタンスを設定する
		''' </summary>
		Public WriteOnly Property BackDrawingColor As System.Drawing.Color
			Set(ByVal value As System.Drawing.Color)
				' Takes a System.Drawing.Color and assigns it to the engine's BackColor; there is
				' no getter, so neither color can be read back through this wrapper.
				If _UseWebClass Then
					_WebCell.Attr.BackColor = value
				Else
					_Cell.Attr.BackColor = value
				End If
			End Set
		End Property
		''' <summary>
		''' Drawingオブジェクトを返す
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property Drawing As Drawing
			Get
				' Returns the instance made in the constructor, so repeated reads give the same
				' Drawing object.
				Return _Drawing
			End Get
		End Property
		''' <summary>
		''' セル幅をmm単位（1つのセル 6.655mm）で返す
		''' </summary>
		Public Property ColWidth As Double
			Get
				' No unit conversion is done here; callers read and write exactly the number the
				' engine uses.
				If _UseWebClass Then
					Return _WebCell.ColWidth
				Else
					Return _Cell.ColWidth
				End If
			End Get
			Set(ByVal value As Double)
				If _UseWebClass Then
					_WebCell.ColWidth = value
				Else
					_Cell.ColWidth = value
				End If
			End Set
		End Property
		''' <summary>
		''' セル高さをmm単位（1つのセル 4.7625mm）で返す
		''' </summary>
		Public Property RowHeight As Double
			Get
				' A plain pass-through like ColWidth, reading or writing the engine's RowHeight on
				' the selected cell.
				If _UseWebClass Then
					Return _WebCell.RowHeight
				Else
					Return _Cell.RowHeight
				End If
			End Get
			Set(ByVal value As Double)
				If _UseWebClass Then
					_WebCell.RowHeight = value
				Else
					_Cell.RowHeight = value
				End If
			End Set
		End Property
	End Class
#End Region
#Region "Drawing class"
	''' <summary>
	''' Forwards image drawing to the drawing object of one engine cell; it is created only by the
	''' Cell constructors, which pass in that cell.
	''' </summary>
	Public Class Drawing
		Private _WebDrawing As AdvanceSoftware.VBReport.Web.Drawing = Nothing
		Private _Drawing As AdvanceSoftware.VBReport.Drawing = Nothing
		Private _UseWebClass As Boolean = False

		''' <summary>
		''' Private so that a Drawing always has one engine drawing object behind it.
		''' </summary>
		Private Sub New()
		End Sub
		''' <summary>
		''' Drawingオブジェクトの作成
		''' </summary>
		''' <param name="webCell"></param>
		''' <remarks></remarks>
		Friend Sub New(ByVal webCell As AdvanceSoftware.VBReport.Web.Cell)
			Me._UseWebClass = True
			' The cell's drawing object is captured once here, and every later AddImage call goes
			' to it.
			Me._WebDrawing = webCell.Drawing
		End Sub
		''' <summary>
		''' Drawingオブジェクトの作成
		''' </summary>
		''' <param name="cell"></param>
		''' <remarks></remarks>
		Friend Sub New(ByVal cell As AdvanceSoftware.VBReport.Cell)
			Me._UseWebClass = False
			Me._Drawing = cell.Drawing
		End Sub
		''' <summary>
		''' Metafileオブジェクトの画像をセル上に描画するメソッド
		''' </summary>
		''' <param name="metafile">出力するMetafileオブジェクト</param>
		''' <param name="width">起点からのオフセット座標（単位：mm）</param>
		''' <param name="height">起点からのオフセット座標（単位：mm）</param>
		''' <remarks>
		''' Metafileは引数で渡される場合、破棄される事に注意して下さい。
		''' </remarks>
		Public Sub AddImage(ByVal metafile As System.Drawing.Imaging.Metafile, ByVal width As Double, ByVal height As Double)
			' Metafile derives from Image, so a caller whose argument is typed as Metafile binds
			' to this overload at compile time and an Image-typed one to the next; both forward
			' width and height unchanged.
			If _UseWebClass Then
				_WebDrawing.AddImage(metafile, width, height)
			Else
				_Drawing.AddImage(metafile, width, height)
			End If
		End Sub
		''' <summary>
		''' イメージをセルに描画するメソッド
		''' </summary>
		''' <param name="image">出力対象のImageオブジェクト</param>
		''' <param name="width">起点からのオフセット座標（単位：mm）</param>
		''' <param name="height">起点からのオフセット座標（単位：mm）</param>
		''' <remarks>
		''' Imageは引数で渡される場合、破棄される事に注意して下さい。
		''' </remarks>
		Public Sub AddImage(ByVal image As System.Drawing.Image, ByVal width As Double, ByVal height As Double)
			' Same branching as the Metafile overload, passing the Image to whichever engine
			' drawing object was captured.
			If _UseWebClass Then
				_WebDrawing.AddImage(image, width, height)
			Else
				_Drawing.AddImage(image, width, height)
			End If
		End Sub
	End Class
#End Region
#Region "Page class"
	''' <summary>
	''' Wraps the page object of the selected engine; XlsReport builds one per report in
	''' New_Initialize and returns that same instance from its Page property.
	''' </summary>
	Public Class Page
		Private _WebPage As AdvanceSoftware.VBReport.Web.Page = Nothing
		Private _Page As AdvanceSoftware.VBReport.Page = Nothing
		Private _UseWebClass As Boolean = False

		''' <summary>
		''' Private, so a Page can only come from the Friend constructors that take an engine.
		''' </summary>
		Private Sub New()
		End Sub
		''' <summary>
		''' Pageオブジェクトを作る
		''' </summary>
		''' <param name="webcellreport"></param>
		''' <remarks></remarks>
		Friend Sub New(ByVal webcellreport As AdvanceSoftware.VBReport.Web.WebCellReport)
			_UseWebClass = True
			_WebPage = webcellreport.Page
		End Sub
		''' <summary>
		''' Pageオブジェクトを作る
		''' </summary>
		''' <param name="cellreport"></param>
		''' <remarks></remarks>
		Friend Sub New(ByVal cellreport As AdvanceSoftware.VBReport.CellReport)
			_UseWebClass = False
			_Page = cellreport.Page
		End Sub
		''' <summary>
		''' このメソッドを実行すると、改頁処理を行い、
		''' ［print］文で出力を開始する行位置を１行目にリセットする
		''' </summary>
		Public Sub [Start]()
			' Forwards to the engine's parameterless Start on whichever page object was captured.
			If _UseWebClass Then
				_WebPage.Start()
			Else
				_Page.Start()
			End If
		End Sub
		''' <summary>
		''' Excel用
		''' [print] で出力するシート名を指定する
		''' </summary>
		''' <param name="sheetName">シート名</param>
		''' <remarks></remarks>
		Public Sub [Start](ByVal sheetName As String, ByVal pageInfo As String)
			' sheetName and pageInfo reach the engine unchanged; no validation happens in this
			' wrapper.
			If _UseWebClass Then
				_WebPage.Start(sheetName, pageInfo)
			Else
				_Page.Start(sheetName, pageInfo)
			End If
		End Sub
		''' <summary>
		''' 現在の項目を後続行にコピーする
		''' </summary>
		''' <remarks></remarks>
		Private Overloads Sub Repeat(ByVal rowNo As Integer)
			' Forwards rowNo to the engine's Repeat on the selected page object.
			If _UseWebClass Then
				_WebPage.Repeat(rowNo)
			Else
				_Page.Repeat(rowNo)
			End If
		End Sub
		''' <summary>
		''' 現在の項目をcount数分後続行にコピーする
		''' </summary>
		''' <param name="count"></param>
		''' <remarks></remarks>
		Private Overloads Sub Repeat(ByVal rowNo As Integer, ByVal count As Integer)
			' rowNo and count are passed through unchanged.
			If _UseWebClass Then
				_WebPage.Repeat(rowNo, count)
			Else
				_Page.Repeat(rowNo, count)
			End If
		End Sub
		''' <summary>
		''' 次のページを作成する
		''' </summary>
		''' <remarks></remarks>
		Private Overloads Sub [Next]()
			' Forwards to the engine's Next with no arguments.
			If _UseWebClass Then
				_WebPage.Next()
			Else
				_Page.Next()
			End If
		End Sub
		''' <summary>
		''' 次のページを作成する
		''' </summary>
		''' <param name="pageBreak"></param>
		''' <remarks></remarks>
		Private Overloads Sub [Next](ByVal pageBreak As Boolean)
			' pageBreak goes to the engine's Next(Boolean) as given.
			If _UseWebClass Then
				_WebPage.Next(pageBreak)
			Else
				_Page.Next(pageBreak)
			End If
		End Sub
		''' <summary>
		''' (当関数は特殊な場合(出力項目数が1行に収まり切らない等)でのみ使用する)
		''' </summary>
		''' <remarks></remarks>
		Public Sub [End]()
			' Forwards to the engine's page End.
			If _UseWebClass Then
				_WebPage.End()
			Else
				_Page.End()
			End If
		End Sub
		''' <summary>
		''' Excel用
		''' シート名を変更します
		''' </summary>
		''' <remarks></remarks>
		Public WriteOnly Property Name() As String
			Set(ByVal value As String)
				' The new sheet name is assigned to the engine page; there is no getter on this
				' wrapper.
				If _UseWebClass Then
					_WebPage.Name = value
				Else
					_Page.Name = value
				End If
			End Set
		End Property
		''' <summary>
		''' 出力する総ページ数を返します
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property TotalCount() As Integer
			Get
				' Read from the engine on each access rather than stored here.
				If _UseWebClass Then
					Return _WebPage.TotalCount
				Else
					Return _Page.TotalCount
				End If
			End Get
		End Property
	End Class
#End Region
#Region "Report class"
	''' <summary>
	''' Wraps the report object of the selected engine; like Page, XlsReport creates one instance
	''' and returns it from its Report property.
	''' </summary>
	Public Class Report
		Private _WebReport As AdvanceSoftware.VBReport.Web.Report = Nothing
		Private _Report As AdvanceSoftware.VBReport.Report = Nothing
		Private _UseWebClass As Boolean = False

		Private Sub New()
		End Sub
		''' <summary>
		''' 帳票の出力を開始する
		''' </summary>
		''' <param name="webcellreport"></param>
		''' <remarks></remarks>
		Friend Sub New(ByVal webcellreport As AdvanceSoftware.VBReport.Web.WebCellReport)
			_UseWebClass = True
			_WebReport = webcellreport.Report
		End Sub
		''' <summary>
		''' 帳票の出力を開始する
		''' </summary>
		''' <param name="cellreport"></param>
		''' <remarks></remarks>
		Friend Sub New(ByVal cellreport As AdvanceSoftware.VBReport.CellReport)
			_UseWebClass = False
			_Report = cellreport.Report
		End Sub
		''' <summary>
		''' 帳票の出力を開始する
		''' </summary>
		''' <remarks></remarks>
		Public Sub [Start]()
			' Forwards to the engine's parameterless Start.
			If _UseWebClass Then
				_WebReport.Start()
			Else
				_Report.Start()
			End If
		End Sub
		''' <summary>
		''' 帳票の出力を開始する
		''' (デバッグ用のコンパイル時のみ有効) 
		''' </summary>
		''' <param name="name">帳票の登録名</param>
		''' <remarks></remarks>
		Public Sub [Start](ByVal name As String)
			If _UseWebClass Then
				' A named start is supported only on the desktop engine; in web mode an
				' ArgumentException naming the parameter "name" is thrown before the engine is
				' touched.
				Throw New ArgumentException("UseWebClassがTrueの場合には、Start関数で帳票を識別するための名前を指定することはできません。", "name")
			Else
				_Report.Start(name)
			End If
		End Sub
		''' <summary>
		''' 帳票の出力を終了する
		''' </summary>
		''' <remarks></remarks>
		Public Sub [End]()
			If _UseWebClass Then
				' Forwards to the engine's report End.
				_WebReport.End()
			Else
				_Report.End()
			End If
		End Sub
		''' <summary>
		''' ファイルにする
		''' </summary>
		Public Sub File()
			If _UseWebClass Then
				' Forwards to the engine's File with no arguments; any output target comes from
				' engine state set elsewhere.
				_WebReport.File()
			Else
				_Report.File()
			End If
		End Sub
	End Class
#End Region
#Region "XlsReport class"
	''' <summary>
	''' Owns the single engine instance and the Report and Page wrappers bound to it, and releases
	''' the engine in Dispose. Every public member that touches the engine calls ThrowIfDisposed
	''' first.
	''' </summary>
	Public Class XlsReport
		Implements IDisposable
		Private _ManagedReport As Report = Nothing
		Private _ManagedPage As Page = Nothing
		Private _Managedwebcellreport As AdvanceSoftware.VBReport.Web.WebCellReport = Nothing
		Private _Managedcellreport As AdvanceSoftware.VBReport.CellReport = Nothing
		Private _UseWebClass As Boolean = False
		''' <summary>
		''' Once True it stays True; ThrowIfDisposed and the second pass through Dispose both read
		''' it.
		''' </summary>
		Private _Disposed As Boolean = False
		Public Sub New()
			' useWebClass defaults to False in New_Initialize, so the parameterless constructor
			' always uses the desktop CellReport.
			New_Initialize()
		End Sub
		Public Sub New(ByVal useWebClass As Boolean)
			New_Initialize(useWebClass)
		End Sub
		''' <summary>
		''' Creates one engine and builds the Report and Page wrappers on that same instance, so
		''' they and any Cell made later share it. The other engine field stays Nothing, which
		''' Dispose relies on through its IsNot Nothing checks.
		''' </summary>
		Private Sub New_Initialize(Optional ByVal useWebClass As Boolean = False)
			_UseWebClass = useWebClass
			If _UseWebClass Then
				'Web用の処理クラスを使用する
				_Managedwebcellreport = New AdvanceSoftware.VBReport.Web.WebCellReport()
				_ManagedReport = New Report(_Managedwebcellreport)
				_ManagedPage = New Page(_Managedwebcellreport)
			Else
				'通常のVBReportのクラスを使用する
				_Managedcellreport = New AdvanceSoftware.VBReport.CellReport()
				_ManagedReport = New Report(_Managedcellreport)
				_ManagedPage = New Page(_Managedcellreport)
			End If
		End Sub
#Region "IDisposable メンバ"
		Public Sub Dispose() Implements System.IDisposable.Dispose
			' このコードを変更しないでください。クリーンアップ コードは下の Dispose(ByVal disposing As Boolean) に記述します。
			Dispose(True)
			' Dispose(True) runs the cleanup first, then the runtime is told to skip finalization
			' for this object.
			GC.SuppressFinalize(Me)
		End Sub

		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			' The lock makes concurrent Dispose calls run one after another; the flag check and
			' set inside it make a second call return without disposing the engine twice.
			SyncLock Me
				If Me._Disposed Then Return
				Me._Disposed = True
				' With disposing False only the flag is set and the engine objects are left
				' untouched.
				If disposing Then
					' Only this object's references are cleared; Report or Page instances already
					' handed to callers still point at the engine disposed below.
					_ManagedPage = Nothing
					_ManagedReport = Nothing
					If _Managedwebcellreport IsNot Nothing Then
						_Managedwebcellreport.Dispose()
						_Managedwebcellreport = Nothing
					End If
					If _Managedcellreport IsNot Nothing Then
						_Managedcellreport.Dispose()
						_Managedcellreport = Nothing
					End If
				End If
			End SyncLock
		End Sub
		''' <summary>
		''' すでに破棄されている場合に例外をスローする
		''' </summary>
		''' <remarks></remarks>
		Protected Sub ThrowIfDisposed()
			' UseWebClass does not call this, so the mode can still be read after disposal.
			If _Disposed Then
				Throw New ObjectDisposedException(Me.GetType().FullName)
			End If
		End Sub

#End Region
		''' <summary>
		''' WebClassを使用するか？（Readonly)
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property UseWebClass As Boolean
			Get
				Return _UseWebClass
			End Get
		End Property
		''' <summary>
		''' CellReportクラスからCellオブジェクトを作成する
		''' </summary>
		''' <param name="cellStr">セル番地（例:"B2"）</param>
		''' <remarks></remarks>
		Public Function Cell(ByVal cellStr As String) As Cell
			' Each call makes a new wrapper and a new engine cell lookup, so calling it twice with
			' "B2" returns two distinct Cell objects.
			ThrowIfDisposed()
			If _UseWebClass Then
				Return New Cell(_Managedwebcellreport, cellStr)
			Else
				Return New Cell(_Managedcellreport, cellStr)
			End If
		End Function
		''' <summary>
		''' CellReportクラスからCellオブジェクトを作成する
		''' </summary>
		''' <param name="cellStr">セル番地（例:"B2"）</param>
		''' <param name="cx">追加幅</param>
		''' <param name="cy">追加高さ</param>
		''' <remarks></remarks>
		Public Function Cell(ByVal cellStr As String, ByVal cx As Integer, ByVal cy As Integer) As Cell
			ThrowIfDisposed()
			If _UseWebClass Then
				' cx and cy are passed to the Cell constructor, which hands them to the engine
				' unchanged.
				Return New Cell(_Managedwebcellreport, cellStr, cx, cy)
			Else
				Return New Cell(_Managedcellreport, cellStr, cx, cy)
			End If
		End Function
		''' <summary>
		''' Reportクラスを返す
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property Report() As Report
			Get
				' Returns the same Report created in New_Initialize on every read.
				ThrowIfDisposed()
				Return _ManagedReport
			End Get
		End Property
		''' <summary>
		''' ページオブジェクトを返す
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property Page() As Page
			Get
				' Returns the same Page created in New_Initialize on every read.
				ThrowIfDisposed()
				Return _ManagedPage
			End Get
		End Property
		''' <summary>
		''' CellReportオブジェクト
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Friend ReadOnly Property cellreport() As AdvanceSoftware.VBReport.CellReport
			Get
				' Gives code in this assembly the raw desktop engine; in web mode it throws a
				' plain Exception instead of returning the Nothing field.
				ThrowIfDisposed()
				If _UseWebClass Then
					Throw New Exception("UseWebClassがTrueの場合には、cellreportは使用できません。")
				Else
					Return _Managedcellreport
				End If
			End Get
		End Property
		''' <summary>
		''' WebCellReportオブジェクト
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Friend ReadOnly Property webcellreport() As AdvanceSoftware.VBReport.Web.WebCellReport
			Get
				' Mirror of cellreport: returns the web engine only in web mode and throws
				' otherwise.
				ThrowIfDisposed()
				If _UseWebClass Then
					Return _Managedwebcellreport
				Else
					Throw New Exception("UseWebClassがFalseの場合には、webcellreportは使用できません。")
				End If
			End Get
		End Property
		''' <summary>
		''' テンプレートとして使用するExcelファイルのパス
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks>
		''' FileNameプロパティを省略した場合には、FileSystem.PathName＋FileSystem.FileNameプロパティの値を使用します。
		''' </remarks>
		Public Property FileName() As String
			Get
				' Reads the template path from whichever engine is active.
				ThrowIfDisposed()
				If _UseWebClass Then
					Return _Managedwebcellreport.FileName
				Else
					Return _Managedcellreport.FileName
				End If
			End Get
			Set(ByVal value As String)
				ThrowIfDisposed()
				' The path must exist on disk before it is forwarded; a missing file raises
				' FileNotFoundException carrying that path, and the engine's FileName is left
				' unchanged.
				If Not My.Computer.FileSystem.FileExists(value) Then
					Throw New System.IO.FileNotFoundException("FileNameで指定したファイルが見つかりません。", value)
				End If
				If _UseWebClass Then
					_Managedwebcellreport.FileName = value
				Else
					_Managedcellreport.FileName = value
				End If
			End Set
		End Property
		''' <summary>
		''' 帳票出力する番号の識別に使用できるキーワード
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Property Keyword() As String
			Get
				' A plain pass-through to the engine's Keyword, guarded only by the disposal
				' check.
				ThrowIfDisposed()
				If _UseWebClass Then
					Return _Managedwebcellreport.Keyword
				Else
					Return _Managedcellreport.Keyword
				End If
			End Get
			Set(ByVal value As String)
				ThrowIfDisposed()
				If _UseWebClass Then
					_Managedwebcellreport.Keyword = value
				Else
					_Managedcellreport.Keyword = value
				End If
			End Set
		End Property
		''' <summary>
		''' Excelをmultiシートで利用する場合には、Trueを設定する
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Property ExcelMode() As Boolean
			Get
				' ExcelMode exists only on the desktop engine; both getter and setter throw in web
				' mode before reaching _Managedcellreport, which is Nothing there.
				ThrowIfDisposed()
				If _UseWebClass Then
					Throw New Exception("Web用のクラスを使用する場合には、ExcelModeは使用できません。")
				End If
				Return _Managedcellreport.ExcelMode
			End Get
			Set(ByVal value As Boolean)
				' The disposal check runs before the web-mode check, so a disposed object reports
				' ObjectDisposedException in either mode.
				ThrowIfDisposed()
				If _UseWebClass Then
					Throw New Exception("Web用のクラスを使用する場合には、ExcelModeは使用できません。")
				End If
				_Managedcellreport.ExcelMode = value
			End Set
		End Property
		''' <summary>
		''' プロジェクトへのリソースの追加などでフォントをプロジェクト内に含める
		''' </summary>
		''' <remarks>
		''' ex
		''' Me.CellReport.Pdf.EmbedFonts = New String() {"ゴシック.ttf", "明朝.ttf", "IPA明朝.ttf", "IPAゴシック.ttf", "TakaoPGothic.ttf", "TakaoPMincho.ttf", "UmePlus_Gothic.ttf"}
		''' </remarks>
		Public WriteOnly Property embedFonts() As String()
			Set(ByVal Value As String())
				' The array is assigned to the engine's Pdf.EmbedFonts as given; file names are
				' not checked here.
				ThrowIfDisposed()
				If _UseWebClass Then
					_Managedwebcellreport.Pdf.EmbedFonts = Value
				Else
					_Managedcellreport.Pdf.EmbedFonts = Value
				End If
			End Set
		End Property
		''' <summary>
		''' 外字ファイル等を指定する
		''' </summary>
		Public WriteOnly Property EUDCFiles() As String()()
			Set(ByVal Value As String()())
				' The jagged array is assigned to the engine's Pdf.EUDCFiles unchanged; the
				' meaning of its inner arrays is set by the engine, not by this wrapper.
				ThrowIfDisposed()
				If _UseWebClass Then
					_Managedwebcellreport.Pdf.EUDCFiles = Value
				Else
					_Managedcellreport.Pdf.EUDCFiles = Value
				End If
			End Set
		End Property

	End Class
#End Region
End Namespace
#Region "enumを定義する"
''' <summary>
''' 色を表す定数値です
''' </summary>
Public Enum xlColor As Integer
	''' <summary>
	''' 自動指定
	''' </summary>
	Auto = 1879048256
	''' <summary>
	''' 黒
	''' </summary>
	Black = 1879048200
	''' <summary>
	''' 白
	''' </summary>
	White = 1879048201
	''' <summary>
	''' 赤
	''' </summary>
	Red = 1879048202
	''' <summary>
	''' 緑
	''' </summary>
	Green = 1879048203
	''' <summary>
	''' 青
	''' </summary>
	Blue = 1879048204
	''' <summary>
	''' 黄
	''' </summary>
	Yellow = 1879048205
	''' <summary>
	''' 25%灰色
	''' </summary>
	Gray25 = 1879048214
	''' <summary>
	''' 50%灰色
	''' </summary>
	Gray50 = 1879048215
	''' <summary>
	''' 灰色
	''' </summary>
	Gray = 1879048216
	''' <summary>
	''' 空色
	''' </summary>
	LightBlue = 1879048219
	''' <summary>
	''' 黄緑
	''' </summary>
	LightGreen = 1879048234
	''' <summary>
	''' クリーム
	''' </summary>
	LightYellow = 1879048235
	''' <summary>
	''' 薄緑
	''' </summary>
	LightOrange = 1879048244
	''' <summary>
	''' オレンジ
	''' </summary>
	Orange = 1879048245
	''' <summary>
	''' 40%灰色
	''' </summary>
	Gray40 = 1879048247
	''' <summary>
	''' 80%灰色
	''' </summary>
	Gray80 = 1879048255
End Enum
#End Region
