' Edits the single settings row of T_設定: the institution type, the parts of the institution
' number, the name, the insurance type, the in/out-patient class and the treatment department
' code. On load the combos and the department list are filled through lofncSetCombo, and
' lofncInitial then restores the saved row into the boxes. The code before the colon in the type
' combo decides which number boxes are open, which ones are checked in lofncInputCheck and which
' ones are stored. Typing moves focus forward when a box reaches its set length, and the
' loFormLoad and loClick flags keep the TextChanged handlers from acting while code fills boxes.
' Cmd_Reg_Click validates the input and asks before clearing T_データ when the number has changed. It
' then writes the row inside a transaction and closes the form.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Friend Class Frm_Est
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sized in Frm_Est_Load from Controls.Count and filled by losubControlmember. It is passed
    ''' with loCNT to losubNextfocus whenever Enter is pressed.
    ''' </summary>
    Dim loControlName() As Control 'フォーム上のコントロールを格納する構造体を定義
    ''' <summary>
    ''' Control count taken once at load; it is also the upper bound of loControlName.
    ''' </summary>
    Dim loCNT As Short

    ''' <summary>
    ''' Set True when a department is picked from Lst_Treatment, so Txt_Treatment_TextChanged keeps
    ''' the picked name and skips autocompletion. Txt_Treatment_Leave sets it back to False.
    ''' </summary>
    Dim loClick As Boolean 'クリック用変数
    ''' <summary>
    ''' True while the form loads, so the TextChanged handlers do not move focus.
    ''' </summary>
    Dim loFormLoad As Boolean 'ロード処理用変数
    ''' <summary>
    ''' Pref, mark, number and branch text joined together, as of load or the last save. For example
    ''' "46" &amp; "1" &amp; "0012345" &amp; "" gives "4610012345". Cmd_Reg_Click compares the
    ''' current boxes with this value.
    ''' </summary>
    Dim loSvKikanNo As String 'ロード処理用変数
    '********************************************************************************
    '*    created           Date : 1/22/2008
    '*    Name              : Combo_Type_SelectedIndexChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 機関種別コンボ選択時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Cbo_Type_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cbo_Type.SelectedIndexChanged

        Dim Index As Short
        Dim wkType As String

        ' InStr is 1-based, so "2:..." gives 2 and Left takes one character, "2". Text with no
        ' colon, or no selection, gives "", which falls into the first case below.
        Index = InStr(Cbo_Type.Text, ":")
        If Index > 0 Then
            wkType = Microsoft.VisualBasic.Left(Cbo_Type.Text, Index - 1)
        Else
            wkType = ""
        End If

        Select Case wkType

            ' Types 1, 3, 4 and an unparsed type open the prefecture, mark and number boxes and
            ' lock the branch box. The text already in the mark and number boxes is kept.
            Case "1", "3", "4", ""
                Txt_No_Pref.ReadOnly = False
                Txt_No_Pref.Enabled = True
                ' The system window and control-face colours mark boxes as open or locked.
                Txt_No_Pref.BackColor = System.Drawing.SystemColors.Window
                Txt_No_Mark.ReadOnly = False
                Txt_No_Mark.Enabled = True
                Txt_No_Mark.BackColor = System.Drawing.SystemColors.Window
                Txt_No.ReadOnly = False
                Txt_No.Enabled = True
                Txt_No.BackColor = System.Drawing.SystemColors.Window
                ' Clearing the branch before locking it removes a branch number left over from
                ' type 2. Otherwise it would stay in the joined number that Cmd_Reg_Click compares
                ' with loSvKikanNo.
                Txt_No_Eda.Text = ""
                Txt_No_Eda.ReadOnly = True
                Txt_No_Eda.Enabled = False
                Txt_No_Eda.BackColor = System.Drawing.SystemColors.Control
                ' Setting "46" fires Txt_No_Pref_TextChanged. Because the length is 2, focus jumps
                ' to Txt_No_Mark unless loFormLoad is True.
                Txt_No_Pref.Text = "46"

            ' Type 2 uses only the number and the branch. The prefecture and mark boxes are
            ' emptied so they add nothing to the joined number.
            Case "2"
                Txt_No_Pref.Text = ""
                Txt_No_Pref.ReadOnly = True
                Txt_No_Pref.Enabled = False
                Txt_No_Pref.BackColor = System.Drawing.SystemColors.Control
                Txt_No_Mark.Text = ""
                Txt_No_Mark.ReadOnly = True
                Txt_No_Mark.Enabled = False
                Txt_No_Mark.BackColor = System.Drawing.SystemColors.Control
                Txt_No.ReadOnly = False
                Txt_No.Enabled = True
                Txt_No.BackColor = System.Drawing.SystemColors.Window
                Txt_No_Eda.ReadOnly = False
                Txt_No_Eda.Enabled = True
                Txt_No_Eda.BackColor = System.Drawing.SystemColors.Window

        End Select

        ' Hint labels follow the type. An unparsed type has no case here, so the labels keep their
        ' earlier text until lofncInitial clears them.
        Select Case wkType
            Case "1"
                Lbl_Tooltip1.Text = ""
                Lbl_Tooltip2.Text = ""
                Lbl_Tooltip3.Text = ""
            Case "2"
                Lbl_Tooltip1.Text = "登録記号番号(8桁)を入力"
                Lbl_Tooltip2.Text = "最後の数字は入力不要です"
                Lbl_Tooltip3.Text = "例）4610099-0-1の場合、4610099-0"
            Case "3"
                Lbl_Tooltip1.Text = "県区分(2桁)、点数区分(8)、登録記号番号(7桁)を入力"
                Lbl_Tooltip2.Text = "最後の数字は入力不要です"
                Lbl_Tooltip3.Text = "例）46000011-0-1の場合、4680000110"
            Case "4"
                Lbl_Tooltip1.Text = "県区分(2桁)、点数区分(9)、登録記号番号(7桁)を入力"
                Lbl_Tooltip2.Text = "最後の数字は入力不要です"
                Lbl_Tooltip3.Text = "例）46000011-0-1の場合、4690000110"
        End Select

    End Sub
    '********************************************************************************
    '*    created           Date : 1/22/2008
    '*    Name              : Cmd_End_Click
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 終了ボタン押下時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Cmd_End_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_End.Click
        ' Closes without writing; edits not yet registered are dropped.
        Me.Close()

    End Sub
    '********************************************************************************
    '*    created           Date : 1/22/2008
    '*    Name              : Cmd_Reg_Click
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 登録ボタン押下時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Cmd_Reg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Reg.Click
        ' Any runtime error below jumps to ErrHandle, which rolls back wkSess and reports the
        ' error number and description.
        On Error GoTo ErrHandle
        Dim wkRet As String
        Dim wkIndex As Short
        Dim wkType As Short
        Dim wkInsurance As Short
        Dim wkHospitalization As Short
        Dim wkKENCD As String
        Dim wkTenCD As String
        Dim wkNo As String
        Dim wkEda As String
        Dim wkMsg As String
        Dim wkMode As Boolean

        ' The parts that the chosen type does not use are saved as empty strings, not left over
        ' from earlier values.
        wkKENCD = ""
        wkTenCD = ""
        wkNo = ""
        wkEda = ""


        ' lofncInputCheck has already reported the problem and placed focus, so nothing is written
        ' here.
        If lofncInputCheck() = False Then
            Exit Sub
        End If

        ' The transaction begins before the possible delete, so choosing No below, or any error,
        ' can roll everything back.
        wkSess.BeginTrans()
        If loSvKikanNo <> Txt_No_Pref.Text & Txt_No_Mark.Text & Txt_No.Text & Txt_No_Eda.Text Then

            ' DefaultButton2 makes No the default, so pressing Enter on this prompt keeps the
            ' existing data.
            If MsgBox("機関番号が変更されたので、入力画面にてすでに入力されているデータは削除されます。" & vbCrLf & "よろしいですか？", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "処理確認") = MsgBoxResult.Yes Then
                ' Removes every row of T_データ. It becomes permanent only when CommitTrans runs
                ' after the settings row is written.
                gbSess.Execute("DELETE FROM T_データ")
            Else
                ' Declining undoes the transaction and leaves loSvKikanNo and the saved row
                ' unchanged.
                wkSess.Rollback()
                Exit Sub
            End If
        End If

        wkType = 0
        wkInsurance = 0
        wkHospitalization = 0

        ' wkIndex > 1 requires at least one character before the colon, so ":x" or text without a
        ' colon leaves the value 0. A non-numeric prefix makes CShort raise an error, which goes
        ' to ErrHandle.
        wkIndex = InStr(Cbo_Type.Text, ":")
        If wkIndex > 1 Then
            wkType = CShort(Microsoft.VisualBasic.Left(Cbo_Type.Text, wkIndex - 1))
        End If

        wkIndex = InStr(Cbo_Insurance.Text, ":")
        If wkIndex > 1 Then
            wkInsurance = CShort(Microsoft.VisualBasic.Left(Cbo_Insurance.Text, wkIndex - 1))
        End If

        wkIndex = InStr(Cbo_Hospitalization.Text, ":")
        If wkIndex > 1 Then
            wkHospitalization = CShort(Microsoft.VisualBasic.Left(Cbo_Hospitalization.Text, wkIndex - 1))
        End If

        ' Type 1, 3 or 4 stores prefecture, mark and number with an empty branch; type 2 stores
        ' number and branch with empty prefecture and mark. Type 0 matches no case and stores all
        ' four as empty.
        Select Case wkType

            Case 1, 3, 4

                wkKENCD = Txt_No_Pref.Text
                wkTenCD = Txt_No_Mark.Text
                wkNo = Txt_No.Text

            Case 2

                wkNo = Txt_No.Text
                wkEda = Txt_No_Eda.Text

        End Select


        wkRet = ""
        ' The row count decides below whether the existing row is edited or a first row is added.
        wkRet = wkRet & "SELECT count(*) as cnt FROM T_設定 " & vbCr

        With gbSess.OpenRecordset(wkRet, DAO.RecordsetTypeEnum.dbOpenDynaset)

            ' When the count is 0, wkMode keeps its default False and the next block adds a row.
            If .Fields("cnt").Value <> 0 Then
                wkMode = True
            End If

            .Close()

        End With


        wkRet = ""
        wkRet = wkRet & "SELECT * FROM T_設定 " & vbCr

        ' With a row present, the dynaset opens on its first record and Edit rewrites that record;
        ' otherwise AddNew creates it. One row is written per save.
        With gbSess.OpenRecordset(wkRet, DAO.RecordsetTypeEnum.dbOpenDynaset)

            If wkMode = True Then
                .Edit()
            Else
                .AddNew()
            End If

            .Fields("kencd").Value = wkKENCD
            .Fields("tencd").Value = wkTenCD
            .Fields("eda").Value = wkEda
            ' Type and insurance are stored as the numeric codes parsed above, 0 when the combo
            ' text has no code.
            .Fields("type").Value = wkType
            .Fields("no").Value = wkNo
            .Fields("name").Value = Txt_Name.Text
            .Fields("insurance").Value = wkInsurance

            ' An empty hospitalization combo is stored as Null; lofncInitial reads Null back as
            ' code "0".
            If Cbo_Hospitalization.Text = "" Then
                .Fields("hospitalization").Value = System.DBNull.Value
            Else
                .Fields("hospitalization").Value = wkHospitalization
            End If

            ' The check uses the name label, not the code box, so a code only reaches the table
            ' once it has been resolved to a department name.
            If Lbl_TreatmentName.Text = "" Then
                .Fields("treatment").Value = System.DBNull.Value
            Else
                .Fields("treatment").Value = Txt_Treatment.Text
            End If


            ' Update writes the edit or new row into the recordset; it is made permanent together
            ' with the delete by CommitTrans.
            .Update()

            .Close()

        End With

        ' Commit comes after both the optional delete and the settings write, so they take effect
        ' together.
        wkSess.CommitTrans()
        ' The baseline moves to the new number only once the settings row is written.
        loSvKikanNo = Txt_No_Pref.Text & Txt_No_Mark.Text & Txt_No.Text & Txt_No_Eda.Text


        wkMsg = ""
        wkMsg = wkMsg & "登録が完了しました。" & vbCr

        MsgBox(wkMsg, MsgBoxStyle.Information, "処理確認")

        ' lofncInitial reloads the just-saved row into the boxes. It returns True on every path
        ' that does not raise, so the lines below run.
        If lofncInitial() = False Then
            Exit Sub
        End If

        ' Me.Close follows directly, so every successful save ends by closing the form.
        Cbo_Type.Focus()

        Me.Close()
        ' Keeps the success path from falling through into the error handler.
        Exit Sub

ErrHandle:
        ' Restores the normal cursor before showing the error box.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        wkSess.Rollback()

        ' Str puts a leading space before a positive number, which separates the code from the
        ' label text.
        MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "エラー")

    End Sub
    '********************************************************************************
    '*    created           Date : 1/23/2008
    '*    Name              : Lst_Treatment_SelectedIndexChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 診療科リストボックス選択変更時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Lst_Treatment_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Lst_Treatment.SelectedIndexChanged

        ' SelectedIndex becomes -1 when Txt_Treatment_TextChanged clears the selection before
        ' rebuilding the list. The list is hidden and nothing is copied.
        If Lst_Treatment.SelectedIndex < 0 Then
            Lst_Treatment.Visible = False
            Exit Sub
        End If

        ' Set before Txt_Treatment.Text is assigned below, because that assignment fires
        ' Txt_Treatment_TextChanged, which must keep the label and skip its own autocompletion.
        loClick = True
        ' The label gets the text after the colon and the code box gets the text before it:
        ' "12:name" gives label "name" and code "12".
        Lbl_TreatmentName.Text = Microsoft.VisualBasic.Mid(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), InStr(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), ":") + 1)
        Txt_Treatment.Text = Microsoft.VisualBasic.Left(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), InStr(VB6.GetItemString(Lst_Treatment, Lst_Treatment.SelectedIndex), ":") - 1)
        ' Hides the list after a pick. A rebuild started by the code assignment above may already
        ' have hidden it.
        Lst_Treatment.Visible = False

    End Sub

    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Frm_Est_KeyDown
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.Windows.Forms.KeyEventArgs
    '*    Returns           : None
    '*    Function          : キー押下時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Frm_Est_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' KeyPreview is set True at the end of Frm_Est_Load, so Enter pressed in any control
        ' reaches this handler first. losubNextfocus then moves focus using the control array
        ' built at load.
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Select Case KeyCode
            Case System.Windows.Forms.Keys.Return
                Call losubNextfocus(Me, loControlName, loCNT)
                KeyCode = 0

        End Select
    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Frm_Est_Load
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : フォームロード時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Frm_Est_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' ReDim with upper bound loCNT gives loCNT + 1 slots. For example, 30 controls give
        ' indices 0 to 30.
        loCNT = Controls.Count
        ReDim loControlName(loCNT)

        Call losubControlmember(Me, loControlName)

        '初期値セット
        If lofncSetCombo("T_機関種別", Cbo_Type) = False Then
            ' A failed combo load stops the load here, leaving the boxes empty and KeyPreview off,
            ' so Enter does not move focus.
            Exit Sub
        End If

        If lofncSetCombo("T_保険種別", Cbo_Insurance) = False Then
            Exit Sub
        End If

        If lofncSetCombo("T_入外区分", Cbo_Hospitalization) = False Then
            Exit Sub
        End If

        ' The department list starts with the whole table. Txt_Treatment_TextChanged later
        ' replaces its items with rows filtered by the typed code.
        If lofncSetCombo("T_診療科", Lst_Treatment) = False Then
            Exit Sub
        End If

        ' While loFormLoad is True, the TextChanged handlers do not move focus, so filling the
        ' boxes does not jump focus around.
        loFormLoad = True
        ' Setting the type combo and the boxes here also runs Cbo_Type_SelectedIndexChanged and
        ' the TextChanged handlers, so box states and hints match the restored type.
        If lofncInitial() = False Then
            Exit Sub
        End If


        ' The baseline is taken after restoring. With no saved row it is just "46", so the first
        ' save of a full number asks before clearing T_データ.
        loSvKikanNo = Txt_No_Pref.Text & Txt_No_Mark.Text & Txt_No.Text & Txt_No_Eda.Text

        loFormLoad = False

        ' Turned on last, so Enter does not move focus while the form is still being filled.
        KeyPreview = True

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_Name_TextChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 機関名テキストボックス入力時処理
    '*    Description       : 入力文字数が20文字に達したら次のコントロールへフォーカスを移動する。
    '*
    '********************************************************************************
    Private Sub Txt_Name_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Name.TextChanged

        If loFormLoad = True Then
            Exit Sub
        End If
        ' Equality, not "at least": focus jumps when the 20th character arrives. Text that reaches
        ' more than 20 characters in one change does not jump.
        If Len(Txt_Name.Text) = 20 Then
            Cbo_Insurance.Focus()
        End If

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_Name_Enter
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 機関名テキストボックスフォーカス時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Txt_Name_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Name.Enter

        ' Selecting all on entry means typing replaces the old name instead of adding to it.
        Txt_Name.SelectionStart = 0
        Txt_Name.SelectionLength = Len(Txt_Name.Text)

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_Name_KeyPress 
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.Windows.Forms.KeyPressEventArgs
    '*    Returns           : None
    '*    Function          : 機関名テキストボックスキー押下時処理
    '*    Description       : 改行を無効化
    '*
    '********************************************************************************
    Private Sub Txt_Name_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Name.KeyPress
        ' Keys.Return equals 13, the carriage-return code. The form's KeyDown has already moved
        ' focus, so the character is turned into Chr(0) and marked Handled, and no newline or beep
        ' results.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Return Then KeyAscii = 0 '&HD
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_Name_Leave
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 機関名テキストボックスフォーカスアウト時処理
    '*    Description       : 全角チェックを行う。
    '*
    '********************************************************************************
    Private Sub Txt_Name_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Name.Leave

        Dim wkMsg As String

        ' A blank name is skipped here; lofncInputCheck reports it as missing instead.
        If Trim(Txt_Name.Text) <> "" Then

            ' When losubChkZenkaku returns False, the user is told that the name must be
            ' full-width, and focus goes back to the name box.
            If losubChkZenkaku(Txt_Name.Text) = False Then
                wkMsg = ""
                wkMsg = wkMsg & "機関名は全角で入力してください" & vbCr
                MsgBox(wkMsg, MsgBoxStyle.Critical, "処理確認")
                Txt_Name.Focus()
            End If

        End If

    End Sub

    '********************************************************************************
    '*    created           Date : 1/23/2008
    '*    Name              : Txt_No_TextChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 機関番号テキストボックス入力時処理
    '*    Description       : 7文字入力されたら次のコントロールへフォーカスを移動する
    '*
    '********************************************************************************
    Private Sub Txt_No_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No.TextChanged

        If loFormLoad = True Then
            Exit Sub
        End If
        ' The branch box is enabled only under type 2, by Cbo_Type_SelectedIndexChanged. For the
        ' other types the seventh digit jumps straight to the name.
        If Len(Txt_No.Text) = 7 Then
            If Txt_No_Eda.Enabled = True Then
                Txt_No_Eda.Focus()
            Else
                Txt_Name.Focus()
            End If

        End If

    End Sub

    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Eda_TextChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 枝番号テキストボックス入力時処理
    '*    Description       : 1文字入力されたら次のコントロールへフォーカスを移動する
    '*
    '********************************************************************************
    Private Sub Txt_No_Eda_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No_Eda.TextChanged

        If loFormLoad = True Then
            Exit Sub
        End If
        ' The branch is one digit, so the first character typed moves on to the name.
        If Len(Txt_No_Eda.Text) = 1 Then
            Txt_Name.Focus()
        End If

    End Sub

    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Eda_Enter
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 枝番号テキストボックスフォーカス時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Txt_No_Eda_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No_Eda.Enter

        ' Selects the branch text on entry so the next digit replaces it and triggers the
        ' one-character jump.
        Txt_No_Eda.SelectionStart = 0
        Txt_No_Eda.SelectionLength = Len(Txt_No_Eda.Text)

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Enter
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 機関番号テキストボックスフォーカス時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Txt_No_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No.Enter

        ' Selects all so a retyped number replaces the old one and the seven-digit jump can fire
        ' again.
        Txt_No.SelectionStart = 0
        Txt_No.SelectionLength = Len(Txt_No.Text)

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Leave
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 機関番号テキストボックスフォーカスアウト時処理
    '*    Description       : 0を7つリテラルにして表示
    '*
    '********************************************************************************
    Private Sub Txt_No_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No.Leave

        ' Pads to seven digits: "123" becomes "0000123". The new text fires Txt_No_TextChanged,
        ' and at length 7 it jumps to the branch or name box.
        Txt_No.Text = VB6.Format(Txt_No.Text, "0000000")

    End Sub

    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Mark_TextChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 点数区分テキストボックス入力時処理
    '*    Description       : 1文字入力されたら次のコントロールへフォーカスを移動する
    '*
    '********************************************************************************
    Private Sub Txt_No_Mark_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No_Mark.TextChanged

        If loFormLoad = True Then
            Exit Sub
        End If
        ' The mark is a single digit, so one keystroke moves on to the number box.
        If Len(Txt_No_Mark.Text) = 1 Then
            Txt_No.Focus()
        End If

    End Sub

    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Mark_Enter
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 点数区分テキストボックスフォーカス時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Txt_No_Mark_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No_Mark.Enter

        ' Selects the mark on entry so one keystroke replaces it.
        Txt_No_Mark.SelectionStart = 0
        Txt_No_Mark.SelectionLength = Len(Txt_No_Mark.Text)

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Pref_TextChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 県区分テキストボックス入力時処理
    '*    Description       : 2文字入力されたら次のコントロールへフォーカスを移動する
    '*
    '********************************************************************************
    Private Sub Txt_No_Pref_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No_Pref.TextChanged

        If loFormLoad = True Then
            Exit Sub
        End If
        ' Also fires when code writes "46", which is why loFormLoad guards this handler during
        ' load.
        If Len(Txt_No_Pref.Text) = 2 Then
            Txt_No_Mark.Focus()
        End If

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Pref_Enter
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 県区分テキストボックスフォーカス時処理
    '*    Description       :
    '*
    '********************************************************************************
    Private Sub Txt_No_Pref_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_No_Pref.Enter

        ' Selects the two prefecture digits so they are overwritten as a pair.
        Txt_No_Pref.SelectionStart = 0
        Txt_No_Pref.SelectionLength = Len(Txt_No_Pref.Text)

    End Sub

    '********************************************************************************
    '*    created           Date : 1/23/2008
    '*    Name              : Txt_Treatment_KeyPress
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.Windows.Forms.KeyPressEventArgs
    '*    Returns           : None
    '*    Function          : 診療科テキストボックスキー押下時処理
    '*    Description       : 半角数字（入力用）のみとする（BS, CR以外）
    '*
    '********************************************************************************
    Private Sub Txt_Treatment_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Treatment.KeyPress
        ' Backspace passes through unchanged. Enter and any character that does not match Like
        ' "[0-9]" become Chr(0) and are marked Handled, so the box never receives them.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back '&H8
            Case System.Windows.Forms.Keys.Return '&HD
                KeyAscii = 0
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then KeyAscii = 0
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then eventArgs.Handled = True
    End Sub

    '********************************************************************************
    '*    created           Date : 1/23/2008
    '*    Name              : Txt_Treatment_Leave
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 診療科テキストボックスフォーカスアウト時処理
    '*    Description       : リストボックスのフォーカスもはずす
    '*
    '********************************************************************************
    Private Sub Txt_Treatment_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Treatment.Leave

        ' Runs when focus leaves the code box, and is also called directly by lofncInitial after a
        ' stored code is restored.
        If Txt_Treatment.Text <> "" Then

            ' Without a click, the label takes the name of the first list row when that row is the
            ' typed code; a partial code gets no name and is stored as Null.
            If loClick = False Then
                If Lst_Treatment.Items.Count > 0 AndAlso VB6.GetItemString(Lst_Treatment, 0).StartsWith(Txt_Treatment.Text & ":") Then
                    Lbl_TreatmentName.Text = Microsoft.VisualBasic.Mid(VB6.GetItemString(Lst_Treatment, 0), InStr(VB6.GetItemString(Lst_Treatment, 0), ":") + 1)
                End If
            Else
                ' A picked code already has its label, so the flag is simply cleared and the next
                ' edit counts as typing.
                loClick = False
            End If

        End If

        ' An empty code always leaves an empty label, which Cmd_Reg_Click stores as Null.
        If Txt_Treatment.Text = "" Then
            Lbl_TreatmentName.Text = ""
        End If

        If Txt_Treatment.Text = "" Then
            Lbl_TreatmentName.Text = ""
        End If

    End Sub

    '********************************************************************************
    '*    created           Date : 1/23/2008
    '*    Name              : Txt_Treatment_TextChanged
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 診療科テキストボックス入力時処理
    '*    Description       : キー入力されたら診療科コンボボックスを再表示する
    '*
    '********************************************************************************
    Private Sub Txt_Treatment_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Treatment.TextChanged
        Dim wkRet As String
        Dim wkText As String

        ' During a change made by a list pick, the label set by Lst_Treatment_SelectedIndexChanged
        ' is kept; any typed change clears it.
        If loClick = False Then
            Lbl_TreatmentName.Text = ""
        End If

        wkText = Txt_Treatment.Text

        ' Clearing the selection first fires Lst_Treatment_SelectedIndexChanged with -1, which
        ' hides the list. The items are then removed one at a time from index 0.
        Lst_Treatment.SelectedIndex = -1
        Do While Lst_Treatment.Items.Count <> 0
            Lst_Treatment.Items.RemoveAt(0)
        Loop

        ' Jet's Like uses * as its wildcard, and quotes are doubled so the text stays inside the
        ' literal. "1" gives Like '1*', which lists every code starting with 1; empty text gives
        ' '*' and lists all codes.
        wkRet = "SELECT * FROM T_診療科 Where (T_診療科.code) Like '" & Replace(wkText, "'", "''") & "*'"

        ' lofncSetCombo is called here with a full SELECT, not a table name as at load.
        If lofncSetCombo(wkRet, Lst_Treatment) = True Then
            ' With one match and no click, the label and code are filled from that row. Setting
            ' the code re-enters this handler with the full code, which finds the same single row
            ' and assigns the same text. An unchanged Text raises no TextChanged, so the recursion
            ' stops.
            If loClick = False And Lst_Treatment.Items.Count = 1 Then
                Lbl_TreatmentName.Text = Microsoft.VisualBasic.Mid(VB6.GetItemString(Lst_Treatment, 0), InStr(VB6.GetItemString(Lst_Treatment, 0), ":") + 1)

                Txt_Treatment.Text = Microsoft.VisualBasic.Left(VB6.GetItemString(Lst_Treatment, 0), InStr(VB6.GetItemString(Lst_Treatment, 0), ":") - 1)
            End If
        End If

        ' A two-character code, whether typed or completed, jumps to the register button, except
        ' while the form is loading.
        If Len(Txt_Treatment.Text) = 2 And loFormLoad = False Then
            Cmd_Reg.Focus()
        End If

    End Sub
    '********************************************************************************
    '*    created           Date : 1/23/2008
    '*    Name              : Txt_Treatment_Enter
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.EventArgs
    '*    Returns           : None
    '*    Function          : 診療科テキストボックスフォーカス時処理
    '*    Description       : リストボックスを表示する
    '*
    '********************************************************************************
    Private Sub Txt_Treatment_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Treatment.Enter

        ' Selects the code so typing replaces it.
        Txt_Treatment.SelectionStart = 0
        Txt_Treatment.SelectionLength = Len(Txt_Treatment.Text)
        ' The list is shown on every entry; it is hidden again after a pick or when a rebuild
        ' clears the selection.
        Lst_Treatment.Visible = True

    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Pref_KeyPress
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.Windows.Forms.KeyPressEventArgs
    '*    Returns           : None
    '*    Function          : 県区分テキストボックスキー押下時処理
    '*    Description       : 半角数字（入力用）のみとする（BS, CR以外）
    '*
    '********************************************************************************
    Private Sub Txt_No_Pref_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_No_Pref.KeyPress
        ' Same digit-only filter as Txt_Treatment_KeyPress: only 0-9 and Backspace reach the box.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back '&H8
            Case System.Windows.Forms.Keys.Return '&HD
                KeyAscii = 0
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then KeyAscii = 0
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then eventArgs.Handled = True
    End Sub

    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Mark_KeyPress
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.Windows.Forms.KeyPressEventArgs
    '*    Returns           : None
    '*    Function          : 点数区分テキストボックスキー押下時処理
    '*    Description       : 半角数字（入力用）のみとする（BS, CR以外）
    '*
    '********************************************************************************
    Private Sub Txt_No_Mark_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_No_Mark.KeyPress
        ' Same digit-only filter; Txt_No_Mark_TextChanged moves on after one digit.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back '&H8
            Case System.Windows.Forms.Keys.Return '&HD
                KeyAscii = 0
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then KeyAscii = 0
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then eventArgs.Handled = True
    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_KeyPress
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.Windows.Forms.KeyPressEventArgs
    '*    Returns           : None
    '*    Function          : 機関番号テキストボックスキー押下時処理
    '*    Description       : 半角数字（入力用）のみとする（BS, CR以外）
    '*
    '********************************************************************************
    Private Sub Txt_No_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_No.KeyPress
        ' Same digit-only filter; Txt_No_Leave pads the result to seven digits.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back '&H8
            Case System.Windows.Forms.Keys.Return '&HD
                KeyAscii = 0
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then KeyAscii = 0
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then eventArgs.Handled = True
    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : Txt_No_Eda_KeyPress
    '*    argment           : eventSender As System.Object
    '*                        eventArgs As System.Windows.Forms.KeyPressEventArgs
    '*    Returns           : None
    '*    Function          : 枝番号テキストボックスキー押下時処理
    '*    Description       : 半角数字（入力用）のみとする（BS, CR以外）
    '*
    '********************************************************************************
    Private Sub Txt_No_Eda_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_No_Eda.KeyPress
        ' Same digit-only filter for the one-digit branch.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Back '&H8
            Case System.Windows.Forms.Keys.Return '&HD
                KeyAscii = 0
            Case Else
                If Not Chr(KeyAscii) Like "[0-9]" Then KeyAscii = 0
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then eventArgs.Handled = True
    End Sub
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : lofncInputCheck
    '*    argment           : None
    '*    Returns           : atypes Boolean
    '*    Function          : 入力チェック
    '*    Description       :
    '*
    '********************************************************************************
    Private Function lofncInputCheck() As Boolean
        Dim atypes As Boolean
        Dim wkMsg As String
        Dim wkStr As String
        Dim typ As Short
        Dim wkError As Boolean
        Dim wkIndex As Short
        Dim wkType As String
        Dim wkRet As String

        ' atypes becomes True only in the success branch, so every other path, including the early
        ' Exit Function after the check-digit prompt, returns False.
        atypes = False
        wkMsg = ""

        ' Shared error state used by lofncComMessageArray and losubCheckFirstErr is reset, so a
        ' message or error control from an earlier check does not carry over.
        typ_FirstErr.obErrControl = Nothing
        typ_FirstErr.szErrMsgNo = ""
        szMsgAry = ""
        iErrFlg = 0


        ' Each failing field follows one pattern: its ERR01 message with the field name is added
        ' to szMsgAry, it is passed to losubCheckFirstErr with typ_FirstErr, it is painted
        ' COM_RED, and iErrFlg is set. A passing field is repainted by losubEntRepaint.
        If Cbo_Type.SelectedIndex < 0 Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, "機関種別", "")
            Call losubCheckFirstErr(typ_FirstErr, Cbo_Type, "ERR01", "機関種別", "")
            ' COM_RED marks the field in error; losubEntRepaint is
            ' called when the field passes.
            Cbo_Type.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            Cbo_Type.Focus()
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Cbo_Type)

        End If

        ' The type code is parsed the same way as in Cbo_Type_SelectedIndexChanged. An empty code
        ' matches no case, so no number part is checked.
        wkIndex = InStr(Cbo_Type.Text, ":")
        If wkIndex > 0 Then
            wkType = Microsoft.VisualBasic.Left(Cbo_Type.Text, wkIndex - 1)
        Else
            wkType = ""
        End If

        Select Case wkType

            Case "1"
                ' Type 1 needs a numeric prefecture of exactly two characters after trimming: "4"
                ' fails and "46" passes.
                If IsDBNull(Txt_No_Pref.Text) OrElse Trim(Txt_No_Pref.Text) = "" Or IsNumeric(Txt_No_Pref.Text) = False Or Len(Trim(Txt_No_Pref.Text)) <> 2 Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "県区分", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No_Pref, "ERR01", "県区分", "")
                    Txt_No_Pref.Focus()
                    Txt_No_Pref.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No_Pref)

                End If

                ' For type 1, mark and number need only be present and numeric; the number's
                ' correctness is tested later by the check digit.
                If IsDBNull(Txt_No_Mark.Text) OrElse Trim(Txt_No_Mark.Text) = "" Or IsNumeric(Txt_No_Mark.Text) = False Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "点数区分", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No_Mark, "ERR01", "点数区分", "")
                    Txt_No_Mark.Focus()
                    Txt_No_Mark.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No_Mark)

                End If

                If IsDBNull(Txt_No.Text) OrElse Trim(Txt_No.Text) = "" Or IsNumeric(Txt_No.Text) = False Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "機関番号", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No, "ERR01", "機関番号", "")
                    Txt_No.Focus()
                    Txt_No.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No)

                End If

            Case "2"
                ' Type 2 has no prefecture or mark, so only the number and branch are required.
                If IsDBNull(Txt_No.Text) OrElse Trim(Txt_No.Text) = "" Or IsNumeric(Txt_No.Text) = False Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "機関番号", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No, "ERR01", "機関番号", "")
                    Txt_No.Focus()
                    Txt_No.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No)

                End If

                If IsDBNull(Txt_No_Eda.Text) OrElse Trim(Txt_No_Eda.Text) = "" Or IsNumeric(Txt_No_Eda.Text) = False Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "枝番号", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No_Eda, "ERR01", "枝番号", "")
                    Txt_No_Eda.Focus()
                    Txt_No_Eda.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No_Eda)

                End If


            Case "3"
                If IsDBNull(Txt_No_Pref.Text) OrElse Trim(Txt_No_Pref.Text) = "" Or IsNumeric(Txt_No_Pref.Text) = False Or Len(Trim(Txt_No_Pref.Text)) <> 2 Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "県区分", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No_Pref, "ERR01", "県区分", "")
                    Txt_No_Pref.Focus()
                    Txt_No_Pref.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No_Pref)

                End If

                wkError = False
                If IsDBNull(Txt_No_Mark.Text) OrElse Trim(Txt_No_Mark.Text) = "" Or IsNumeric(Txt_No_Mark.Text) = False Then
                    wkError = True
                Else
                    ' Type 3 accepts only mark "8"; any other numeric mark, such as "9", is marked
                    ' as an error.
                    If Txt_No_Mark.Text <> "8" Then
                        wkError = True
                    End If

                End If

                If wkError = True Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "点数区分", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No_Mark, "ERR01", "点数区分", "")
                    Txt_No_Mark.Focus()
                    Txt_No_Mark.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No_Mark)

                End If

                If IsDBNull(Txt_No.Text) OrElse Trim(Txt_No.Text) = "" Or IsNumeric(Txt_No.Text) = False Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "機関番号", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No, "ERR01", "機関番号", "")
                    Txt_No.Focus()
                    Txt_No.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No)

                End If

            Case "4"
                If IsDBNull(Txt_No_Pref.Text) OrElse Trim(Txt_No_Pref.Text) = "" Or IsNumeric(Txt_No_Pref.Text) = False Or Len(Trim(Txt_No_Pref.Text)) <> 2 Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "県区分", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No_Pref, "ERR01", "県区分", "")
                    Txt_No_Pref.Focus()
                    Txt_No_Pref.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No_Pref)

                End If

                wkError = False
                If IsDBNull(Txt_No_Mark.Text) OrElse Trim(Txt_No_Mark.Text) = "" Or IsNumeric(Txt_No_Mark.Text) = False Then
                    wkError = True
                Else
                    ' Type 4 accepts only mark "9".
                    If Txt_No_Mark.Text <> "9" Then
                        wkError = True
                    End If

                End If

                If wkError = True Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "点数区分", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No_Mark, "ERR01", "点数区分", "")
                    Txt_No_Mark.Focus()
                    Txt_No_Mark.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No_Mark)

                End If

                If IsDBNull(Txt_No.Text) OrElse Trim(Txt_No.Text) = "" Or IsNumeric(Txt_No.Text) = False Then

                    Call lofncComMessageArray("ERR01", szMsgAry, False, "機関番号", "")
                    Call losubCheckFirstErr(typ_FirstErr, Txt_No, "ERR01", "機関番号", "")
                    Txt_No.Focus()
                    Txt_No.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
                    iErrFlg = 1
                Else
                    Call losubEntRepaint(Me, Txt_No)

                End If

        End Select

        ' Name and insurance are required for every type. Hospitalization and treatment are
        ' optional and are stored as Null when empty.
        If IsDBNull(Txt_Name.Text) Or Trim(Txt_Name.Text) = "" Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, "名称", "")
            Call losubCheckFirstErr(typ_FirstErr, Txt_Name, "ERR01", "名称", "")
            Txt_Name.Focus()
            Txt_Name.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Txt_Name)

        End If

        ' SelectedIndex -1 means no insurance type was picked.
        If Cbo_Insurance.SelectedIndex < 0 Then

            Call lofncComMessageArray("ERR01", szMsgAry, False, "保険種別", "")
            Call losubCheckFirstErr(typ_FirstErr, Cbo_Insurance, "ERR01", "保険種別", "")
            Cbo_Insurance.BackColor = System.Drawing.ColorTranslator.FromOle(COM_RED)
            Cbo_Insurance.Focus()
            iErrFlg = 1
        Else
            Call losubEntRepaint(Me, Cbo_Insurance)

        End If

        ' After all fields are checked, lofncComMessageArray is called with True to handle the
        ' collected messages, and then focus is placed by the block below.
        If iErrFlg = 1 Then
            typ = lofncComMessageArray("", szMsgAry, True)
        Else

            '  入力チェックOK

            If Microsoft.VisualBasic.Left(Cbo_Type.Text, 1) = 1 Then

                ' The check digit is tested for type 1 only. The input is prefecture, mark, "00"
                ' and the first six digits of the number. For example "46", "1" and "0012345" give
                ' "46100001234", and the result must equal the last digit, "5".
                wkStr = Txt_No_Pref.Text & Txt_No_Mark.Text & "00" & Microsoft.VisualBasic.Left(Txt_No.Text, 6)

                If lofncCheckDigit(wkStr) <> Microsoft.VisualBasic.Right(Trim(Txt_No.Text), 1) Then
                    wkMsg = ""
                    wkMsg = wkMsg & "機関番号が間違っています。" & vbCr
                    wkMsg = wkMsg & "登録してもよろしいですか？" & vbCr
                    ' Choosing No returns focus to the number and returns False, because the
                    ' function value was never set. Choosing Yes saves the number despite the
                    ' mismatch.
                    wkRet = MsgBox(wkMsg, MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation, "入力チェック")
                    If wkRet = CStr(vbNo) Then
                        Txt_No.Focus()
                        Exit Function
                    End If
                End If
            End If

            atypes = True

            lofncInputCheck = atypes
            Exit Function
        End If

        ' Each failing branch also called Focus, but only this final call counts: focus goes to
        ' the control recorded in typ_FirstErr. For a text box its whole text is selected; combos
        ' get focus only.
        If iErrFlg = 1 Then
            typ_FirstErr.obErrControl.Focus()
            If Not TypeOf typ_FirstErr.obErrControl Is System.Windows.Forms.ComboBox Then
                CType(typ_FirstErr.obErrControl, System.Windows.Forms.TextBox).SelectionStart = 0
                CType(typ_FirstErr.obErrControl, System.Windows.Forms.TextBox).SelectionLength = Len(typ_FirstErr.obErrControl.Text)
            End If
        End If

        lofncInputCheck = atypes

    End Function
    '********************************************************************************
    '*    created           Date : 1/21/2008
    '*    Name              : lofncInitial
    '*    argment           : None
    '*    Returns           : atypes Boolean
    '*    Function          : 初期表示
    '*    Description       :
    '*
    '********************************************************************************
    Private Function lofncInitial() As Boolean
        Dim atypes As Boolean
        Dim wkData As DAO.Recordset
        Dim wkRet As String
        Dim wkCode As String

        wkCode = ""
        atypes = False

        ' Index 0 fires Cbo_Type_SelectedIndexChanged, so the boxes take the open/locked state of
        ' the first type before any saved row is read.
        Cbo_Type.SelectedIndex = 0
        Txt_No_Pref.Text = ""
        Txt_No_Mark.Text = ""
        Txt_No.Text = ""
        Txt_No_Eda.Text = ""
        Txt_Name.Text = ""
        Cbo_Insurance.SelectedIndex = -1
        Cbo_Hospitalization.SelectedIndex = -1
        Txt_Treatment.Text = ""
        Lbl_TreatmentName.Text = ""
        Lbl_Tooltip1.Text = ""
        Lbl_Tooltip2.Text = ""
        Lbl_Tooltip3.Text = ""

        Txt_Name.BackColor = System.Drawing.SystemColors.Window
        Cmd_Reg.Enabled = True

        wkRet = ""
        wkRet = wkRet & "SELECT * FROM T_設定 " & vbCr

        ' A snapshot is enough because the row is only read here. Only its first record is used.
        wkData = gbSess.OpenRecordset(wkRet, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        With wkData

            If .EOF = False Then

                ' A Null type becomes code "0", which selects a type item whose code is "0" if one
                ' exists.
                If IsDBNull(wkData.Fields("type").Value) Then

                    wkCode = 0
                    Call lofncSelectComboList(Cbo_Type, wkCode)
                Else
                    Call lofncSelectComboList(Cbo_Type, CStr(.Fields("type").Value))
                End If

                ' When the type was Null this repeats the "0" lookup. Otherwise wkCode is still
                ' "", and lofncSelectComboList returns False without changing the selection.
                Call lofncSelectComboList(Cbo_Type, wkCode)

                ' The selection above has already run Cbo_Type_SelectedIndexChanged, which set box
                ' states and, for types 1, 3 and 4, wrote "46". The stored values assigned here
                ' overwrite that default, and Null fields become "".
                If .Fields("type").Value = 2 Then
                    Txt_No_Pref.Text = ""
                    Txt_No_Mark.Text = ""
                    Txt_No.Text = IIf(IsDBNull(.Fields("no").Value), "", .Fields("no").Value)
                    Txt_No_Eda.Text = IIf(IsDBNull(.Fields("eda").Value), "", .Fields("eda").Value)
                    Txt_Name.Text = IIf(IsDBNull(.Fields("name").Value), "", .Fields("name").Value)
                Else
                    If .Fields("type").Value = 1 Or .Fields("type").Value = 3 Or .Fields("type").Value = 4 Then
                        Txt_No_Pref.Text = IIf(IsDBNull(.Fields("kencd").Value), "", .Fields("kencd").Value)
                        Txt_No_Mark.Text = IIf(IsDBNull(.Fields("tencd").Value), "", .Fields("tencd").Value)
                        Txt_No.Text = IIf(IsDBNull(.Fields("no").Value), "", .Fields("no").Value)
                        Txt_No_Eda.Text = ""
                        Txt_Name.Text = IIf(IsDBNull(.Fields("name").Value), "", .Fields("name").Value)
                    End If

                End If

                If IsDBNull(wkData.Fields("treatment").Value) Then
                    Txt_Treatment.Text = ""
                Else
                    ' Setting the code runs Txt_Treatment_TextChanged, which rebuilds the list
                    ' from codes that start with the stored one.
                    Txt_Treatment.Text = .Fields("treatment").Value
                End If

                ' Resolves the label from the rebuilt list. Because loClick is False here, the
                ' first row's name is used when that row's code equals the stored code.
                Call Txt_Treatment_Leave(Txt_Treatment, New System.EventArgs())

                ' A Null insurance becomes code "0", handled the same way as a Null type.
                If IsDBNull(wkData.Fields("insurance").Value) Then

                    wkCode = 0
                    Call lofncSelectComboList(Cbo_Insurance, wkCode)
                Else
                    Call lofncSelectComboList(Cbo_Insurance, CStr(.Fields("insurance").Value))
                End If

                If IsDBNull(wkData.Fields("hospitalization").Value) Then

                    wkCode = 0
                    Call lofncSelectComboList(Cbo_Hospitalization, wkCode)
                Else
                    Call lofncSelectComboList(Cbo_Hospitalization, CStr(.Fields("hospitalization").Value))
                End If

            Else
                ' With no saved row, the form uses the same layout as type 1 in
                ' Cbo_Type_SelectedIndexChanged: prefecture, mark and number open, branch locked,
                ' prefecture "46".
                Txt_No_Pref.ReadOnly = False
                Txt_No_Pref.Enabled = True
                Txt_No_Pref.BackColor = System.Drawing.SystemColors.Window
                Txt_No_Mark.ReadOnly = False
                Txt_No_Mark.Enabled = True
                Txt_No_Mark.BackColor = System.Drawing.SystemColors.Window
                Txt_No.ReadOnly = False
                Txt_No.Enabled = True
                Txt_No.BackColor = System.Drawing.SystemColors.Window
                Txt_No_Eda.Text = ""
                Txt_No_Eda.ReadOnly = True
                Txt_No_Eda.Enabled = False
                Txt_No_Eda.BackColor = System.Drawing.SystemColors.Control
                Txt_No_Pref.Text = "46"
            End If

        End With

        wkData.Close()
        wkData = Nothing

        ' Reached on every path that does not raise, so this function never returns False.
        atypes = True

        lofncInitial = atypes

    End Function

    '********************************************************************************
    '*    created           Date : 2/19/2008
    '*    Name              : lofncSelectComboList
    '*    argment           : obCombo As System.Windows.Forms.ComboBox
    '*                        wkCode as String
    '*    Returns           : atypes Boolean
    '*    Function          : コンボリストに存在する場合、フォーカスを移動する
    '*    Description       : 
    '*
    '********************************************************************************
    Private Function lofncSelectComboList(ByRef obCombo As System.Windows.Forms.ComboBox, ByRef wkCode As String) As Boolean


        Dim atypes As Boolean
        Dim i, Index As Short

        atypes = False

        ' A blank code returns False and leaves the selection as it was.
        If Trim(wkCode) <> "" Then

            For i = 0 To obCombo.Items.Count - 1

                ' Each item is compared on the text before its colon, or on its whole text when it
                ' has none. Code "3" matches "3:..." but not "13:...", because the full prefix
                ' must be equal.
                Index = InStr(VB6.GetItemString(obCombo, i), ":")
                If Index > 0 Then
                    Index = Index - 1
                Else
                    Index = Len(VB6.GetItemString(obCombo, i))
                End If

                If wkCode = Microsoft.VisualBasic.Left(VB6.GetItemString(obCombo, i), Index) Then
                    ' The first matching item wins. Changing SelectedIndex fires the combo's own
                    ' SelectedIndexChanged, which for Cbo_Type resets the number boxes.
                    obCombo.SelectedIndex = i
                    atypes = True
                    Exit For
                End If

            Next

        End If

        ' False when no item matches; the previous selection then stays in place.
        lofncSelectComboList = atypes

    End Function

End Class
