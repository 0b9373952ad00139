' Drives the entry form's reset to a new record and the keystroke, focus and validation handling
' of its birth-date and treatment-date boxes. lofncInitial clears the fields and reads the billing
' month and the total-label wording from the first T_設定 row. It then calls lofncKeyLock and
' lofncEnableChange with False, which leaves the entry fields disabled. The date boxes accept only
' digits, select their text on entry and pad to two digits on leave, and most of them move focus
' forward once two characters are in. When the treatment year and month pass their checks against
' the billing month and all five key fields are filled, the same two helpers run with True and
' swapped colours, and lofncSearchData follows. The form fields loOnInitial, loClick, loKeyLock
' and loDay carry state between these handlers.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports JalviTor.Common.DateMethod.DateMethod
Imports JalviTor.Common.DateMethod
Imports JalviTor.Common.App

Partial Friend Class Frm_Entry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resets every field to a new-entry state, loads the billing month and total-label wording
    ''' from T_設定, then unlocks the key fields and disables the entry fields. Returns True only if
    ''' both steps succeed.
    ''' </summary>
    Private Function lofncInitial() As Boolean

        'ROMSに処理負荷をかけないために初期起動は移動以外は詳細表示しない
        lofncInitial = False

        ' This stays True if either step fails, because it is cleared only on the success
        ' path.
        loOnInitial = True

        '初期化
        loClick = False

        Txt_City.Text = ""
        Lbl_CityName.Text = ""
        Txt_Recipient.Text = ""
        ' Shows the second combo item (index 1) and copies the text after its first colon into
        ' Txt_Diagonosis. If that item has no colon, InStr gives 0 and Mid$ from position 1 copies
        ' the whole text.
        Cbo_Diagonosis.Text = VB6.GetItemString(Cbo_Diagonosis, 1)
        If Trim$(Cbo_Diagonosis.Text) <> "" Then
            Dim wkpos As Short
            wkpos = InStr(Trim$(Cbo_Diagonosis.Text), ":")
            Txt_Diagonosis.Text = Mid$(Trim$(Cbo_Diagonosis.Text), wkpos + 1)
        End If
        Txt_Diagonosis_Y.Text = ""
        Txt_Diagonosis_M.Text = ""
        Txt_Name.Text = ""
        ' Index -1 leaves these combos with nothing selected. lofncEnableChange(True, ...) later
        ' preselects index 1 of Cbo_BD, but the False call made during reset leaves this -1 in
        ' place.
        Cbo_BD.SelectedIndex = -1
        Txt_BD_Y.Text = ""
        Txt_BD_M.Text = ""
        Txt_BD_D.Text = ""
        Cbo_Insurance.SelectedIndex = -1
        Txt_InsuranceNo.Text = ""
        Cbo_Hospitalization.SelectedIndex = -1
        Txt_Rate.Text = ""
        Lbl_RateName.Text = ""
        Txt_Total.Text = ""
        Txt_Payment.Text = ""
        Txt_Treatment.Text = ""
        Lbl_TreatmentName.Text = ""

        Txt_PublicPay1.Text = ""
        Txt_PublicPay2.Text = ""

        Lbl_DataAri.Visible = False
        Lbl_EditMode.Text = "新規"
        Lbl_EditMode.ForeColor = System.Drawing.Color.Red

        '設定ファイルから請求月取得
        Dim rs As DAO.Recordset

        ' Held as Object, so under Option Strict Off the type column is compared late-bound
        ' against 1 to 4.
        Dim wk種別 As Object
        Dim fldRequest As String

        ' Only the first row of this snapshot is read. If the table is empty, Txt_Request and
        ' Lbl_Mark keep whatever they held before.
        rs = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenSnapshot)

        If Not rs.EOF Then
            ' A NULL request column becomes an empty string, so the test below takes the
            ' empty-text branch instead of trying to convert it.
            fldRequest = Trim(IIf(IsDBNull(rs.Fields("request").Value), "", rs.Fields("request").Value))
            If Not IsDBNull(fldRequest) And fldRequest <> "" Then
                ' Converts the raw column value, not the trimmed copy, to era-kanji year and
                ' month. The treatment-month validator appends 01日 to this text to rebuild a date,
                ' so the text must stay parseable by WarekiKanjiggyyMMddToDateTime.
                Txt_Request.Text = DateTimeToWarekiKanji(rs.Fields("request").Value, WarekiKanjiType.ggyyMM)
            Else
                Txt_Request.Text = ""
            End If
            '種別を取得
            wk種別 = rs.Fields("type").Value
            ' Label choice: type 1 with tencd "6" gets 請求金額, other type 1 rows get 合計点数, and types
            ' 2 to 4 get 請求金額. Any other type leaves the label as it was.
            If wk種別 = 1 Then
                If rs.Fields("tencd").Value.Equals("6") Then
                    Lbl_Mark.Text = "請求金額"
                Else
                    Lbl_Mark.Text = "合計点数"
                End If
            ElseIf (wk種別 = 2 OrElse wk種別 = 3) OrElse wk種別 = 4 Then
                Lbl_Mark.Text = "請求金額"
            End If
        End If
        rs.Close()
        rs = Nothing

        '全項目キー制御
        If lofncKeyLock(False, &H80000005) = False Then
        '使用可能の項目を表示
        ElseIf lofncEnableChange(False, &H8000000F) = False Then
        Else
            '紐付けクリア
            Cmd_Link.Enabled = False

            loOnInitial = False

            lofncInitial = True
        End If
    End Function

    ''' <summary>
    ''' Enables or disables the entry fields according to wkFlg and paints them all one background
    ''' colour. Txt_Request is made read-only and Cmd_Del disabled on every call, whatever the flag.
    ''' The reset passes (False, &amp;H8000000F); completing the key fields passes (True,
    ''' &amp;H80000005). Returns True whenever it reaches its last line.
    ''' </summary>
    Private Function lofncEnableChange(ByRef wkFlg As Boolean, ByRef wkColor As String) As Boolean
        lofncEnableChange = False
        ' Mono's FromOle knows no system colours (&H800000nn): the two passed here become RGB.
        wkColor = System.Drawing.ColorTranslator.ToWin32(If(wkColor = &H80000005, System.Drawing.SystemColors.Window, System.Drawing.SystemColors.Control))

        '使用不能の項目を表示
        Txt_Request.ReadOnly = True
        Cmd_Del.Enabled = False

        '使用可能の項目を表示
        Txt_Name.Enabled = wkFlg
        Cbo_BD.Enabled = wkFlg
        If wkFlg Then
            ' Turning the fields on preselects the second birth-date combo entry. Turning them off
            ' leaves the selection alone.
            Cbo_BD.SelectedIndex = 1
        End If
        Txt_BD_Y.Enabled = wkFlg
        Txt_BD_M.Enabled = wkFlg
        Txt_BD_D.Enabled = wkFlg
        Cbo_Insurance.Enabled = wkFlg
        Txt_InsuranceNo.Enabled = wkFlg
        Cbo_Hospitalization.Enabled = wkFlg
        Txt_Rate.Enabled = wkFlg
        Txt_Total.Enabled = wkFlg
        Txt_Payment.Enabled = wkFlg
        Txt_Treatment.Enabled = wkFlg
        Txt_PublicPay1.Enabled = wkFlg
        Txt_PublicPay2.Enabled = wkFlg
        Cmd_Reg.Enabled = wkFlg
        Cmd_Can.Enabled = wkFlg

        'Color Set

        Txt_Name.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        ' wkColor now holds a Win32 RGB value, so FromOle turns it into an ordinary colour for
        ' each control. Because the callers pass literals, replacing the ByRef argument stays
        ' local.
        Cbo_BD.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_BD_Y.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_BD_M.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_BD_D.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Cbo_Insurance.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_InsuranceNo.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Cbo_Hospitalization.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_Rate.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_Total.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_Payment.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_Treatment.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_PublicPay1.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)
        Txt_PublicPay2.BackColor = System.Drawing.ColorTranslator.FromOle(wkColor)

        lofncEnableChange = True
    End Function

    ''' <summary>
    ''' Splits the clicked entry, expected in code:name form, at its first colon. For example, A1:X
    ''' puts X in Lbl_TreatmentName and A1 in Txt_Treatment. A cleared selection (-1) only hides the
    ''' list.
    ''' </summary>
    Private Sub Lst_Treatment_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Lst_Treatment.SelectedIndexChanged
        '診療項目が選択されたときの処理
        If Lst_Treatment.SelectedIndex < 0 Then
            Lst_Treatment.Visible = False
            Exit Sub
        End If

        ' Marks, for the TextChanged raised below, that the treatment came from a list click, not
        ' from typing.
        loClick = True

        Lbl_TreatmentName.Text = Mid$(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), InStr(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), ":") + 1)
        Txt_Treatment.Text = VB.Left(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), InStr(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), ":") - 1)
        Lst_Treatment.Visible = False
        ' Reset right after the assignment, so only the TextChanged raised by this handler sees
        ' the list-click flag.
        loClick = False

    End Sub

    ''' <summary>
    ''' Two characters complete the day, so focus jumps to the insurance combo. With the year and
    ''' month handlers this chains Y to M to D to insurance without pressing Tab.
    ''' </summary>
    Private Sub Txt_BD_D_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_D.TextChanged
        If Len(Txt_BD_D.Text) = 2 Then Cbo_Insurance.Focus()

    End Sub

    ''' <summary>
    ''' Selecting the whole text on entry makes the next digit replace the old value instead of
    ''' being appended to it. The other Enter handlers here work the same way.
    ''' </summary>
    Private Sub Txt_BD_D_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_D.Enter
        Txt_BD_D.SelectionStart = 0
        Txt_BD_D.SelectionLength = Len(Txt_BD_D.Text)

    End Sub

    ''' <summary>
    ''' Lets Backspace through. Enter is swallowed by turning it into Chr(0) and marking it handled,
    ''' and any other key that is not 0 to 9 is dropped the same way. The year, month, city and
    ''' treatment-date KeyPress handlers below repeat this pattern.
    ''' </summary>
    Private Sub Txt_BD_D_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_BD_D.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Back Then
            'BackSpaceはスルー
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        ElseIf KeyAscii = System.Windows.Forms.Keys.Return Then
            'EnterはTABへ置き換え
            KeyAscii = 0
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        End If
        If Chr(KeyAscii) Like "[0-9]" = False Then  'Numaricのみ許可
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Pads a single digit to two on leave, for example 7 to 07, before lofncCheckNumeric checks
    ''' the field under the 生年月日 caption.
    ''' </summary>
    Private Sub Txt_BD_D_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_D.Leave
        Txt_BD_D.Text = VB6.Format(Txt_BD_D.Text, "00")
        lofncCheckNumeric(Txt_BD_D, "生年月日")

    End Sub

    Private Sub Txt_BD_M_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_M.TextChanged
        ' Month to day: two characters move focus on.
        If Len(Txt_BD_M.Text) = 2 Then Txt_BD_D.Focus()
    End Sub

    Private Sub Txt_BD_M_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_M.Enter
        Txt_BD_M.SelectionStart = 0
        Txt_BD_M.SelectionLength = Len(Txt_BD_M.Text)

    End Sub

    Private Sub Txt_BD_M_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_BD_M.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Back Then
            'BackSpaceはスルー
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        ElseIf KeyAscii = System.Windows.Forms.Keys.Return Then
            'EnterはTABへ置き換え
            KeyAscii = 0
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        End If
        If Chr(KeyAscii) Like "[0-9]" = False Then  'Numaricのみ許可
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    Private Sub Txt_BD_M_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_M.Leave
        Txt_BD_M.Text = VB6.Format(Txt_BD_M.Text, "00")
        lofncCheckNumeric(Txt_BD_M, "生年月日")
    End Sub

    Private Sub Txt_BD_Y_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_Y.TextChanged
        ' Year to month: two characters move focus on.
        If Len(Txt_BD_Y.Text) = 2 Then Txt_BD_M.Focus()

    End Sub

    Private Sub Txt_BD_Y_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_Y.Enter
        Txt_BD_Y.SelectionStart = 0
        Txt_BD_Y.SelectionLength = Len(Txt_BD_Y.Text)

    End Sub

    Private Sub Txt_BD_Y_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_BD_Y.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Back Then
            'BackSpaceはスルー
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        ElseIf KeyAscii = System.Windows.Forms.Keys.Return Then
            'EnterはTABへ置き換え
            KeyAscii = 0
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        End If
        If Chr(KeyAscii) Like "[0-9]" = False Then  'Numaricのみ許可
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    Private Sub Txt_BD_Y_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_BD_Y.Leave
        Txt_BD_Y.Text = VB6.Format(Txt_BD_Y.Text, "00")
        lofncCheckNumeric(Txt_BD_Y, "生年月日")

    End Sub

    ''' <summary>
    ''' Same digit-only filter as the birth-date boxes, with Enter swallowed.
    ''' </summary>
    Private Sub Txt_City_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_City.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Back Then
            'BackSpaceはスルー
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        ElseIf KeyAscii = System.Windows.Forms.Keys.Return Then
            'EnterはTABへ置き換え
            KeyAscii = 0
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        End If
        If Chr(KeyAscii) Like "[0-9]" = False Then  'Numaricのみ許可
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' While loKeyLock is set, the text is not selected, and the Validating handler also returns at
    ''' once.
    ''' </summary>
    Private Sub Txt_Diagonosis_M_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Diagonosis_M.Enter
        If loKeyLock = True Then Exit Sub

        Txt_Diagonosis_M.SelectionStart = 0
        Txt_Diagonosis_M.SelectionLength = Len(Txt_Diagonosis_M.Text)

    End Sub

    ''' <summary>
    ''' Enter runs the validation at once instead of waiting for focus to leave. The Cancel it sets
    ''' goes into a new CancelEventArgs that nothing reads, so on this path the validator's own
    ''' Focus call does the work of sending the user back.
    ''' </summary>
    Private Sub Txt_Diagonosis_M_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Txt_Diagonosis_M.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        If KeyCode = System.Windows.Forms.Keys.Enter Then
            Txt_Diagonosis_M_Validating(Txt_Diagonosis_M, New System.ComponentModel.CancelEventArgs(False))
        End If

    End Sub

    Private Sub Txt_Diagonosis_M_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Diagonosis_M.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Back Then
            'BackSpaceはスルー
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        ElseIf KeyAscii = System.Windows.Forms.Keys.Return Then
            'EnterはTABへ置き換え
            KeyAscii = 0
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        End If
        If Chr(KeyAscii) Like "[0-9]" = False Then  'Numaricのみ許可
            KeyAscii = 0
        End If

        ' Runs on the keystroke after the box already holds two characters, so those two digits
        ' are validated before the new key is applied.
        If Len(Txt_Diagonosis_M.Text) = 2 Then
            Txt_Diagonosis_M_Validating(Txt_Diagonosis_M, New System.ComponentModel.CancelEventArgs(False))
        End If

        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Any key other than Enter clears loDay, which re-arms validation once the user edits again.
    ''' The Enter that caused an error leaves the flag set.
    ''' </summary>
    Private Sub Txt_Diagonosis_M_KeyUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Txt_Diagonosis_M.KeyUp
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        If KeyCode <> System.Windows.Forms.Keys.Enter Then
            loDay = False
        End If

    End Sub


    ''' <summary>
    ''' Pads to two digits, for example 3 to 03, matching the form Validating builds its date from.
    ''' </summary>
    Private Sub Txt_Diagonosis_M_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Diagonosis_M.Leave
        Txt_Diagonosis_M.Text = VB6.Format(Txt_Diagonosis_M.Text, "00")

    End Sub

    ''' <summary>
    ''' Checks the treatment year and month and then tries to link. Each error shows a message, sets
    ''' Cancel, moves focus to the year box and sets loDay. The Validating raised by that focus
    ''' change then exits without a second message, until a non-Enter KeyUp clears the flag. Linking
    ''' needs all five key fields to be non-empty. It runs lofncKeyLock(True),
    ''' lofncEnableChange(True) and lofncSearchData in order, each only if the one before returned
    ''' True.
    ''' </summary>
    Private Sub Txt_Diagonosis_M_Validating(ByVal eventSender As Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Txt_Diagonosis_M.Validating
        Dim Cancel As Boolean = eventArgs.Cancel

        Dim wkLimit As Short
        Dim wkYYYYMM As String
        Dim wkMsg As String
        Dim wkAnser As String

        Dim strYY As String
        Dim strMM As String

        ' With loKeyLock set, the handler returns before touching Cancel. With loDay set, it jumps
        ' to the exit, which copies back the incoming Cancel unchanged.
        If loKeyLock Then Exit Sub
        If loDay Then GoTo EventExitSub

        If Trim(Txt_Diagonosis_M.Text) <> "" Then
            ' Only a non-empty month is checked. An empty one goes on to padding and the
            ' both-filled test below, which decides whether the date checks run.
            If lofncCheckNumeric(Txt_Diagonosis_M, "実診療年月") = False Then
                Cancel = True
                GoTo EventExitSub
            End If
        End If

        Txt_Diagonosis_M.Text = VB6.Format(Txt_Diagonosis_M.Text, "00")

        strYY = Trim(Txt_Diagonosis_Y.Text)
        strMM = Trim(Txt_Diagonosis_M.Text)

        '実診療年、実診療月の相関チェック
        If strYY <> "" And strMM <> "" Then

            ' Builds era text plus year and month: era E with 05 and 04 gives E05年04月. Appending
            ' 01日 gives the first day of that month. The parser returns DateTime.MinValue when the
            ' text is not a valid date.
            wkYYYYMM = Txt_Diagonosis.Text & strYY & "年" & strMM & "月"

            If WarekiKanjiggyyMMddToDateTime(wkYYYYMM & "01日") = DateTime.MinValue Then
                wkMsg = ""
                wkMsg = wkMsg & "実診療年月の入力に誤りがあります。　" & vbCr
                MsgBox(wkMsg, MsgBoxStyle.Exclamation, "処理確認")
                Txt_Diagonosis_Y.Focus()
                Cancel = True
                loDay = True
                GoTo EventExitSub
            End If

            '実診療年月が請求月より未来ならばエラー
            If WarekiKanjiggyyMMddToDateTime(wkYYYYMM & "01日") > DateAdd(DateInterval.Month, -1.0, WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日")) Then
                ' The upper limit is one month before the billing month. With billing month N,
                ' treatment month N-1 passes, and month N or later ends up here.
                wkMsg = ""
                wkMsg = wkMsg & "実診療年月に請求月より未来の年月が入力されています。　" & vbCr
                MsgBox(wkMsg, MsgBoxStyle.Exclamation, "処理確認")
                Cancel = True
                loDay = True
                Txt_Diagonosis_Y.Focus()
                GoTo EventExitSub
            End If

            '2005.01.01追加
            If WarekiKanjiggyyMMddToDateTime(wkYYYYMM & "01日") < DateNumberToDateTime(JigyoInfo.Instance.実診療年月チェック西暦数値年月日) Then
                ' The lower bound is a numeric date from JigyoInfo, and the message shows the
                ' matching text from the same object.
                wkMsg = ""
                wkMsg = wkMsg & String.Format("実診療年月が、{0}のものは入力できません。　", JigyoInfo.Instance.実診療年月チェック文字列) & vbCr
                MsgBox(wkMsg, MsgBoxStyle.Exclamation, "処理確認")
                Cancel = True
                loDay = True
                Txt_Diagonosis_Y.Focus()
                GoTo EventExitSub
            End If

            '実診療年月が請求月より日付が37ヶ月以上前ならば、キー流し
            wkLimit = DateDiff(DateInterval.Month, WarekiKanjiggyyMMddToDateTime(wkYYYYMM & "01日"), WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日"))
            ' wkLimit counts whole months from the treatment month to the billing month. N-36
            ' gives 36 and passes silently; N-37 gives 37 and asks the question. Yes goes on to
            ' linking; No cancels like the other errors.
            If wkLimit >= 37 Then
                wkMsg = ""
                wkMsg = wkMsg & "請求月より37ヶ月以上過去の年月が入力されていますが、" & vbCr
                wkMsg = wkMsg & "登録してもよろしいですか？" & vbCr
                wkAnser = MsgBox(wkMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.Critical, "入力チェック")

                If wkAnser = vbNo Then
                    Cancel = True
                    loDay = True
                    Txt_Diagonosis_Y.Focus()
                    GoTo EventExitSub
                End If
            End If
        End If

        '紐付き
        If Trim(Txt_City.Text) = "" Or Trim(Txt_Recipient.Text) = "" Or Trim(Cbo_Diagonosis.Text) = "" Or Trim(Txt_Diagonosis_Y.Text) = "" Or Trim(Txt_Diagonosis_M.Text) = "" Then
        ElseIf lofncKeyLock(True, &H8000000F) = False Then
        ElseIf lofncEnableChange(True, &H80000005) = False Then
        ElseIf lofncSearchData() = False Then
            '既存宛名情報を元に入力欄使用不能
        End If

' Every exit except the loKeyLock one ends here, writing the local Cancel back to the event.
EventExitSub:
        eventArgs.Cancel = Cancel
    End Sub

    ''' <summary>
    ''' Year to month: two characters move focus to the month box.
    ''' </summary>
    Private Sub Txt_Diagonosis_Y_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Diagonosis_Y.TextChanged
        If Len(Txt_Diagonosis_Y.Text) = 2 Then Txt_Diagonosis_M.Focus()

    End Sub

    Private Sub Txt_Diagonosis_Y_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Diagonosis_Y.Enter
        If loKeyLock Then Exit Sub

        Txt_Diagonosis_Y.SelectionStart = 0
        Txt_Diagonosis_Y.SelectionLength = Len(Txt_Diagonosis_Y.Text)
    End Sub

    ''' <summary>
    ''' Enter calls the year box's Validating handler directly, as the month box does, so Cancel set
    ''' there is likewise not read here.
    ''' </summary>
    Private Sub Txt_Diagonosis_Y_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Txt_Diagonosis_Y.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        If KeyCode = System.Windows.Forms.Keys.Enter Then
            Txt_Diagonosis_Y_Validating(Txt_Diagonosis_Y, New System.ComponentModel.CancelEventArgs(False))
        End If
    End Sub



    Private Sub Txt_Diagonosis_Y_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Diagonosis_Y.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Back Then
            'BackSpaceはスルー
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        ElseIf KeyAscii = System.Windows.Forms.Keys.Return Then
            'EnterはTABへ置き換え
            KeyAscii = 0
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
            Exit Sub
        End If
        If Chr(KeyAscii) Like "[0-9]" = False Then  'Numaricのみ許可
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub


    ''' <summary>
    ''' Clears loDay on any non-Enter key, the same re-arm as the month box.
    ''' </summary>
    Private Sub Txt_Diagonosis_Y_KeyUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Txt_Diagonosis_Y.KeyUp
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        If KeyCode <> System.Windows.Forms.Keys.Enter Then
            loDay = False
        End If

    End Sub

    ''' <summary>
    ''' Pads the year to two digits on leave, so 5 becomes 05.
    ''' </summary>
    Private Sub Txt_Diagonosis_Y_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Diagonosis_Y.Leave
        Txt_Diagonosis_Y.Text = VB6.Format(Txt_Diagonosis_Y.Text, "00")

    End Sub


End Class
