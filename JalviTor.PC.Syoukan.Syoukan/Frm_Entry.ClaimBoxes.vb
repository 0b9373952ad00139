' Handles input on the claim entry form's text boxes. Most boxes follow one pattern: KeyPress
' drops unwanted keys, Enter selects the whole text, TextChanged moves focus on once a fixed
' length is reached, and Leave pads or formats the value. Two paths, the diagnosis-year Validating
' and the recipient Leave, check the entered values. When city, recipient, diagnosis category,
' year and month are all filled, each path calls lofncKeyLock, lofncEnableChange and
' lofncSearchData in that order, stopping at the first one that returns False. The shared flags
' loKeyLock and loDay gate both paths, and a typed rate code drives a T_割合 lookup into Lst_Rate.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports JalviTor.Common.DateMethod.DateMethod

Partial Friend Class Frm_Entry
	Inherits System.Windows.Forms.Form

    Private Sub Txt_Diagonosis_Y_Validating(eventSender As Object, eventArgs As System.ComponentModel.CancelEventArgs) Handles Txt_Diagonosis_Y.Validating
        ' Cancel is a local copy that is written back at EventExitSub, so every GoTo path reports
        ' its outcome there; a True value keeps focus in the year box.
        Dim Cancel As Boolean = eventArgs.Cancel

        Dim Y_Temp As String
        Dim M_Temp As String
        Dim Msg As String
        Dim Max As Short
        Dim YmTemp As String
        Dim Ret As String

        ' キーロック中は何もしない（Ｓｈｉｆｔ＋Ｔａｂのジャンプ対応）
        If loKeyLock = True Then
            GoTo EventExitSub
        End If

        '入力チェック中は何もしない。
        If loDay = True Then
            GoTo EventExitSub
        End If

        '数字チェック
        If Trim(Txt_Diagonosis_Y.Text) <> "" Then
            ' lofncCheckNumeric gets the box and a field caption for its message; a False result
            ' cancels before any date is built.
            If lofncCheckNumeric(Txt_Diagonosis_Y, "実診療年月") = False Then
                '数字でない、または桁あふれ
                Cancel = True
                GoTo EventExitSub
            End If
        End If

        Y_Temp = Trim(Txt_Diagonosis_Y.Text)
        M_Temp = Trim(Txt_Diagonosis_M.Text)

        If (Y_Temp <> "") And (M_Temp <> "") Then

            ' Builds an era-style year-month from the era text in Txt_Diagonosis plus year and
            ' month, e.g. era 令和 with 5 and 4 gives "令和5年4月". The checks append "01日" so that
            ' every comparison uses the first of the month, and a default DateTime from the
            ' converter is treated as a date that cannot exist.
            YmTemp = Txt_Diagonosis.Text & Y_Temp & "年" & M_Temp & "月"

            '実診療年月の控えにエラーチェックを行う
            If WarekiKanjiggyyMMddToDateTime(YmTemp & "01日") = New DateTime Then
                '実在しない日付です。
                Msg = ""
                Msg = Msg & "実診療年月の入力に誤りがあります" & vbCr
                MsgBox(Msg, MsgBoxStyle.Exclamation, "処理確認")
                Txt_Diagonosis_Y.Focus()
                Cancel = True
                ' Once loDay is set, the checks above are skipped on later Validating until a KeyUp
                ' other than Enter clears it, and Txt_Recipient_Leave will not unlock. This handler
                ' never clears it.
                loDay = True
                GoTo EventExitSub
            Else
                '請求月を超える場合
                If WarekiKanjiggyyMMddToDateTime(YmTemp & "01日") > WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日") Then
                    ' Reached when the diagnosis month is later than the claim month in
                    ' Txt_Request, which is also compared on its first day.
                    Msg = ""
                    Msg = Msg & "実診療年月に請求月より未来の年月が入力されています。　" & vbCr
                    MsgBox(Msg, MsgBoxStyle.Exclamation, "処理確認")
                    Txt_Diagonosis_Y.Focus()
                    Cancel = True
                    loDay = True
                    GoTo EventExitSub
                End If
            End If

            ' Rejects months before the lower bound held numerically by JigyoInfo and converted
            ' with DateNumberToDateTime; the message shows the same bound's text form.
            If WarekiKanjiggyyMMddToDateTime(YmTemp & "01日") < DateNumberToDateTime(JigyoInfo.Instance.実診療年月チェック西暦数値年月日) Then
                Msg = ""
                Msg = Msg & String.Format("実診療年月が、{0}のものは入力できません。　", JigyoInfo.Instance.実診療年月チェック文字列) & vbCr
                MsgBox(Msg, MsgBoxStyle.Exclamation, "処理確認")
                Txt_Diagonosis_Y.Focus()
                Cancel = True
                loDay = True
                GoTo EventExitSub
            End If

            ' DateDiff by month counts month boundaries between the two first-of-month dates, e.g.
            ' a diagnosis in March 2021 and a claim in April 2024 give 37 and ask for
            ' confirmation, while April 2021 gives 36 and passes silently.
            Max = DateDiff(DateInterval.Month, WarekiKanjiggyyMMddToDateTime(YmTemp & "01日"), WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日"))

            'メッセージ
            If Max >= 37 Then
                Msg = ""
                Msg = Msg & "請求月より37ヶ月以上過去の年月が入力されていますが、" & vbCr
                Msg = Msg & "登録してもよろしいですか？" & vbCr
                Ret = MsgBox(Msg, MsgBoxStyle.YesNo + MsgBoxStyle.Question, "入力チェック")
                ' No is handled like the errors above (focus, cancel, loDay); Yes falls through to
                ' the unlock step.
                If Ret = vbNo Then
                    Txt_Diagonosis_Y.Focus()
                    Cancel = True
                    loDay = True
                    GoTo EventExitSub
                End If
            End If

        End If

        'キーロック解除
        If Trim(Txt_City.Text) = "" Or Trim(Txt_Recipient.Text) = "" Or Trim(Cbo_Diagonosis.Text) = "" Or Y_Temp = "" Or M_Temp = "" Then
            ' The unlock runs only with all five fields nonblank; otherwise validation succeeds
            ' but nothing more happens. Y_Temp and M_Temp hold the trimmed year and month here
            ' even when the check block above was skipped.
            GoTo EventExitSub
        End If

        ' Each later call is reached only if the earlier one returned True; a False result leaves
        ' without setting Cancel, so focus still moves on.
        If lofncKeyLock(True, &H8000000F) = False Then
            GoTo EventExitSub
        End If
        If lofncEnableChange(True, &H80000005) = False Then
            GoTo EventExitSub
        End If

        'DBにひな形があるか？
        If lofncSearchData() = False Then
            GoTo EventExitSub
        End If

EventExitSub:
        eventArgs.Cancel = Cancel
    End Sub

    Private Sub Txt_InsuranceNo_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_InsuranceNo.TextChanged
        ' Reaching eight characters moves focus straight on to Cbo_Hospitalization without waiting
        ' for Tab.
        If Len(Txt_InsuranceNo.Text) = 8 Then
            Cbo_Hospitalization.Focus()
        End If
    End Sub

    Private Sub Txt_InsuranceNo_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_InsuranceNo.Enter
        ' Selecting the whole text on entry lets the first keystroke replace the old value; the
        ' other boxes repeat this.
        Txt_InsuranceNo.SelectionStart = 0
        Txt_InsuranceNo.SelectionLength = Len(Txt_InsuranceNo.Text)
    End Sub

    Private Sub Txt_InsuranceNo_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_InsuranceNo.KeyPress
        ' To reject a key, its code is set to 0 and Handled is set. Backspace passes untouched,
        ' Enter is swallowed, and any other character not matching [0-9] is dropped.
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : Return ?
            Case System.Windows.Forms.Keys.Return
                KeyAscii = 0
                ' KeyCode : 数字のみ ?
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then
                    KeyAscii = 0
                End If
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_Name_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Name.TextChanged
        If Len(Txt_Name.Text) = 15 Then
            Cbo_BD.Focus()
        End If
    End Sub

    Private Sub Txt_Name_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Name.Enter
        Txt_Name.SelectionStart = 0
        Txt_Name.SelectionLength = Len(Txt_Name.Text)
    End Sub

    Private Sub Txt_Name_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Name.KeyPress
        ' Only Enter is suppressed here; any other character passes, and the full-width rule is
        ' enforced on Leave.
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : Return ?
            Case System.Windows.Forms.Keys.Return
                KeyAscii = 0
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_Name_Leave(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Name.Leave
        Dim Msg As String

        ' ブランクの場合は何もしない
        If Trim(Txt_Name.Text) = "" Then
            Exit Sub
        End If

        ' A False result from losubChkZenkaku shows an error and puts focus back in the name box;
        ' blank names skip the check.
        If losubChkZenkaku(Txt_Name.Text) = False Then
            '全角かチェックする
            Msg = ""
            Msg = Msg & "氏名は全角で入力してください" & vbCr
            MsgBox(Msg, MsgBoxStyle.Critical, "処理確認")

            Txt_Name.Focus()
        End If
    End Sub

    Private Sub Txt_Payment_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Payment.TextChanged
        ' Ten characters move focus to Txt_Treatment.
        If Len(Txt_Payment.Text) = 10 Then
            Txt_Treatment.Focus()
        End If
    End Sub

    Private Sub Txt_Payment_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Payment.Enter
        Txt_Payment.SelectionStart = 0
        Txt_Payment.SelectionLength = Len(Txt_Payment.Text)
    End Sub

    Private Sub Txt_Payment_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Payment.KeyPress
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        Dim Ret As Short
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : Return ?
            Case System.Windows.Forms.Keys.Return
                KeyAscii = 0
                ' KeyCode : 数字のみ ?
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then
                    KeyAscii = 0
                End If

                ' A digit is also refused once the text is ten characters long and has no comma;
                ' text already comma-formatted by Leave is exempt from this limit.
                Ret = InStr(Txt_Payment.Text, ",")
                If Len(Txt_Payment.Text) = 10 And Ret = 0 Then
                    KeyAscii = 0
                End If
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_Payment_Leave(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Payment.Leave
        ' Adds thousands separators on leaving, e.g. "1234567" becomes "1,234,567"; the KeyPress
        ' rule above allows for these commas.
        Txt_Payment.Text = VB6.Format(Txt_Payment.Text, "#,###,###,###,###")

    End Sub

    Private Sub Txt_PublicPay1_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_PublicPay1.TextChanged
        If Len(Txt_PublicPay1.Text) = 2 Then
            Txt_PublicPay2.Focus()
        End If
    End Sub

    Private Sub Txt_PublicPay1_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_PublicPay1.Enter
        Txt_PublicPay1.SelectionStart = 0
        Txt_PublicPay1.SelectionLength = Len(Txt_PublicPay1.Text)
    End Sub

    Private Sub Txt_PublicPay1_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_PublicPay1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : Return ?
            Case System.Windows.Forms.Keys.Return
                KeyAscii = 0
                ' KeyCode : 数字のみ ?
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then
                    KeyAscii = 0
                End If
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_PublicPay1_Leave(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_PublicPay1.Leave
        ' A single digit is left-padded to two, e.g. "5" becomes "05"; the same applies to the
        ' second public-pay box.
        If Len(Txt_PublicPay1.Text) = 1 Then
            Txt_PublicPay1.Text = VB6.Format(Txt_PublicPay1.Text, "00")
        End If

    End Sub

    Private Sub Txt_PublicPay2_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_PublicPay2.TextChanged
        If Len(Txt_PublicPay2.Text) = 2 Then
            ' Two digits in the second public-pay box move focus to Cmd_Reg, ending the focus
            ' chain.
            Cmd_Reg.Focus()
        End If
    End Sub

    Private Sub Txt_PublicPay2_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_PublicPay2.Enter
        Txt_PublicPay2.SelectionStart = 0
        Txt_PublicPay2.SelectionLength = Len(Txt_PublicPay2.Text)
    End Sub

    Private Sub Txt_PublicPay2_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_PublicPay2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : Return ?
            Case System.Windows.Forms.Keys.Return
                KeyAscii = 0
                ' KeyCode : 数字のみ ?
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then
                    KeyAscii = 0
                End If
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_PublicPay2_Leave(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_PublicPay2.Leave
        If Len(Txt_PublicPay2.Text) = 1 Then
            Txt_PublicPay2.Text = VB6.Format(Txt_PublicPay2.Text, "00")
        End If
    End Sub

    Private Sub Txt_Rate_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Rate.TextChanged
        Dim lcmSql As String
        Dim No As String


        ' The label is cleared first, so it stays blank unless exactly one code matches below.
        Lbl_RateName.Text = ""

        'テキストに“99”が入力(変更)される場合、ＤＢ検索を行う。
        No = Txt_Rate.Text
        ' Lst_Rate is emptied before each search so it holds only the current matches.
        Do While Lst_Rate.Items.Count <> 0
            Lst_Rate.Items.RemoveAt(0)
        Loop

        ' Prefix search on the typed code with quotes doubled, e.g. "1" becomes Like '1*' and
        ' matches every code starting with 1. The items are then read as "code:name".
        lcmSql = "SELECT * FROM T_割合 Where (T_割合.code) Like '" & Replace(No, "'", "''") & "*'"
        If lofncSetCombo(lcmSql, Lst_Rate) = True Then
            ' 一件ヒットした場合、リストボックスに対象項目を表示
            If Lst_Rate.Items.Count = 1 Then
                ' With exactly one match, the name is the text after the first colon and the code
                ' the text before it. Writing Txt_Rate.Text raises TextChanged again, which reruns
                ' the search with the full code.
                Lbl_RateName.Text = Mid(VB6.GetItemString(Lst_Rate, 0), InStr(VB6.GetItemString(Lst_Rate, 0), ":") + 1)
                Txt_Rate.Text = Microsoft.VisualBasic.Left(VB6.GetItemString(Lst_Rate, 0), InStr(VB6.GetItemString(Lst_Rate, 0), ":") - 1)
            End If
        End If

        ' A one-character code moves focus to Txt_Total.
        If Len(Txt_Rate.Text) = 1 Then
            Txt_Total.Focus()
        End If
    End Sub

    Private Sub Txt_Rate_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Rate.Enter
        Txt_Rate.SelectionStart = 0
        Txt_Rate.SelectionLength = Len(Txt_Rate.Text)
    End Sub

    Private Sub Txt_Rate_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Rate.KeyPress
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : Return ?
            Case System.Windows.Forms.Keys.Return
                KeyAscii = 0
                ' KeyCode : 数字のみ ?
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then
                    KeyAscii = 0
                End If
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_Rate_Leave(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Rate.Leave

        '割合コードが入力されている場合
        If Txt_Rate.Text <> "" AndAlso Lst_Rate.Items.Count > 0 Then
            ' On leaving, the name comes from the first list item even when several codes matched.
            Lbl_RateName.Text = Mid(VB6.GetItemString(Lst_Rate, 0), InStr(VB6.GetItemString(Lst_Rate, 0), ":") + 1)
        End If

        ' A code that left the label empty is cleared, so no unmatched rate code stays in the box.
        If Lbl_RateName.Text = "" Then
            Txt_Rate.Text = ""
        End If

    End Sub

    Private Sub Txt_Recipient_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Recipient.TextChanged
        If Len(Txt_Recipient.Text) = 9 Then
            Cbo_Diagonosis.Focus()
        End If
    End Sub

    Private Sub Txt_Recipient_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Recipient.Enter
        ' While loKeyLock is set, the recipient box skips select-all, and its Leave skips every
        ' check.
        If loKeyLock = True Then
            Exit Sub
        End If
        Txt_Recipient.SelectionStart = 0
        Txt_Recipient.SelectionLength = Len(Txt_Recipient.Text)
    End Sub

    Private Sub Txt_Recipient_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Recipient.KeyPress
        ' Enter has no case of its own here, so it fails the digit test and is dropped there.
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : 数字のみ ?
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then
                    KeyAscii = 0
                End If
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_Recipient_Leave(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Recipient.Leave
        Dim txtTemp As String
        Dim Ret As String
        Dim Msg As String

        If loKeyLock = True Then
            Exit Sub
        End If

        ' Pads to nine digits with leading zeros, e.g. "1234567" becomes "001234567".
        Txt_Recipient.Text = VB6.Format(Txt_Recipient.Text, "000000000")

        ' <受給者番号の８桁目とチェックデジットのエラーチェック>
        If Trim(Txt_Recipient.Text) <> "" Then

            ' Builds the check-digit input from the city code padded to two digits, a literal "2"
            ' and the first eight recipient digits. For example, city 5 and recipient 123456789
            ' give "05212345678", and the result of lofncCheckDigit is compared with the ninth
            ' digit "9".
            txtTemp = VB6.Format(Txt_City.Text, "00") & "2" & Microsoft.VisualBasic.Left(Trim(Txt_Recipient.Text), 8)

            If lofncCheckDigit(txtTemp) <> Microsoft.VisualBasic.Right(Trim(Txt_Recipient.Text), 1) Then
                Msg = ""
                Msg = Msg & "受給者番号は正しいですか？" & vbCr
                Msg = Msg & "処理を継続しますか？" & vbCr
                ' A mismatch only warns: Yes continues to the unlock, while No returns focus
                ' without unlocking.
                Ret = MsgBox(Msg, MsgBoxStyle.YesNo + MsgBoxStyle.Question, "入力チェック")
                If Ret = vbNo Then
                    Txt_Recipient.Focus()
                    Exit Sub
                End If
            End If

        End If

        'キーロック解除
        If Trim(Txt_City.Text) = "" Or Trim(Txt_Recipient.Text) = "" Or Trim(Cbo_Diagonosis.Text) = "" _
                Or Trim(Txt_Diagonosis_Y.Text) = "" Or Trim(Txt_Diagonosis_M.Text) = "" Or loDay = True Then
            ' This is the same five-field condition as the year validation plus loDay, so after a
            ' rejected year, leaving the recipient box does not unlock the form.
            Exit Sub
        End If

        ' Same call order and early exits as in the year validation.
        If lofncKeyLock(True, &H8000000F) = False Then
            Exit Sub
        End If
        If lofncEnableChange(True, &H80000005) = False Then
            Exit Sub
        End If

        'DBにひな形があるか？
        If lofncSearchData() = False Then
            Exit Sub
        End If
    End Sub

    Private Sub Txt_Total_TextChanged(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Total.TextChanged
        ' Ten characters move focus to Txt_Payment, which is the next box in the chain after the
        ' total.
        If Len(Txt_Total.Text) = 10 Then
            Txt_Payment.Focus()
        End If
    End Sub

    Private Sub Txt_Total_Enter(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Total.Enter
        Txt_Total.SelectionStart = 0
        Txt_Total.SelectionLength = Len(Txt_Total.Text)
    End Sub

    Private Sub Txt_Total_KeyPress(eventSender As Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Total.KeyPress
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        Dim Ret As Short
        ' KeyCode : BS ? 
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back
                ' 何もしない
                ' KeyCode : Return ?
            Case System.Windows.Forms.Keys.Return
                KeyAscii = 0
                ' KeyCode : 数字のみ ?
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then
                    KeyAscii = 0
                End If
                ' Same comma-aware ten-character limit as the payment box.
                Ret = InStr(Txt_Total.Text, ",")
                If Len(Txt_Total.Text) = 10 And Ret = 0 Then
                    KeyAscii = 0
                End If
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub Txt_Total_Leave(eventSender As Object, eventArgs As System.EventArgs) Handles Txt_Total.Leave
        ' Adds thousands separators on leaving, like the payment box.
        Txt_Total.Text = VB6.Format(Txt_Total.Text, "#,###,###,###,###")

    End Sub
End Class
