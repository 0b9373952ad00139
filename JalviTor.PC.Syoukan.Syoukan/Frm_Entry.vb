' Declares part of a Windows Forms form: the constructor builds the controls through
' InitializeComponent, Dispose frees the designer's component container before the base form
' cleans up, and the WithEvents control fields let handlers in the class bind with Handles
' clauses.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class Frm_Entry
	Inherits System.Windows.Forms.Form
#Region "Windows フォーム デザイナで生成されたコード "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		' The base Form must be constructed before InitializeComponent creates and attaches child
		' controls.
		MyBase.New()
		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()
	End Sub
	'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		' Components are released only on an explicit Dispose, not on the finalizer path where
		' Disposing is False.
		If Disposing Then
			' The container stays Nothing when the form holds no container-owned component.
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		' The base Dispose runs last for either Disposing value, so the form's own resources are
		' always released.
		MyBase.Dispose(Disposing)
	End Sub
	'Windows フォーム デザイナで必要です。
	Private components As System.ComponentModel.IContainer
	''' <summary>
	''' ToolTip1 lacks WithEvents, so no Handles clause can bind to its events.
	''' </summary>
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents Lst_Treatment As System.Windows.Forms.ListBox
	Public WithEvents Txt_PublicPay2 As System.Windows.Forms.TextBox
	Public WithEvents Txt_PublicPay1 As System.Windows.Forms.TextBox
	Public WithEvents Lst_City As System.Windows.Forms.ListBox
	Public WithEvents Txt_Eda As System.Windows.Forms.TextBox
	Public WithEvents Cmd_Link As System.Windows.Forms.Button
	Public WithEvents Lst_Rate As System.Windows.Forms.ListBox
	Public WithEvents Txt_City As System.Windows.Forms.TextBox
	Public WithEvents Txt_Diagonosis As System.Windows.Forms.TextBox
	Public WithEvents Txt_Diagonosis_Y As System.Windows.Forms.TextBox
	Public WithEvents Cbo_Diagonosis As System.Windows.Forms.ComboBox
#End Region
	
	''' <summary>
	''' These class-level fields are private to the form and start as Nothing, zero or False until
	''' assigned.
	''' </summary>
	Dim loControlName() As System.Windows.Forms.Control
	Dim loCNT As Short
	Dim loClick As Boolean
	Dim loKeyLock As Boolean
	Dim loDay As Boolean
	Dim loOnLoad As Boolean
	Dim loOnInitial As Boolean
	
End Class
