' Validates the patient entry form before it is saved, returning True only when the entry may be
' registered. The first phase checks required fields, birthday date logic and the public-expense
' codes. Each failure appends a message through lofncComMessageArray, records the first bad
' control through losubCheckFirstErr and paints the field red. Fields that pass are repainted
' through losubEntRepaint. If any error was found, the collected messages are shown together and
' the first bad control gets focus. Otherwise a second phase asks Yes/No warnings (insurer check
' digit, amount mismatch, duplicate record) against the gbSess DAO database, and a No aborts with
' False.
Option Strict Off
Option Explicit On

Imports DAO
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports JalviTor.Common.DateMethod.DateMethod
Imports JalviTor.Common.MojiHenkanMethod
Imports JalviTor.PC.Syoukan.Syoukan.Mod_Main

Partial Friend Class Frm_Entry
    Inherits System.Windows.Forms.Form


    Private Function lofncInputCheck() As Boolean

        '関連チェック変数
        Dim szDiagonosis As String      '診療日 (作成)
        ' Starts empty so the later birthday checks only run after the full date has been built in
        ' step 2.
        Dim szBirthday As String = ""   '生年月日 (作成)

        Dim Data_Onm As DAO.Recordset       'データレコードセット(参照用)

        Dim szMsg As String              'メッセージbox表示
        Dim szResult As String           '応答
        Dim szBuff As String             '構成用

        ' Holds the expected self-payment computed from the total and the rate, not a point total
        ' as the name suggests.
        Dim lngTotal As Decimal          '点数合計(金額より求める)

        ' Set by any birthday failure. It gates the later date checks, which would otherwise parse
        ' an incomplete or invalid birthday.
        Dim bErrFlg As Boolean = False  '年月日入力ポツが有るか？
        Dim nReturn As Short
        Dim szSQL As String
        Dim rsCount As DAO.Recordset

        ' The function stays False unless the normal-end path is reached, so every GoTo LoRtn from
        ' a No answer returns False.
        lofncInputCheck = False      'リターン値----戻り値無し

        '-----------------------------------------------------------------------------
        'ファンクション機能 : 入力データチェックルーチン
        '-----------------------------------------------------------------------------

        typ_FirstErr.obErrControl = Nothing      'フォーカス変数	
        typ_FirstErr.szErrMsgNo = ""             'メッセージコード

        szMsgAry = ""            'メッセージ用配列初期化
        iErrFlg = 0               'エラーフラグ


        '-----------------------------------------------------------------------------
        '氏名	必須  エラー時=>ERR01	
        '-----------------------------------------------------------------------------
        If IsDBNull(Txt_Name.Text) OrElse Trim(Txt_Name.Text) = "" Then

            ' Pattern used for every field: queue the message, record the control if it is the
            ' first error, paint it red, and mark the form as failed.
            Call lofncComMessageArray("ERR01", szMsgAry, False, "氏名", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_Name, "ERR01", "氏名", "")
            Txt_Name.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            ' On success the field is repainted, which clears a red background left by an earlier
            ' failed check.
            Call losubEntRepaint(Me, Txt_Name)                      'タグ有
        End If

        '-----------------------------------------------------------------------------
        '生年月日   	必須  エラー時=>ERR01	
        'I5 ニーモニックエラー  エラー時==>ERR06	
        '-----------------------------------------------------------------------------
        '1)必須は年月日すべて必須項目
        If (IsDBNull(Txt_BD_Y.Text) OrElse Trim(Txt_BD_Y.Text) = "") Then
            ' Year, month and day are checked separately so each empty part gets its own message
            ' and red mark.
            Call lofncComMessageArray("ERR01", szMsgAry, False, "生年月日(年)", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_BD_Y, "ERR01", "生年月日(年)", "")
            Txt_BD_Y.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
            bErrFlg = True
        Else
            Call losubEntRepaint(Me, Txt_BD_Y)
        End If
        If (IsDBNull(Txt_BD_M.Text) OrElse Trim(Txt_BD_M.Text) = "") Then
            Call lofncComMessageArray("ERR01", szMsgAry, False, "生年月日(月)", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_BD_M, "ERR01", "生年月日(月)", "")
            Txt_BD_M.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
            bErrFlg = True
        Else
            Call losubEntRepaint(Me, Txt_BD_M)
        End If
        If (IsDBNull(Txt_BD_D.Text) OrElse Trim(Txt_BD_D.Text) = "") Then
            Call lofncComMessageArray("ERR01", szMsgAry, False, "生年月日(日)", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_BD_D, "ERR01", "生年月日(日)", "")
            Txt_BD_D.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
            bErrFlg = True
        Else
            Call losubEntRepaint(Me, Txt_BD_D)
        End If

        '2)和暦自動変換可能かどうか
        If Not bErrFlg Then
            ' Builds a Japanese-era date string from the era text in Txt_BD plus the year, month
            ' and day, e.g. era + "5年4月1日".
            szBirthday = Txt_BD.Text & Txt_BD_Y.Text & "年" & Txt_BD_M.Text & "月" & Txt_BD_D.Text & "日"
            ' The converter's Date.MinValue result is treated as "not a valid date", which yields
            ' ERR02 on all three parts.
            If (WarekiKanjiggyyMMddToDateTime(szBirthday) = Date.MinValue) Then
                Call lofncComMessageArray("ERR02", szMsgAry, False, "生年月日", "")
                Call losubCheckFirstErr(typ_FirstErr, Txt_BD_Y, "ERR02", "生年月日", "")
                Txt_BD_Y.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                Txt_BD_M.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                Txt_BD_D.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                iErrFlg = 1
                bErrFlg = True
            Else
                Call losubEntRepaint(Me, Txt_BD_Y)
                Call losubEntRepaint(Me, Txt_BD_M)
                Call losubEntRepaint(Me, Txt_BD_D)
            End If
        End If

        '3)生年月日が請求年月の翌月の１日以降の場合はエラー
        If Not bErrFlg Then
            ' The birthday is compared with the first day of the month after the request month. A
            ' failure here does not set bErrFlg, so the diagnosis check below still runs.
            If (WarekiKanjiggyyMMddToDateTime(szBirthday) >= WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日").AddMonths(1)) Then
                Call lofncComMessageArray("ERR03", szMsgAry, False, "生年月日", "")
                Call losubCheckFirstErr(typ_FirstErr, Txt_BD_Y, "ERR03", "生年月日", "")
                Txt_BD_Y.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                Txt_BD_M.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                Txt_BD_D.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                iErrFlg = 1
            Else
                Call losubEntRepaint(Me, Txt_BD_Y)
                Call losubEntRepaint(Me, Txt_BD_M)
                Call losubEntRepaint(Me, Txt_BD_D)
            End If
        End If

        '診療年月　必須  エラー時==>ERR06
        If Not bErrFlg Then
            ' Builds the diagnosis year-month string; "01日" is appended below so it converts to
            ' the first of that month.
            szDiagonosis = Txt_Diagonosis.Text & Trim(Txt_Diagonosis_Y.Text) & "年" & Trim(Txt_Diagonosis_M.Text) & "月"
            ' The birthday must fall before the first day of the month after the diagnosis month.
            ' For diagnosis 5年4月 the limit is 5/1: a birthday of 4/30 passes, while a birthday of
            ' 5/1 gives ERR06 on the birthday fields.
            If Not WarekiKanjiggyyMMddToDateTime(szDiagonosis & "01日").AddMonths(1) > WarekiKanjiggyyMMddToDateTime(szBirthday) Then
                Call lofncComMessageArray("ERR06", szMsgAry, False, "", "")
                Call losubCheckFirstErr(typ_FirstErr, Txt_BD_Y, "ERR06", "", "")
                Txt_BD_Y.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                Txt_BD_M.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                Txt_BD_D.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                iErrFlg = 1
            Else
                Call losubEntRepaint(Me, Txt_BD_Y)
                Call losubEntRepaint(Me, Txt_BD_M)
                Call losubEntRepaint(Me, Txt_BD_D)
            End If
        End If

        '-----------------------------------------------------------------------------
        '保険	必須  エラー時=>ERR01	
        '-----------------------------------------------------------------------------
        If IsDBNull(Cbo_Insurance.Text) OrElse Trim(Cbo_Insurance.Text) = "" Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, "保険", "")
            Call losubCheckFirstErr(typ_FirstErr, Cbo_Insurance, "ERR01", "保険", "")
            Cbo_Insurance.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Cbo_Insurance)    'タグ有
        End If

        '-----------------------------------------------------------------------------
        '保険者番号	必須  エラー時=>ERR01	
        '-----------------------------------------------------------------------------
        If IsDBNull(Txt_InsuranceNo.Text) OrElse Trim(Txt_InsuranceNo.Text) = "" Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, "保険者番号", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_InsuranceNo, "ERR01", "保険者番号", "")
            Txt_InsuranceNo.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_InsuranceNo)    'タグ有
        End If

        '-----------------------------------------------------------------------------
        '割合	必須  エラー時=>ERR01	
        '-----------------------------------------------------------------------------
        If IsDBNull(Txt_Rate.Text) OrElse Trim(Txt_Rate.Text) = "" Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, "割合", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_Rate, "ERR01", "割合", "")
            Txt_Rate.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_Rate)    'タグ有
        End If

        '-----------------------------------------------------------------------------
        '請求金額・合計点数	必須  エラー時=>ERR01	
        'I8 桁数超過 エラー時=>ERR05	
        '-----------------------------------------------------------------------------
        If IsDBNull(Txt_Total.Text) OrElse Trim(Txt_Total.Text) = "" Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, Lbl_Mark.Text, "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_Total, "ERR01", Lbl_Mark.Text, "")
            Txt_Total.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        ElseIf CDec(Txt_Total.Text) > CDbl(Integer.MaxValue) Then
            Call lofncComMessageArray("ERR05", szMsgAry, False, Lbl_Mark.Text, "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_Total, "ERR05", Lbl_Mark.Text, "")
            Txt_Total.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_Total)    'タグ有
        End If

        '-----------------------------------------------------------------------------
        '自己負担支払額	必須  エラー時=>ERR01	
        '-----------------------------------------------------------------------------
        If IsDBNull(Txt_Payment.Text) OrElse Trim(Txt_Payment.Text) = "" Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, "自己負担支払額", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_Payment, "ERR01", "自己負担支払額", "")
            Txt_Payment.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_Payment)           'タグ有
        End If

        '-----------------------------------------------------------------------------
        '公費1	2) 桁数不足	エラー時=>ERR01	
        'U3 数字チェック	数字チェック	エラー時=>ERR02	
        '
        '2) 数字で2桁まで
        'U3 数字チェック	数字です	
        '-----------------------------------------------------------------------------
        '2) 
        If Len(Txt_PublicPay1.Text) >= 3 Then
            ' A code of three or more characters fails the two-digit limit with ERR01.
            Call lofncComMessageArray("ERR01", szMsgAry, False, "公費1", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_PublicPay1, "ERR01", "公費1", "")
            Txt_PublicPay1.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_PublicPay1)
        End If

        'U3 
        If (Not IsDBNull(Txt_PublicPay1.Text)) And (Txt_PublicPay1.Text <> "") And (Not IsNumeric(Txt_PublicPay1.Text)) Then
            Call lofncComMessageArray("ERR02", szMsgAry, False, "公費1", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_PublicPay1, "ERR02", "公費1", "")
            Txt_PublicPay1.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_PublicPay1)
        End If

        '-----------------------------------------------------------------------------
        '公費2	2) 桁数不足	エラー時=>ERR02	
        'U3 数字チェック	数字です	T_データ	
        '2) 
        '-----------------------------------------------------------------------------
        '2)
        If Len(Txt_PublicPay2.Text) >= 3 Then
            ' The two-digit limit for the second code reports ERR02, unlike the first code's
            ' ERR01.
            Call lofncComMessageArray("ERR02", szMsgAry, False, "公費2", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_PublicPay2, "ERR02", "公費2", "")
            Txt_PublicPay2.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_PublicPay2)
        End If

        'U3
        If (Not IsDBNull(Txt_PublicPay2.Text)) And (Txt_PublicPay2.Text <> "") And (Not IsNumeric(Txt_PublicPay2.Text)) Then
            Call lofncComMessageArray("ERR02", szMsgAry, False, "公費2", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_PublicPay2, "ERR02", "公費2", "")
            Txt_PublicPay2.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_PublicPay2)
        End If

        '
        '公費2 自動ロジック
        If ((IsDBNull(Txt_PublicPay1.Text) OrElse Txt_PublicPay1.Text = "")) And ((Not IsDBNull(Txt_PublicPay2.Text)) And (Txt_PublicPay2.Text <> "")) Then
            Call lofncComMessageArray("ERR02", szMsgAry, False, "公費2", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_PublicPay2, "ERR02", "公費2", "")
            Txt_PublicPay1.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            Txt_PublicPay2.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_PublicPay2)
        End If

        If iErrFlg = 1 Then

            ' With True the accumulated messages are displayed at once. Focus on the first bad
            ' control happens after the If block.
            nReturn = lofncComMessageArray("", szMsgAry, True)
        Else
            '-----------------------------------------------------------------------------
            'Mod10チェック

            '-----------------------------------------------------------------------------
            '保険者番号チェックデジットエラーの警告メッセージ(メッセージコードなし)

            '-----------------------------------------------------------------------------
            '自己負担支払額チェックメッセージ(メッセージコードなし)
            '関連チェック 点数関連チェック

            '-----------------------------------------------------------------------------	
            If (Txt_Insurance.Text = "1") Then
                ' Eleven zeros are prefixed, then the rightmost ten characters are kept, so the
                ' number minus its last digit is zero-padded to ten. For example "06123456" gives
                ' "0000612345" here.
                szBuff = "00000000000"
                szBuff = szBuff & Microsoft.VisualBasic.Left(Trim(Txt_InsuranceNo.Text), Len(Trim(Txt_InsuranceNo.Text)) - 1)
                szBuff = Microsoft.VisualBasic.Right(szBuff, 10)

                ' The last character of the insurer number is compared with lofncCheckDigit's
                ' result for the padded body. This runs only when Txt_Insurance is "1", and the
                ' number is known non-empty because the required check passed.
                If (lofncCheckDigit(szBuff) <> Microsoft.VisualBasic.Right(Trim(Txt_InsuranceNo.Text), 1)) Then
                    szMsg = ""
                    szMsg = szMsg & "保険者番号が間違っています。" & Chr(13)
                    szMsg = szMsg & "登録してもよろしいですか？" & Chr(13)

                    ' MsgBox's result is stored in a String, so it is compared with CStr of
                    ' MsgBoxResult.No rather than with the enum itself.
                    szResult = MsgBox(szMsg, MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "入力チェック")
                    ' No focuses the field and returns False; Yes moves
                    ' on to the next warning.
                    If szResult = CStr(MsgBoxResult.No) Then Txt_InsuranceNo.Focus() : GoTo LoRtn
                End If
            End If

            '点数関連チェック (合計点数より求めた金額<>自己負担支払額)
            Data_Onm = gbSess.OpenRecordset("SELECT type,tencd FROM T_設定 ", RecordsetTypeEnum.dbOpenSnapshot)
            ' Reads the first settings row. When type is 1 and tencd is not 6, 8 or 9, the entered
            ' total is treated as points and multiplied by 10 to get an amount. Otherwise the
            ' total is used as the amount directly.
            If (Data_Onm.Fields("type").Value = 1) And Not (Data_Onm.Fields("tencd").Value = "6" Or Data_Onm.Fields("tencd").Value = "8" Or Data_Onm.Fields("tencd").Value = "9") Then
                ' Example: 1000 points gives 10000; with a rate of 3, 10000*3*10/100 = 3000.
                lngTotal = CDec(Txt_Total.Text) * 10
                lngTotal = (lngTotal * CDec(Txt_Rate.Text) * 10) / 100
                ' A payment within ±100 of the computed amount passes silently; for example, 3050
                ' against 3000 gives no warning.
                If ((CDec(Txt_Payment.Text) - lngTotal) > 100 Or (CDec(Txt_Payment.Text) - lngTotal) < -100) Then
                    szMsg = ""
                    szMsg = szMsg & "合計点数より求めた金額と自己負担支払額に差額が発生しています。" & Chr(13)
                    szMsg = szMsg & "登録してもよろしいですか？" & Chr(13)

                    szResult = MsgBox(szMsg, MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "入力チェック")
                    ' The recordset is closed before leaving, because the shared close further
                    ' down is skipped by the jump.
                    If szResult = CStr(MsgBoxResult.No) Then Txt_Total.Focus() : Data_Onm.Close() : GoTo LoRtn
                End If
            Else
                ' Example: an amount of 10000 with a rate of 3 also gives 3000, with no ×10 step.
                lngTotal = CDec(Txt_Total.Text)
                lngTotal = (lngTotal * CDec(Txt_Rate.Text) * 10) / 100
                If ((CDec(Txt_Payment.Text) - lngTotal) > 100 Or (CDec(Txt_Payment.Text) - lngTotal) < -100) Then
                    szMsg = ""
                    szMsg = szMsg & "請求金額より求めた金額と自己負担支払額に差額が発生しています。" & Chr(13)
                    szMsg = szMsg & "登録してもよろしいですか？" & Chr(13)

                    szResult = MsgBox(szMsg, MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "入力チェック")
                    If szResult = CStr(MsgBoxResult.No) Then Txt_Total.Focus() : Data_Onm.Close() : GoTo LoRtn
                End If
            End If

            '診療年月・受療者・整理番号・保険・保険者番号・入院外来が同じものがある時は警告
            Data_Onm.Close()
            ' The settings are reopened to read tencd. When it is "4", the duplicate search is
            ' skipped.
            Data_Onm = gbSess.OpenRecordset("SELECT tencd FROM T_設定 ", RecordsetTypeEnum.dbOpenSnapshot)
            If ((Data_Onm.Fields("tencd").Value)).ToString <> "4" Then
                ' The diagnosis month is converted to its first day and reformatted as yyyy/mm/dd
                ' for the # date literal in the query.
                szDiagonosis = WarekiKanjiggyyMMddToDateTime(Txt_Diagonosis.Text & Txt_Diagonosis_Y.Text & "年" & Txt_Diagonosis_M.Text & "月01日").ToString
                szDiagonosis = VB6.Format(szDiagonosis, "yyyy/mm/dd")

                szSQL = ""
                szSQL = szSQL & " SELECT count(*) AS Cnt FROM T_データ"
                ' Single quotes are doubled so names containing an apostrophe do not break the
                ' string literal.
                szSQL = szSQL & "  WHERE code = '" & Replace(Txt_City.Text, "'", "''") & "'"
                szSQL = szSQL & "    AND recipient = '" & Replace(Txt_Recipient.Text, "'", "''") & "'"
                szSQL = szSQL & "    AND diagnosis = #" & szDiagonosis & "#"
                ' A blank treatment number must match NULL rows, because "= value" never matches
                ' NULL.
                If Trim(Txt_Treatment.Text) = "" Then
                    szSQL = szSQL & "    AND treatment is null"
                Else
                    szSQL = szSQL & "    AND treatment = " & Val(Trim(Txt_Treatment.Text))
                End If
                ' Insurance and hospitalization are compared by the ItemData of the selected combo
                ' entries, not by their displayed text.
                szSQL = szSQL & "    AND insurance = " & VB6.GetItemData(Cbo_Insurance, Cbo_Insurance.SelectedIndex)
                szSQL = szSQL & "    AND insurance_no = '" & Replace(Txt_InsuranceNo.Text, "'", "''") & "'"
                szSQL = szSQL & "    AND hospitalization = " & VB6.GetItemData(Cbo_Hospitalization, Cbo_Hospitalization.SelectedIndex)
                ' The request month is matched on its first day, using the converted DateTime's
                ' default string form.
                szSQL = szSQL & "    AND request = #" & WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日").ToString & "#"

                rsCount = gbSess.OpenRecordset(szSQL, RecordsetTypeEnum.dbOpenSnapshot)
                ' COUNT(*) always returns one row; the EOF guard only protects the field reads.
                If Not rsCount.EOF Then
                    ' A new entry warns on any matching row. In other modes one matching row is
                    ' tolerated and only a second triggers the warning.
                    If rsCount.Fields("Cnt").Value >= 2 Or (rsCount.Fields("Cnt").Value = 1 And Lbl_EditMode.Text = "新規") Then
                        szMsg = ""
                        szMsg = szMsg & "同一の診療データが存在します。このまま登録してもよろしいですか？" + vbCrLf
                        szMsg = szMsg & "（参照ボタンで確認できます。）" + Chr(13)

                        szResult = MsgBox(szMsg, MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "入力チェック")
                        If szResult = CStr(MsgBoxResult.No) Then
                            ' Focus moves to Cmd_Link, and both recordsets are closed here because
                            ' the jump skips the closes below.
                            Cmd_Link.Focus()
                            rsCount.Close()
                            rsCount = Nothing
                            Data_Onm.Close()
                            Data_Onm = Nothing
                            GoTo LoRtn
                        End If
                    End If
                End If
                ' Reached when there was no duplicate or the user answered Yes.
                rsCount.Close()
                rsCount = Nothing
            End If

            ' This closes whichever settings recordset is open: the second one, or the first
            ' reopened one when tencd is "4".
            Data_Onm.Close()
            Data_Onm = Nothing

            '----正常終了----
            lofncInputCheck = True
            ' The normal end jumps past the focus step, which only applies to the error path.
            GoTo LoRtn
        End If


        ' Only the error path reaches here. It focuses the first failed control saved by
        ' losubCheckFirstErr, matching the order of the checks above.
        If iErrFlg = 1 Then
            typ_FirstErr.obErrControl.Focus()
        End If
' All exits converge here, so the return value is whatever was last assigned: False unless the
' normal end was reached.
LoRtn:

    End Function

End Class
