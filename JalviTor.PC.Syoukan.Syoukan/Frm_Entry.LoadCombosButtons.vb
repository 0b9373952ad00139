' Event handlers for a data-entry form. Selecting from the code combos fills companion text boxes,
' and choosing a diagnosis era checks the diagnosis month against the request month and a
' configured lower bound. The buttons cancel, delete, register or close. Registering upserts the
' T_基本 and T_データ rows inside one transaction begun on wkSess, with the recordsets opened through
' gbSess. Deleting removes the T_データ row keyed by city, recipient, diagnosis month and branch
' number. The flags loOnLoad, loOnInitial and loKeyLock suppress the diagnosis checks during load,
' initialisation and key changes, and each failed check sets loDay.
Option Strict Off
Option Explicit On

Imports JalviTor.Common.DateMethod
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class Frm_Entry
    Inherits System.Windows.Forms.Form

	''' <summary>
	''' Copies the part after the first colon of the selected item into Txt_BD, so "3:X" gives "X".
	''' With no colon, InStr returns 0 and Mid from position 1 copies the whole trimmed text.
	''' </summary>
	Private Sub Cbo_BD_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cbo_BD.SelectedIndexChanged

		If Trim(Cbo_BD.Text) <> "" Then
			Dim qq As Short
			qq = InStr(Trim(Cbo_BD.Text), ":")
            Txt_BD.Text = Mid(Trim(Cbo_BD.Text), qq + 1)
		End If
	End Sub

	''' <summary>
	''' Copies the part before the first colon into Txt_Hospitalization, so "1:X" gives "1". Each
	''' item is expected to contain a colon, because Left is given qq - 1.
	''' </summary>
	Private Sub Cbo_Hospitalization_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cbo_Hospitalization.SelectedIndexChanged
        If Trim(Cbo_Hospitalization.Text) <> "" Then
            Dim qq As Short
            qq = InStr(Trim(Cbo_Hospitalization.Text), ":")
            Txt_Hospitalization.Text = Strings.Left(Trim(Cbo_Hospitalization.Text), qq - 1)
        End If
    End Sub

	''' <summary>
	''' Same split as the hospitalization combo: the code before the first colon goes to
	''' Txt_Insurance.
	''' </summary>
	Private Sub Cbo_Insurance_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cbo_Insurance.SelectedIndexChanged
        If Trim(Cbo_Insurance.Text) <> "" Then
            Dim qq As Short
            qq = InStr(Trim(Cbo_Insurance.Text), ":")
            Txt_Insurance.Text = Strings.Left(Trim(Cbo_Insurance.Text), qq - 1)
        End If
    End Sub

	''' <summary>
	''' Copies the era name after the colon into Txt_Diagonosis. It then validates the diagnosis
	''' month and, once every key field is filled, looks up an existing record.
	''' </summary>
	Private Sub Cbo_Diagonosis_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cbo_Diagonosis.SelectedIndexChanged
		
		Dim qq As Short
		
        'キーチェンジ中？
        If loKeyLock = True Then
            ' While a key change is in progress, neither the era text nor the checks run.
            Exit Sub
        End If

		If Trim(Cbo_Diagonosis.Text) <> "" Then
			qq = InStr(Trim(Cbo_Diagonosis.Text), ":")
            Txt_Diagonosis.Text = Mid(Trim(Cbo_Diagonosis.Text), qq + 1)
        End If


		'＊エラーチェック　実診療年月が請求月より大きくないか？
        Dim yy As String
        Dim mm As String
        Dim tmpY As String
        Dim tmpM2 As String
        Dim tmpAns As String
		
		yy = Trim(Txt_Diagonosis_Y.Text)
		mm = Trim(Txt_Diagonosis_M.Text)
		
		'* 実診療年月の入力チェック
		If yy <> "" And mm <> "" And loOnLoad = False And loOnInitial = False Then
			' Builds "era + year年month月". The "01日" appended below turns it into the first day of
			' that month, so all comparisons are month-to-month.
			tmpY = Txt_Diagonosis.Text & yy & "年" & mm & "月"
            ' The code treats DateTime.MinValue from the converter as an unparsable date. It
            ' warns, returns focus to the year box and sets loDay.
            If DateMethod.WarekiKanjiggyyMMddToDateTime(tmpY & "01日") = DateTime.MinValue Then
                tmpM2 = ""
                tmpM2 = tmpM2 & "実診療年月の入力に誤りがあります" & Chr(13)
                MsgBox(tmpM2, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "処理確認")
                Txt_Diagonosis_Y.Focus()
                loDay = True
                Exit Sub
            End If

            ' The diagnosis month may not be later than the request month in Txt_Request, which is
            ' also read as the first of its month.
            If DateMethod.WarekiKanjiggyyMMddToDateTime(tmpY & "01日") > DateMethod.WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日") Then
                tmpM2 = ""
                tmpM2 = tmpM2 & "実診療年月に請求月より未来の年月が入力されています。" & "　" & Chr(13)
                MsgBox(tmpM2, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "処理確認")
                Txt_Diagonosis_Y.Focus()
                loDay = True
                Exit Sub
            End If

            ' Months earlier than the configured check date from JigyoInfo are rejected, and the
            ' message shows the configured text.
            If DateMethod.WarekiKanjiggyyMMddToDateTime(tmpY & "01日") < DateMethod.DateNumberToDateTime(JigyoInfo.Instance.実診療年月チェック西暦数値年月日) Then
                tmpM2 = ""
                tmpM2 = tmpM2 & String.Format("実診療年月が、{0}のものは入力できません。　", JigyoInfo.Instance.実診療年月チェック文字列) & Chr(13)
                MsgBox(tmpM2, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "処理確認")
                Txt_Diagonosis_Y.Focus()
                loDay = True
                Exit Sub
            End If

            Dim tmpM As Short
            ' The months between diagnosis and request. For example, diagnosis in January of year
            ' N and request in February of year N+3 gives 37.
            tmpM = DateDiff(DateInterval.Month, DateMethod.WarekiKanjiggyyMMddToDateTime(tmpY & "01日"), DateMethod.WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日"))

            ' At 37 months or more, registration is allowed only after confirmation. At 36 months
            ' the entry passes with no prompt.
            If tmpM >= 37 Then
                '37ヶ月以上さかのぼった年月が入力されてないかチェックする
                tmpM2 = ""
                tmpM2 = tmpM2 & "請求月より37ヶ月以上過去の年月が入力されていますが、" & Chr(13)
                tmpM2 = tmpM2 & "登録してもよろしいですか？" & Chr(13)
                tmpAns = MsgBox(tmpM2, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "入力チェック")
                ' Only No stops here.
                If tmpAns = MsgBoxResult.No Then
                    Txt_Diagonosis_Y.Focus()
                    loDay = True
                    Exit Sub
                End If
            End If
        End If

        '*** メインキーが既に登録されているか確認するための　キー表示　***
        If Trim(Txt_City.Text) = "" Or Trim(Txt_Recipient.Text) = "" Or Trim(Cbo_Diagonosis.Text) = "" Or Trim(Txt_Diagonosis_Y.Text) = "" Or Trim(Txt_Diagonosis_M.Text) = "" Then
            '何もしない
        Else
            'マスクされているならキーロックを解除する
            If lofncKeyLock(True, &H8000000F) = False Then
                ' Runs in order: unlock the key, change the editable state, then search for
                ' existing data. The first step that returns False ends the handler, so the later
                ' steps are skipped.
                Exit Sub
            End If
            If lofncEnableChange(True, &H80000005) = False Then
                Exit Sub
            End If
            If lofncSearchData() = False Then
                'キーチェンジ中打ち切り
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the check-mark screen through SubGamen.
    ''' </summary>
    Private Sub Cmd_Link_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Link.Click
        'チェックマーク画面の呼び出し
        Call SubGamen()
    End Sub

    ''' <summary>
    ''' After confirmation, clears the form through lofncInitial before releasing the key lock.
    ''' Either step returning False leaves Cmd_Link and the focus unchanged.
    ''' </summary>
    Private Sub Cmd_Can_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Can.Click
        '*** キャンセルボタンクリック ***


        Dim tmpM As String

        Dim make_msg As String = ""

        make_msg = make_msg & "表示されているデータをキャンセルします。" & Chr(13)
        make_msg = make_msg & "よろしいですか？" & Chr(13)

        tmpM = MsgBox(make_msg, MsgBoxStyle.YesNo + MsgBoxStyle.Question, "キャンセル確認")
        If tmpM = MsgBoxResult.No Then
            Exit Sub
        End If

        If lofncInitial() = False Then
            Exit Sub
        End If

        If lofncKeyLock(False, &H80000005) = False Then
            Exit Sub
        End If

        Cmd_Link.Enabled = False
        Txt_City.Focus()

    End Sub

    ''' <summary>
    ''' Deletes the single T_データ row identified by city, recipient, diagnosis month and the branch
    ''' number in Txt_Eda.
    ''' </summary>
    Private Sub Cmd_Del_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Del.Click
        '*** 削除ボタンクリック ***

        On Error GoTo Err_Handler

        Dim tmp As String
        Dim tmp_Eda As String
        Dim tmp_City As String
        Dim tmp_Recipient As String
        Dim tmp_Diagonosis As String
        Dim tmp_Sql As String


        Dim make_msg As String = ""
        make_msg = make_msg & "データを削除します。" & Chr(13)
        make_msg = make_msg & "よろしいですか？" & Chr(13)


        tmp = MsgBox(make_msg, MsgBoxStyle.YesNo + MsgBoxStyle.Question, "削除確認")
        If tmp = MsgBoxResult.No Then
            Exit Sub
        End If

        '枝番退避
        tmp_Eda = Txt_Eda.Text

        '砂時計 
        Cursor.Current = Cursors.WaitCursor
        ' The transaction is begun and committed on wkSess, while the DELETE itself is executed
        ' through gbSess.
        wkSess.BeginTrans()

        tmp_City = Txt_City.Text
        tmp_Recipient = Txt_Recipient.Text
        tmp_Diagonosis = Txt_Diagonosis.Text & Txt_Diagonosis_Y.Text & "年" & Txt_Diagonosis_M.Text & "月"
        ' The era date is converted to the first of the month, then formatted as yyyy/mm/dd for
        ' the #...# date literal in the SQL.
        tmp_Diagonosis = DateMethod.WarekiKanjiggyyMMddToDateTime(tmp_Diagonosis & "01日").ToString()
        tmp_Diagonosis = VB6.Format(tmp_Diagonosis, "yyyy/mm/dd")

        ''*** T_データレコードの削除 ***
        tmp_Sql = ""
        tmp_Sql = tmp_Sql & "DELETE * FROM T_データ " & vbCr
        ' Single quotes are doubled so the text values can be embedded in the quoted SQL literals.
        tmp_Sql = tmp_Sql & " WHERE code      = '" & Replace(tmp_City, "'", "''") & "'" & vbCr
        tmp_Sql = tmp_Sql & "   AND recipient = '" & Replace(tmp_Recipient, "'", "''") & "'" & vbCr
        tmp_Sql = tmp_Sql & "   AND diagnosis = #" & tmp_Diagonosis & "#" & vbCr
        ' A branch number that is not numeric makes CLng raise. That jumps to Err_Handler, where the
        ' transaction is rolled back.
        tmp_Sql = tmp_Sql & "   AND eda = " & CLng(tmp_Eda) & vbCr

        gbSess.Execute(tmp_Sql)

        wkSess.CommitTrans()

        make_msg = ""
        make_msg = make_msg & "削除しました。" & Chr(13)
        MsgBox(make_msg, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "処理確認")

        '砂時計戻し
        Cursor.Current = Cursors.Default


        '初期化
        If lofncInitial() = False Then
            Exit Sub
        End If

        Cmd_Link.Enabled = False
        Txt_City.Focus()
        Exit Sub

' Any runtime error after the confirmation lands here. The transaction is rolled back, the cursor
' is restored and the error number and description are shown, while the form keeps its current
' contents.
Err_Handler:

        wkSess.Rollback()
        Cursor.Current = Cursors.Default
        MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "エラー")
    End Sub

    Private Sub Cmd_End_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_End.Click
        '*** 終了ボタンクリック ***

        'Msg表示
        If MsgBox("終了してもよろしいですか？", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "確認") = MsgBoxResult.No Then
            Exit Sub
        End If

        Close()

    End Sub

    ''' <summary>
    ''' After confirmation and lofncInputCheck, upserts the recipient's base row in T_基本 and the
    ''' claim row in T_データ inside one transaction, then reinitialises the form.
    ''' </summary>
    Private Sub Cmd_Reg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Reg.Click
        '*** 登録ボタンクリック ***
        On Error GoTo Err_Handler

        Dim tmpM As String
        Dim tmpY As String

        Dim tmpEda As String
        Dim Rs As DAO.Recordset
        Dim tSet As DAO.Recordset
        Dim sqlstring As String

        Dim make_msg As String = ""
        make_msg = make_msg & "データを登録します。" & Chr(13)
        make_msg = make_msg & "よろしいですか？" & Chr(13)

        tmpM = MsgBox(make_msg, MsgBoxStyle.YesNo + MsgBoxStyle.Question, "登録確認")
        If tmpM = MsgBoxResult.No Then
            Exit Sub
        End If

        ' Input validation runs before the wait cursor and the transaction, so a failed check
        ' needs no rollback.
        If lofncInputCheck() = False Then
            Exit Sub
        End If



        '砂時計 
        Cursor.Current = Cursors.WaitCursor

        Call wkSess.BeginTrans()

        '枝番退避
        tmpEda = Txt_Eda.Text

        Dim City As String
        Dim Recipient As String
        Dim Diagonosis As String

        City = Txt_City.Text
        Recipient = Txt_Recipient.Text
        Diagonosis = Txt_Diagonosis.Text & Txt_Diagonosis_Y.Text & "年" & Txt_Diagonosis_M.Text & "月"
        ' Same conversion as in delete: the diagnosis era, year and month become a first-of-month
        ' date in yyyy/mm/dd form, which is used both as the search key and as the stored value.
        Diagonosis = DateMethod.WarekiKanjiggyyMMddToDateTime(Diagonosis & "01日").ToString()
        Diagonosis = VB6.Format(Diagonosis, "yyyy/mm/dd")

        '**** T_基本にレコード追加 ****
        sqlstring = ""
        sqlstring = sqlstring & "SELECT * FROM T_基本 " & vbCr
        sqlstring = sqlstring & " WHERE code      = '" & Replace(City, "'", "''") & "'" & vbCr
        sqlstring = sqlstring & "   AND recipient = '" & Replace(Recipient, "'", "''") & "'" & vbCr
        ' T_基本 is keyed by code and recipient. With no match, a new row gets the key fields. With
        ' a match, the existing row is edited. In both cases every field below is overwritten.
        Rs = gbSess.OpenRecordset(sqlstring, DAO.RecordsetTypeEnum.dbOpenDynaset)
        With Rs
            If .EOF = True Then
                .AddNew()
                .Fields("code").Value = City
                .Fields("recipient").Value = Recipient
            Else
                .Edit()
            End If
            .Fields("name").Value = Trim(Txt_Name.Text)

            ' The birthday is built from the full era, year, month and day, unlike the month-only
            ' diagnosis and request dates.
            tmpY = Txt_BD.Text & Txt_BD_Y.Text & "年" & Txt_BD_M.Text & "月" & Txt_BD_D.Text & "日"
            tmpY = DateMethod.WarekiKanjiggyyMMddToDateTime(tmpY).ToString()

            .Fields("birthday").Value = VB6.Format(tmpY, "yyyy/mm/dd")

            ' GetItemData stores the data value attached to the selected item, not its displayed
            ' text.
            .Fields("n_insurance").Value = VB6.GetItemData(Cbo_Insurance, Cbo_Insurance.SelectedIndex)
            .Fields("n_insurance_no").Value = Txt_InsuranceNo.Text
            ' The ratio is stored as NULL when no rate name is shown or the rate box is blank.
            ' Otherwise the trimmed rate text is stored.
            If Lbl_RateName.Text = "" Then
                .Fields("n_ratio").Value = System.DBNull.Value
            Else
                .Fields("n_ratio").Value = IIf(Trim(Txt_Rate.Text) = "", System.DBNull.Value, Trim(Txt_Rate.Text))
            End If
            .Fields("PublicPay1").Value = Txt_PublicPay1.Text
            .Fields("PublicPay2").Value = Txt_PublicPay2.Text
            .Update()
        End With

        ''*** T_データレコードの登録 ***
        sqlstring = ""
        sqlstring = sqlstring & "SELECT * FROM T_データ " & vbCr
        sqlstring = sqlstring & " WHERE code      = '" & Replace(City, "'", "''") & "'" & vbCr
        sqlstring = sqlstring & "   AND recipient = '" & Replace(Recipient, "'", "''") & "'" & vbCr
        sqlstring = sqlstring & "   AND diagnosis = #" & Diagonosis & "#" & vbCr
        ' The branch number must convert with CLng. Otherwise the error handler rolls everything
        ' back, including the T_基本 change made above.
        sqlstring = sqlstring & "   AND eda = " & CLng(tmpEda) & vbCr

        tSet = gbSess.OpenRecordset(sqlstring, DAO.RecordsetTypeEnum.dbOpenDynaset)

        With tSet
            If .EOF = True Then
                .AddNew()
                ' When no city name is shown, an empty code is written instead of Txt_City.
                .Fields("code").Value = IIf(Lbl_CityName.Text = "", "", City)
                .Fields("recipient").Value = Recipient
                .Fields("diagnosis").Value = Diagonosis
                .Fields("eda").Value = tmpEda
            Else
                .Edit()
            End If
            .Fields("total").Value = Txt_Total.Text
            .Fields("payment").Value = Txt_Payment.Text
            ' The request month is stored as the first of that month, in the same format as the
            ' diagnosis.
            .Fields("request").Value = VB6.Format(DateMethod.WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日").ToString(), "yyyy/mm/dd")
            .Fields("insurance").Value = VB6.GetItemData(Cbo_Insurance, Cbo_Insurance.SelectedIndex)
            .Fields("insurance_no").Value = Txt_InsuranceNo.Text

            .Fields("hospitalization").Value = VB6.GetItemData(Cbo_Hospitalization, Cbo_Hospitalization.SelectedIndex)

            If Lbl_RateName.Text = "" Then
                .Fields("ratio").Value = System.DBNull.Value
            Else
                .Fields("ratio").Value = IIf(Trim(Txt_Rate.Text) = "", System.DBNull.Value, Trim(Txt_Rate.Text))
            End If
            ' Treatment follows the same rule as the ratio, gated on Lbl_TreatmentName.
            If Lbl_TreatmentName.Text = "" Then
                .Fields("treatment").Value = System.DBNull.Value
            Else
                .Fields("treatment").Value = IIf(Trim(Txt_Treatment.Text) = "", System.DBNull.Value, Trim(Txt_Treatment.Text))
            End If
            ' Here empty public-pay numbers become NULL, whereas T_基本 above stores the text boxes
            ' as they are.
            .Fields("PublicPay1").Value = IIf(Txt_PublicPay1.Text = "", System.DBNull.Value, Txt_PublicPay1.Text)
            .Fields("PublicPay2").Value = IIf(Txt_PublicPay2.Text = "", System.DBNull.Value, Txt_PublicPay2.Text)
            .Update()
        End With

        Call wkSess.CommitTrans()


        make_msg = ""
        make_msg = make_msg & "登録が完了しました。" & Chr(13)
        MsgBox(make_msg, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "処理確認")
        ' On success the recordsets are closed after the commit and the message; Err_Handler closes them on an error.
        Rs.Close()
        tSet.Close()
        Rs = Nothing
        tSet = Nothing

        '初期化
        If lofncInitial() = False Then
            Exit Sub
        End If

        '砂時計戻し
        Cursor.Current = Cursors.Default

        Cmd_Link.Enabled = False
        Txt_City.Focus()
        Exit Sub

Err_Handler:
        ' Either recordset may still be Nothing here, depending on how far the method got before
        ' the error.
        If Rs IsNot Nothing Then Rs.Close()
        If tSet IsNot Nothing Then tSet.Close()
        wkSess.Rollback()
        Cursor.Current = Cursors.Default
        MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "エラー")
    End Sub

    ''' <summary>
    ''' Fills the combos and list boxes from their master tables, records the form's controls for
    ''' Enter-key navigation and attaches Enter handlers to the text boxes.
    ''' </summary>
    Private Sub Frm_Entry_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Me.Lbl_No.Text = JigyoInfo.Instance.入力画面受給者番号文字列

        ' Set while loading so that the diagnosis check in Cbo_Diagonosis_SelectedIndexChanged
        ' stays silent as the combos are filled.
        loOnLoad = True
        'コントロール数の格納

        loCNT = Me.Controls.Count

        '配列数の更新
        ReDim loControlName(loCNT)

        'コントロールの格納
        Call losubControlmember(Me, loControlName)

        ' A failing fill exits Load immediately, leaving loOnLoad True and KeyPreview unset. The
        ' controls recorded into loControlName are those counted just above.
        If lofncSetCombo("SELECT * FROM T_市町村", Lst_City) = False Then Exit Sub
        If lofncSetCombo("SELECT * FROM T_元号", Cbo_Diagonosis) = False Then Exit Sub
        ' The birthday era combo comes from the configured era table, ordered by code descending.
        If lofncSetCombo(String.Format("SELECT * FROM {0} ORDER BY {1}.code DESC", JigyoInfo.Instance.生年月日元号マスタ, JigyoInfo.Instance.生年月日元号マスタ),
                         Cbo_BD) = False Then Exit Sub
        If lofncSetCombo("SELECT * FROM T_保険種別", Cbo_Insurance) = False Then Exit Sub
        If lofncSetCombo("SELECT * FROM T_入外区分", Cbo_Hospitalization) = False Then Exit Sub
        If lofncSetCombo("SELECT * FROM T_診療科", Lst_Treatment) = False Then Exit Sub
        If lofncInitial() = False Then Exit Sub

        'リストボックスには直接イベントを実装してしまっている事が多いので、ソース行数短縮化の為
        'Label等の不要なコントロールは検索対象外とする
        Dim ctrlItem As Control

        For Each ctrlItem In Me.Controls

            ' Select Case True takes the first case whose test is True. Lst_City and Lst_Treatment
            ' get no handler. Txt_City gets only SetVisibleFalse_LstTreatment, Txt_Treatment gets
            ' only SetVisibleFalse_LstCity, and every other TextBox gets both.
            Select Case True
                Case ctrlItem Is Lst_City
                Case ctrlItem Is Txt_City
                    '非表示領域に隠す
                    If TypeOf ctrlItem Is TextBox Then
                        AddHandler CType(ctrlItem, TextBox).Enter, AddressOf Me.SetVisibleFalse_LstTreatment
                    End If
                Case ctrlItem Is Lst_Treatment
                Case ctrlItem Is Txt_Treatment
                    '非表示領域に隠す
                    If TypeOf ctrlItem Is TextBox Then
                        AddHandler CType(ctrlItem, TextBox).Enter, AddressOf Me.SetVisibleFalse_LstCity
                    End If
                Case Else
                    '非表示領域に隠す
                    If TypeOf ctrlItem Is TextBox Then
                        AddHandler CType(ctrlItem, TextBox).Enter, AddressOf Me.SetVisibleFalse_LstCity
                        AddHandler CType(ctrlItem, TextBox).Enter, AddressOf Me.SetVisibleFalse_LstTreatment
                    End If
            End Select
        Next

        ' KeyPreview lets Frm_Entry_KeyDown see key presses before the focused control does, which
        ' the Enter handling relies on.
        KeyPreview = True
        loOnLoad = False

    End Sub
    ''' <summary>
    ''' Pressing Enter anywhere on the form moves the focus using the control list filled in Load,
    ''' and loCNT bounds that list.
    ''' </summary>
    Private Sub Frm_Entry_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        'KeyDownは全部で
        Select Case KeyCode
            Case System.Windows.Forms.Keys.Enter
                losubNextfocus(Me, loControlName, loCNT)
            Case Else
        End Select
    End Sub
End Class
