' Lets the user store a billing month, chosen as an era from a combo box plus a two-digit year and
' month, in the settings table T_設定. On load it records the form's controls for Enter-key
' navigation, fills the era combo from T_元号 and shows the stored billing month split back into
' era, year and month. Registering validates the input and refuses months before the office's
' check month. It then asks twice for confirmation, updates or adds the settings row, and deletes
' T_データ rows dated one month or more before the new month. The writes go through gbSess and sit
' between BeginTrans and CommitTrans or Rollback on wkSess.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports JalviTor.Common.DateMethod.DateMethod
Friend Class Frm_Demand
	Inherits System.Windows.Forms.Form
	'***********************************************************************************************
	'　機能：請求月設定画面
	'　戻値：なし
	'　備考：
	'***********************************************************************************************
	'画面制御用
	Dim loControlName() As System.Windows.Forms.Control
	''' <summary>
	''' Set to Controls.Count at load and passed with loControlName to losubNextfocus when Enter is
	''' pressed.
	''' </summary>
	Dim loCNT As Short 'コントロールの個数
	''' <summary>
	''' True while initial values are written, so the TextChanged handlers do not jump focus during
	''' load.
	''' </summary>
	Dim loFormLoad As Boolean
	
	Private Sub Cmd_End_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_End.Click
		'終了ボタン
		Me.Close()
	End Sub
	
	Private Sub Cmd_Reg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Reg.Click
		'登録ボタン
		'US7-9後追い変更
		On Error GoTo RET_ERR
		'エラーチェック
		Dim wkDay As Date
		Dim wkRequest As Date
		' On success wkRequest receives the converted billing date; on failure the check has
		' already shown its messages and focused the first bad box.
		If lofncInputCheck(wkDay, wkRequest) <> True Then
			Exit Sub
		End If
		
		'請求月がT_事業所の請求月よりも前なら登録できない
		'２０２０年４月６日以降、請求月には「２」が設定される。
		If VB6.Format(wkRequest, "yyyy/mm") < VB6.Format(JigyoInfo.Instance.請求月チェック年月, "yyyy/mm") Then
			Dim msg As String
			msg = ""
			msg = msg & String.Format("請求月が、{0}のものは入力できません。　", JigyoInfo.Instance.請求月チェック文字列) & vbCr
			MsgBox(msg, MsgBoxStyle.Critical, "確認")
			' COM_RED marks both boxes as being in error.
			Txt_Year.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
			Txt_Month.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
			Txt_Year.Focus()
			Exit Sub
		End If
		
		'更新の確認
		Dim Inputcheck As String
		
		'処理に時間がかかる場合、マウスポインタをモジコモジコにする
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		
		'15/10/08_MVCした時に追加
		'DBのスナップショット
		wkSess.BeginTrans()
		
		' The transaction is already open before the dialogs, so answering No still reaches
		' CommitTrans with nothing written.
		Inputcheck = ""
		Inputcheck = Inputcheck & "請求月を更新します。" & vbCr
		Inputcheck = Inputcheck & "更新すると、過去分のデータが消えます。" & vbCr
		Inputcheck = Inputcheck & "よろしいですか？" & vbCr
		' MsgBox returns a number stored in a String; with Option Strict Off it is converted back
		' for the vbYes comparison.
		Inputcheck = MsgBox(Inputcheck, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton1, "確認")
		If Inputcheck = vbYes Then
			'14/05/30_ここにもう1段階確認を入れる
			Inputcheck = ""
			Inputcheck = Inputcheck & "過去分のデータを消します。" & vbCr
			Inputcheck = Inputcheck & "本当によろしいですか？" & vbCr
			Inputcheck = MsgBox(Inputcheck, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton1, "確認")
			If Inputcheck = vbYes Then
				'登録処理
				Dim wkSQL As String
				Dim rsAdd As DAO.Recordset
				Dim wkCnt As Boolean
				Dim restrictDate As Date
				
				'件数チェック
				'レコードセット設定
				wkSQL = ""
				' The count decides between editing the existing row and adding one, so an empty
				' table gets its first row and a filled one is overwritten rather than added to.
				wkSQL = wkSQL & "SELECT count(*) as cnt FROM T_設定 " & vbCr
				rsAdd = gbSess.OpenRecordset(wkSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
				
				With rsAdd
					If !cnt <> 0 Then
						wkCnt = True
					End If
				End With
				
				rsAdd.Close()
				
				'16/03/09再度...
				rsAdd = Nothing
				
				'16/03/09ココから
				wkSQL = ""
				wkSQL = wkSQL & "SELECT * FROM T_設定 " & vbCr
				rsAdd = gbSess.OpenRecordset(wkSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
				
				With rsAdd
					If wkCnt = True Then
						' Edit works on the current record of the freshly opened dynaset, which is
						' the first row returned.
						.Edit()
						!request = wkRequest
						.Update()
					Else
						.AddNew()
						!request = wkRequest
						.Update()
					End If
				End With
				rsAdd.Close()
				' Next, restrictDate is one month before the new billing month and every T_データ row
				' with request on or before it is deleted, e.g. a billing month of 1 May deletes
				' rows up to and including 1 April. The date is inserted into the SQL inside #
				' delimiters as its default text form.
				rsAdd = Nothing
				'16/03/09ココまでをUSにしよう
				
				'US7-9後追い変更
				restrictDate = DateAdd(DateInterval.Month, -1, wkRequest)
				'T_データの一ヶ月よりも前は消す
				gbSess.Execute("DELETE FROM T_データ WHERE request <= #" & restrictDate & "#")
				'更新確認メッセージ
				Inputcheck = ""
				Inputcheck = Inputcheck & "登録が完了しました。"
				MsgBox(Inputcheck, MsgBoxStyle.Information, "処理確認")
				Cmd_End.Focus()
			End If
		End If
		
		'トランザクション終了
		wkSess.CommitTrans()
		
		'マウスカーソルを元に戻す
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		Exit Sub
' Any runtime error after On Error lands here: the wkSess transaction is rolled back, the cursor
' restored and the error number and description shown.
RET_ERR: 
		
		'ロールバック
		wkSess.Rollback()
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		
		MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "エラー")
	End Sub
	
	Private Sub Frm_Demand_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
		'キーを押したとき
		Dim KeyCode As Short = eventArgs.KeyCode
		Dim Shift As Short = eventArgs.KeyData \ &H10000
		Select Case KeyCode
			Case System.Windows.Forms.Keys.Return 'Enter
				' Enter moves focus to the next control in the list collected at load.
				Call losubNextfocus(Me, loControlName, loCNT)
		End Select
	End Sub
	
	'UPGRADE_WARNING: Event Form.Load には新しい動作が含まれています。 詳細は、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="88B12AE1-6DE0-48A0-86F1-60C0686C026A"' をクリックしてください。
	Private Sub Frm_Demand_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		'画面の初期設定
		loCNT = Me.Controls.Count
		' ReDim with loCNT gives loCNT + 1 slots, indices 0 to loCNT.
		ReDim loControlName(loCNT)
		Call losubControlmember(Me, loControlName)
		
		'コンボBOXセット　Setcombo
		If lofncSetCombo("T_元号", Cbo_Demand) = False Then
			' If the era combo cannot be filled, loading stops before KeyPreview is set, so Enter
			' navigation stays off.
			Exit Sub
		End If
		
		' Raised before the initial values are written so the TextChanged auto-advance does not
		' fire.
		loFormLoad = True
		
		'初期処理　Initial
		If lofncInitial_demand() = False Then Exit Sub
		loFormLoad = False
		
		' KeyPreview lets the form's KeyDown see Enter before the focused control does.
		Me.KeyPreview = True
	End Sub
	
	Private Sub Txt_Month_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Month.TextChanged
		If loFormLoad = True Then Exit Sub
		
		'月を入力したらフォーカス移動
		If Len(Txt_Month.Text) = 2 Then
			' Two characters complete the month, so focus moves on to the register button.
			Cmd_Reg.Focus()
		End If
	End Sub
	
	Private Sub Txt_Month_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Month.Enter
		'フォーカスが入ったとき
		Txt_Month.SelectionStart = 0
		Txt_Month.SelectionLength = Len(Txt_Month.Text)
	End Sub
	
	Private Sub Txt_Month_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Month.Leave
		'フォーカスが離れたとき 数値チェック共通関数へ
		Txt_Month.Text = VB6.Format(Txt_Month.Text, "00")
		Call lofncCheckNumeric(Txt_Month, "請求月")
	End Sub
	
	Private Sub Txt_Year_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Year.TextChanged
		If loFormLoad = True Then Exit Sub
		
		'年を入力したらフォーカス移動
		If Len(Txt_Year.Text) = 2 Then
			Txt_Month.Focus()
		End If
	End Sub
	
	Private Sub Txt_Year_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Year.Enter
		'年にフォーカスが入ったとき
		Txt_Year.SelectionStart = 0
		Txt_Year.SelectionLength = Len(Txt_Year.Text)
	End Sub
	
	''' <summary>
	''' Digits and Backspace pass through; Enter and any other key become character 0 and are marked
	''' handled, so they never reach the text. Enter is still seen by the form's KeyDown, which runs
	''' before KeyPress.
	''' </summary>
	Private Sub Txt_Year_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Year.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		Select Case KeyAscii
			Case System.Windows.Forms.Keys.Back
			Case System.Windows.Forms.Keys.Enter
				KeyAscii = 0
			Case Else
				If Chr(KeyAscii) Like "[0-9]" = False Then
					KeyAscii = 0
				End If
		End Select
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	
	''' <summary>
	''' Same filtering rules as the year box.
	''' </summary>
	Private Sub Txt_Month_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Month.KeyPress
		'月　数値入力チェック
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		Select Case KeyAscii
			Case System.Windows.Forms.Keys.Back
			Case System.Windows.Forms.Keys.Enter
				KeyAscii = 0
			Case Else
				If Chr(KeyAscii) Like "[0-9]" = False Then
					KeyAscii = 0
				End If
		End Select
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	
	Private Function lofncInitial_demand() As Boolean
		'初期処理　Initial
		Dim wkbln_ret As Boolean
		wkbln_ret = False
		
		' The first era is the default; lofncSearchData then selects the stored era when a
		' settings row exists.
		Cbo_Demand.SelectedIndex = 0
		
		Txt_Year.Text = ""
		Txt_Month.Text = ""
		
		' The system window background colour restores the normal look.
		Txt_Year.BackColor = System.Drawing.SystemColors.Window
		Txt_Month.BackColor = System.Drawing.SystemColors.Window
		
		Call lofncSearchData()
		
		wkbln_ret = True
		lofncInitial_demand = wkbln_ret
	End Function
	
	''' <summary>
	''' Collects every error message into szMsgAry, paints bad boxes red and remembers the first
	''' failing control in typ_FirstErr. It returns True and fills both ByRef outputs only when no
	''' error was found.
	''' </summary>
	Private Function lofncInputCheck(Optional ByRef wkDay As Date = Nothing, Optional ByRef wkDate As Date = Nothing) As Boolean
		'機能：入力チェック
		'戻値：True-OK False-チェックエラー
		'備考：
		Const cFUNC_NAME As String = "lofncInputCheck"
		Dim ii As Short
		Dim iiWarekiStr As String
		Dim wkRequest As Date '請求月
		Dim wkToday As Date
		Dim lngDate As Integer
		Dim wkDateBox As String
		Dim wkRequestStr As String = ""
		
		'初期処理
		
		'**********************************************************************
		'エラーチェック
		'**********************************************************************
		'初期処理
		lofncInputCheck = False
		iiWarekiStr = ""
		
		'//クリア
		typ_FirstErr.obErrControl = Nothing
		typ_FirstErr.szErrMsgNo = ""
		szMsgAry = ""
		iErrFlg = 0
		
		'年
		If IsDBNull(Txt_Year.Text) = True Or Trim(Txt_Year.Text) = "" Then
			Call lofncComMessageArray("ERR01", szMsgAry, False, "年", "")
			Call losubCheckFirstErr(typ_FirstErr, Txt_Year, "ERR01", "年", "")
			Txt_Year.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
			iErrFlg = 1
		Else
			Call losubEntRepaint(Me, Txt_Year)
		End If
		
		'月
		If IsDBNull(Txt_Month.Text) = True Or Trim(Txt_Month.Text) = "" Then
			Call lofncComMessageArray("ERR01", szMsgAry, False, "月", "")
			Call losubCheckFirstErr(typ_FirstErr, Txt_Month, "ERR01", "月", "")
			Txt_Month.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
			iErrFlg = 1
			' An empty month skips the 1–12 range check, since there is no value to compare.
			GoTo JMP_ERR
		Else
			Call losubEntRepaint(Me, Txt_Month)
		End If
		
		'月の値（１～１２）
		If Trim(Txt_Month.Text) > 12 Or Trim(Txt_Month.Text) = 0 Then
			Call lofncComMessageArray("ERR02", szMsgAry, False, "月", "")
			Call losubCheckFirstErr(typ_FirstErr, Txt_Month, "ERR02", "月", "")
			Txt_Month.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
			iErrFlg = 1
		Else
			Call losubEntRepaint(Me, Txt_Month)
		End If
JMP_ERR: 
		
		'後で日付項目にセットする文字列を編集する
		If (IsDBNull(Txt_Year.Text) = False AndAlso Trim(Txt_Year.Text) <> "") AndAlso _
			(IsDBNull(Txt_Month.Text) = False AndAlso Trim(Txt_Month.Text) <> "") AndAlso Trim(Txt_Month.Text) <= 12 AndAlso Trim(Txt_Month.Text) >= 1 Then
			
			'年月から日付型に変換する
			wkToday = Today
			' wkToday is reassigned from its "YYYY/MM" text and is what the caller receives as
			' wkDay.
			wkToday = VB6.Format(wkToday, "YYYY/MM")
			' The first character of the selected era item is joined with year and month, e.g. an
			' item starting with X, year "06" and month "04" give "X0604". The nullable conversion
			' rejects combinations it cannot turn into a date.
			wkDateBox = Mid(Cbo_Demand.Text, 1, 1)
			wkRequestStr = wkDateBox & Txt_Year.Text & Txt_Month.Text
			If WarekiNumberStringToDateTimeNullable(wkRequestStr).HasValue = False Then
				Call lofncComMessageArray("ERR02", szMsgAry, False, "請求月", "")
				Call losubCheckFirstErr(typ_FirstErr, Txt_Year, "ERR02", "請求月", "")
				Txt_Year.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
				Txt_Month.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
				iErrFlg = 1
			Else
				Call losubEntRepaint(Me, Txt_Year)
				Call losubEntRepaint(Me, Txt_Month)
			End If
			
		End If
		
		'**********************************************************************
		'入力チェック処理終了
		'**********************************************************************
		If iErrFlg = 1 Then
			With typ_FirstErr
				' The final True argument shows all collected messages at once; control then falls
				' through to focus the first failing control.
				ii = lofncComMessageArray("", szMsgAry, True)
			End With
		Else
			wkDay = wkToday
			' The non-nullable conversion runs only after the nullable one has already accepted
			' the same string.
			wkDate = WarekiNumberStringToDateTime(wkRequestStr)
			
			lofncInputCheck = True
			Exit Function
		End If
		
JMP_ERR2: 
		'エラーの場合の処理
		If iErrFlg = 1 Then
			' Focuses the first error control and selects its whole text unless it is a combo box.
			typ_FirstErr.obErrControl.Focus()
			If Not TypeOf typ_FirstErr.obErrControl Is System.Windows.Forms.ComboBox Then
				CType(typ_FirstErr.obErrControl, System.Windows.Forms.TextBox).SelectionStart = 0
				CType(typ_FirstErr.obErrControl, System.Windows.Forms.TextBox).SelectionLength = Len(typ_FirstErr.obErrControl.Text)
			End If
		End If
	End Function
	
	''' <summary>
	''' Matches wkCode against the part of each item before ":", or against the whole item when it
	''' has no colon, and selects the first match. It returns False for a blank code or when no item
	''' matches.
	''' </summary>
	Private Function lofncSelectComboList(ByRef obCombo As System.Windows.Forms.ComboBox, ByRef wkCode As String) As Boolean
		'機能：選択するコンボボックスの項目をコードを元に選択する
		'戻値：True-OK False-該当するコードがない
		'備考：コンボボックスにコードを該当するコードを探し、そこを選択項目にする。
		
		Const cFUNC_NAME As String = "lofncSelectComboList"
		Dim sTrim As String
		
		'**********************************************************************
		'処理開始
		'**********************************************************************
		'初期処理
		lofncSelectComboList = False
		
		On Error GoTo JMP_ERR
		
		If Trim(wkCode) = "" Then
			Exit Function
		End If
		
		Dim wHcode, wTr As Short
		For wHcode = 0 To obCombo.Items.Count - 1 '調べる都道府県の数
			' For an item "3:X", InStr returns 2, so one character "3" is compared with the code.
			wTr = InStr(VB6.GetItemString(obCombo, wHcode), ":") '左から「：」までの文字数を得る
			If wTr > 0 Then
				wTr = wTr - 1
			Else
				wTr = Len(VB6.GetItemString(obCombo, wHcode))
			End If
			If wkCode = Microsoft.VisualBasic.Left(VB6.GetItemString(obCombo, wHcode), wTr) Then
				obCombo.SelectedIndex = wHcode
				lofncSelectComboList = True
				Exit Function
			End If
		Next wHcode
		Exit Function
JMP_ERR: 
		MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "エラー")
	End Function
	
	Private Function lofncSearchData() As Object
		'機能：請求月検索
		'戻り値：True-OK False-なし
		'備考：
		Dim bln_ret As Object
		Dim wkSQL As String
		Dim rsAdd As DAO.Recordset
		Const cFUNC_NAME As String = "lofncSearchData"
		Dim wkRequest As String
		Dim sWareki As String
		Dim sYY As String
		
JMP_ERR: 
		
		'戻り値初期化
		bln_ret = False
		
		'レコードセット設定
		wkSQL = ""
		wkSQL = wkSQL & "SELECT request FROM T_設定 " & vbCr
		' Only the first row of T_設定 is read; an empty table leaves the defaults from
		' lofncInitial_demand.
		rsAdd = gbSess.OpenRecordset(wkSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
		
		With rsAdd
			If .EOF = False Then
				
				'日付項目を年月に再編成
				wkRequest = DateTimeToWarekiKanji(!request, WarekiKanjiType.GyNenTsuki)
				
				'元号名取得
				sWareki = Microsoft.VisualBasic.Left(wkRequest, 2)
				
				'元号コード取得
				wkSQL = ""
				' The era name is the first two characters of the formatted date; quotes are
				' doubled before it is placed in the SQL, and the matching code selects the combo
				' item.
				wkSQL = wkSQL & "SELECT * FROM T_元号 WHERE name='" & Replace(sWareki, "'", "''") & "'" & vbCr
				rsAdd.Close()
				rsAdd = gbSess.OpenRecordset(wkSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
				
				With rsAdd
					If .EOF = False Then
						Call lofncSelectComboList(Cbo_Demand, !code)
					End If
				End With
				
				' Characters 3–4 give the year and 6–7 the month, which expects a two-character
				' era name, a two-digit year, one separator and a two-digit month.
				Txt_Year.Text = Mid(wkRequest, 3, 2)
				Txt_Month.Text = Mid(wkRequest, 6, 2)
				
			End If
		End With
		
		' Closes whichever recordset is open at this point: the era lookup when a row was found,
		' otherwise the settings query.
		rsAdd.Close()
		rsAdd = Nothing
		
		'正常終了
		bln_ret = True
		lofncSearchData = bln_ret
		Exit Function
JMP_ERR2: 
	End Function
	
	Private Sub Txt_Year_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Year.Leave
		'フォーカスが離れたとき　数値チェック共通関数へ
		Txt_Year.Text = VB6.Format(Txt_Year.Text, "00")
		Call lofncCheckNumeric(Txt_Year, "請求月")
	End Sub
End Class
