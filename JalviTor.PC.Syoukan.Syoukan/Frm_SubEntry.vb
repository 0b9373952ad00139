' Lists the branch rows held in WK_データ on up to ten rows of text boxes, and lets the user either
' start a new branch or open an existing one on the main entry form. On load the rows are filled,
' and the caption of the totals column is picked from T_設定. Adding a branch numbers it one past
' the highest branch in WK_データ, then copies the recipient's base data from T_基本 and the defaults
' from T_設定 into Frm_Entry. Double-clicking a row copies the base data and the stored T_データ record
' for that branch, and puts Frm_Entry into edit mode. Both paths use the city code and recipient
' that Frm_Entry already holds, then close this form, restore Frm_Entry's window state and focus
' its total box.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports JalviTor.Common.DateMethod.DateMethod

Partial Friend Class Frm_SubEntry
	Inherits System.Windows.Forms.Form


    '************************************************************************************************
    '　機能：閉じるボタン
    '　引数：なし     
    '　備考：
    '************************************************************************************************
    Private Sub Cmd_modoru_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_modoru.Click
        ' Closing first and then restoring Frm_Entry leaves every field on the entry form as it
        ' was; only its window state changes.
        Close()
        Frm_Entry.WindowState = System.Windows.Forms.FormWindowState.Normal
    End Sub

    '************************************************************************************************
    '　機能：入力枠クリア
    '　引数：なし     
    '　備考：
    '************************************************************************************************
    Private Sub Cmd_tuika_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_tuika.Click

        Dim no As Integer
        Dim wkCode, wkBirthday As Object
        Dim wkClick As Boolean
        Dim rsSetting As Object
        Dim rsKihon As DAO.Recordset

        Dim mainrs As DAO.Recordset

        Dim sql As String = ""

        ' Max returns a single row, and the new branch number is derived from it below, so WK_データ
        ' must already hold at least one branch for an add to go ahead.
        sql &= "select Max(WK_データ.枝番) AS 枝番の最大" & vbCr
        sql &= "  FROM WK_データ" & vbCr

        mainrs = gbSess.OpenRecordset(sql, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        ' Both values go straight into the WHERE clauses below, with single quotes doubled so that
        ' a value containing an apostrophe stays inside one literal.
        Dim citycode As String
        citycode = Frm_Entry.Txt_City.Text
        Dim recipient As String
        recipient = Trim(Frm_Entry.Txt_Recipient.Text)

        ' With WK_データ empty, Max gives one row holding Null.
        If Not mainrs.EOF AndAlso Not IsDBNull(mainrs.Fields("枝番の最大").Value) Then
            mainrs.MoveFirst()
            Dim edano As String
            ' Example: if the highest branch is 3, the entry form is given branch 4.
            edano = (mainrs.Fields("枝番の最大").Value + 1)
            Frm_Entry.Txt_Eda.Text = edano

        Else
            ' With no existing branch the handler stops here, so this form stays open and
            ' Frm_Entry is left unchanged.
            mainrs.Close() : Exit Sub   'ADD 2012.2
        End If
        mainrs.Close()

        sql = ""
        sql &= "SELECT * " & vbCr
        sql &= "  FROM T_基本 " & vbCr
        sql &= " WHERE code      = '" & Replace(citycode, "'", "''") & "'" & vbCr
        sql &= "   AND recipient = '" & Replace(recipient, "'", "''") & "'" & vbCr

        ' Only the first matching recipient row is used. With no match, the name, birthday,
        ' insurance, number and rate on Frm_Entry keep whatever they held before.
        rsKihon = gbSess.OpenRecordset(sql, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        With rsKihon

            If Not .EOF Then
                Frm_Entry.Txt_Name.Text = IIf(IsDBNull(.Fields("name").Value), "", .Fields("name").Value)
                '生年月日
                If Not IsDBNull(.Fields("birthday").Value) Or .Fields("birthday").Value.ToString <> "" Then
                    ' The Wareki number string is read by position: the first character is the era
                    ' digit, then two digits each for year, month and day. Example: "3580412"
                    ' selects Cbo_BD index 2 and fills 58, 04 and 12.
                    wkBirthday = DateTimeToWarekiNumberString(CDate(Trim(.Fields("birthday").Value)), WarekiNumberStringType.LongStyle)
                    ' Era digits 5, 4, 3 and 2 map to combo indices 0 to 3 in that order. Any
                    ' other digit clears the era selection, but the year, month and day boxes are
                    ' still filled.
                    Select Case wkBirthday.Substring(0, 1)
                        Case "5"
                            Frm_Entry.Cbo_BD.SelectedIndex = 0
                        Case "4"
                            Frm_Entry.Cbo_BD.SelectedIndex = 1
                        Case "3"
                            Frm_Entry.Cbo_BD.SelectedIndex = 2
                        Case "2"
                            Frm_Entry.Cbo_BD.SelectedIndex = 3
                        Case Else
                            Frm_Entry.Cbo_BD.SelectedIndex = -1
                    End Select

                    Frm_Entry.Txt_BD_Y.Text = wkBirthday.Substring(1, 2)
                    Frm_Entry.Txt_BD_M.Text = wkBirthday.Substring(3, 2)
                    Frm_Entry.Txt_BD_D.Text = wkBirthday.Substring(5, 2)
                Else
                    ' A Null birthday blanks the three date boxes but leaves Cbo_BD as it was.
                    Frm_Entry.Txt_BD_Y.Text = ""
                    Frm_Entry.Txt_BD_M.Text = ""
                    Frm_Entry.Txt_BD_D.Text = ""
                End If

                wkCode = Trim(IIf(IsDBNull(.Fields("n_insurance").Value), "", .Fields("n_insurance").Value))


                ' Only the first item whose ItemData matches is selected. If nothing matches, or
                ' the value is Null or blank, the combo keeps its previous selection.
                For no = 0 To Frm_Entry.Cbo_Insurance.Items.Count - 1
                    If wkCode <> "" AndAlso VB6.GetItemData(Frm_Entry.Cbo_Insurance, no) = wkCode Then
                        Frm_Entry.Cbo_Insurance.SelectedIndex = no
                        Exit For
                    End If
                Next no


                Frm_Entry.Txt_InsuranceNo.Text = IIf(IsDBNull(.Fields("n_insurance_no").Value), "", .Fields("n_insurance_no").Value)
                Frm_Entry.Txt_Rate.Text = IIf(IsDBNull(.Fields("n_ratio").Value), "", .Fields("n_ratio").Value)
                ' The label takes the text after the first colon of Lst_Rate's first item, so
                ' "A:B" gives "B". With no colon, InStr returns 0 and the whole item is used.
                If Frm_Entry.Txt_Rate.Text <> "" Then Frm_Entry.Lbl_RateName.Text = Mid(VB6.GetItemString(Frm_Entry.Lst_Rate, 0), InStr(VB6.GetItemString(Frm_Entry.Lst_Rate, 0), ":") + 1)

            End If
        End With
        rsKihon.Close()

        ' The amounts are blanked because a new branch starts with no totals.
        Frm_Entry.Txt_Total.Text = ""
        Frm_Entry.Txt_Payment.Text = ""

        ' Defaults from T_設定 are applied after the recipient's data. A non-blank insurance setting
        ' therefore replaces the insurance chosen from T_基本, and a blank one resets the combo.
        rsSetting = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenSnapshot)

        With rsSetting
            If .eof = False Then

                wkCode = Trim(IIf(IsDBNull(.Fields("insurance").Value), "", .Fields("insurance").Value))
                If wkCode <> "" Then
                    For no = 0 To Frm_Entry.Cbo_Insurance.Items.Count - 1
                        If VB6.GetItemData(Frm_Entry.Cbo_Insurance, no) = wkCode Then
                            Frm_Entry.Cbo_Insurance.SelectedIndex = no
                            Exit For
                        End If
                    Next no
                Else
                    ' A blank setting selects the first item. A code with no matching ItemData
                    ' instead leaves the current selection unchanged.
                    Frm_Entry.Cbo_Insurance.SelectedIndex = 0
                End If

                wkCode = Trim(IIf(IsDBNull(.Fields("hospitalization").Value), "", .Fields("hospitalization").Value))
                If wkCode <> "" Then
                    For no = 0 To Frm_Entry.Cbo_Hospitalization.Items.Count - 1
                        If VB6.GetItemData(Frm_Entry.Cbo_Hospitalization, no) = wkCode Then
                            Frm_Entry.Cbo_Hospitalization.SelectedIndex = no
                            Exit For
                        End If
                    Next no
                Else
                    Frm_Entry.Cbo_Hospitalization.SelectedIndex = 0
                End If

                Frm_Entry.Txt_Treatment.Text = IIf(IsDBNull(.Fields("treatment").Value), "", .Fields("treatment").Value)
                Frm_Entry.Lst_Treatment.Visible = False

                ' wkClick is never assigned in this handler, so it is always False. Whenever a
                ' treatment code is present, the label is taken from the text after the colon of
                ' the first Lst_Treatment item.
                If Frm_Entry.Txt_Treatment.Text <> "" Then
                    If wkClick = False Then Frm_Entry.Lbl_TreatmentName.Text = Mid(VB6.GetItemString(Frm_Entry.Lst_Treatment, 0), InStr(VB6.GetItemString(Frm_Entry.Lst_Treatment, 0), ":") + 1)
                End If

                ' A code whose label ends up empty is dropped, which keeps code and label paired.
                ' When the code itself is empty, the label keeps its earlier text.
                If Frm_Entry.Lbl_TreatmentName.Text = "" Then
                    Frm_Entry.Txt_Treatment.Text = ""
                End If

            End If
        End With

        rsSetting.Close()
        rsSetting = Nothing

        ' The form closes before Frm_Entry is restored and focused, so input resumes at the total
        ' box of the new branch.
        Close()

        Frm_Entry.WindowState = System.Windows.Forms.FormWindowState.Normal

        Frm_Entry.Txt_Total.Focus()

    End Sub

    Private Sub Frm_SubEntry_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim rs As DAO.Recordset
        Dim sql As String
        ' All ten rows are reset to empty and hidden first, so only rows backed by a WK_データ record
        ' become visible below. This relies on the control arrays having indices 0 to 9.
        For i As Integer = 0 To 9

            Txt_edaban(i).Text = ""
            Txt_simei(i).Text = ""
            Txt_hoken(i).Text = ""
            Txt_goukei(i).Text = ""
            Txt_jiko(i).Text = ""

            Txt_edaban(i).Visible = False
            Txt_simei(i).Visible = False
            Txt_hoken(i).Visible = False
            Txt_goukei(i).Visible = False
            Txt_jiko(i).Visible = False

            Cmd_tuika.Visible = True

        Next

        sql = ""
        sql &= "SELECT * " & vbCr
        sql &= "  FROM WK_データ" & vbCr
        sql &= " order by 枝番" & vbCr

        ' Rows are shown in branch order, one record per row.
        rs = gbSess.OpenRecordset(sql, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        If rs.EOF = False Then
            rs.MoveFirst()
            Dim i2 As Integer = 0
            While Not rs.EOF

                Txt_edaban(i2).Visible = True
                Txt_simei(i2).Visible = True
                Txt_hoken(i2).Visible = True
                Txt_goukei(i2).Visible = True
                Txt_jiko(i2).Visible = True

                Txt_edaban(i2).Text = rs.Fields("枝番").Value
                Txt_simei(i2).Text = rs.Fields("氏名").Value
                Txt_hoken(i2).Text = rs.Fields("保険者番号").Value
                ' Amounts are shown with thousands separators, e.g. 1234567 as 1,234,567.
                Txt_goukei(i2).Text = VB6.Format(rs.Fields("合計点数").Value, "###,###,###")
                Txt_jiko(i2).Text = VB6.Format(rs.Fields("自己負担支払額").Value, "###,###,###")

                rs.MoveNext()
                i2 += 1

                ' An eleventh record cannot be shown, so the user is warned and loading stops,
                ' leaving Label4 at its designer text and the add button visible. With exactly ten
                ' records the add button is hidden, since no row is free for another branch.
                If i2 = 10 And Not rs.EOF Then
                    MsgBox("枝番が１０を超えています。")
                    rs.Close()
                    Exit Sub
                ElseIf i2 = 10 Then
                    Cmd_tuika.Visible = False
                End If
            End While
        End If
        rs.Close()

        Dim rsSetting As DAO.Recordset = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        With rsSetting
            ' The caption follows the first T_設定 row. Type 1 reads 請求金額 only when tencd is "6" and
            ' 合計点数 otherwise; types 2 to 4 always read 請求金額; any other type leaves the caption
            ' unchanged.
            Select Case .Fields("type").Value
                Case 1
                    If .Fields("tencd").Value.Equals("6") Then
                        Label4.Text = "請求金額"
                    Else
                        Label4.Text = "合計点数"
                    End If
                Case 2, 3, 4
                    Label4.Text = "請求金額"
            End Select
        End With
        rsSetting.Close()

    End Sub
    Private Sub Txt_edaban_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_edaban.DoubleClick
        ' GetIndex maps the clicked text box back to its position in the control array, which is
        ' the same position used for that row's other boxes.
        Dim Index As Short = Txt_edaban.GetIndex(eventSender)

        ' Rows without a branch number are ignored, and nothing on Frm_Entry changes.
        If Txt_edaban(Index).Text = 0 Then
            Exit Sub
        ElseIf Txt_edaban(Index).Text = "" Then
            Exit Sub
        ElseIf IsDBNull(Txt_edaban(Index).Text) Then
            Exit Sub
        End If

        Dim wkCode, i, wkBirthday As Object
        Dim wkClick As Boolean
        Dim rsKihon As Object
        Dim rsData As DAO.Recordset

        Dim select_sql As String

        Dim citycode As String
        citycode = Frm_Entry.Txt_City.Text
        Dim recipient As String
        recipient = Trim(Frm_Entry.Txt_Recipient.Text)

        Dim diagnosis As String
        ' The diagnosis month is rebuilt as the first day of that month from Frm_Entry's era, year
        ' and month boxes. It is converted from kanji Wareki to a DateTime and formatted
        ' yyyy/mm/dd for the Access date literal below.
        diagnosis = Frm_Entry.Txt_Diagonosis.Text & Frm_Entry.Txt_Diagonosis_Y.Text & "年" & Frm_Entry.Txt_Diagonosis_M.Text & "月01日"
        diagnosis = WarekiKanjiggyyMMddToDateTime(diagnosis).ToString()
        diagnosis = VB6.Format(diagnosis, "yyyy/mm/dd")

        Dim request As String
        ' Only the day part 01日 is appended, so the request text must end at the month. It then
        ' goes through the same conversion as the diagnosis date.
        request = WarekiKanjiggyyMMddToDateTime(Frm_Entry.Txt_Request.Text & "01日").ToString()
        request = VB6.Format(request, "yyyy/mm/dd")
        Dim eda As String = Txt_edaban(Index).Text

        Frm_Entry.Txt_Eda.Text = Txt_edaban(Index).Text

        select_sql = ""
        select_sql &= "SELECT * " & vbCr
        select_sql &= "  FROM T_基本 " & vbCr
        select_sql &= " WHERE code      = '" & Replace(citycode, "'", "''") & "'" & vbCr
        select_sql &= "   AND recipient = '" & Replace(recipient, "'", "''") & "'" & vbCr


        rsKihon = gbSess.OpenRecordset(select_sql, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        ' Only name and birthday are taken from T_基本 here; insurance, rate and treatment come from
        ' T_データ instead.
        With rsKihon

            If .eof = False Then
                Frm_Entry.Txt_Eda.Text = eda
                Frm_Entry.Txt_Name.Text = IIf(IsDBNull(.Fields("name").Value), "", .Fields("name").Value)
                '生年月日
                If Not IsDBNull(.Fields("birthday").Value) Or .Fields("birthday").Value.ToString <> "" Then
                    wkBirthday = DateTimeToWarekiNumberString(CDate(Trim(.Fields("birthday").Value)), WarekiNumberStringType.LongStyle)
                    Select Case wkBirthday.Substring(0, 1)
                        Case "5"
                            Frm_Entry.Cbo_BD.SelectedIndex = 0
                        Case "4"
                            Frm_Entry.Cbo_BD.SelectedIndex = 1
                        Case "3"
                            Frm_Entry.Cbo_BD.SelectedIndex = 2
                        Case "2"
                            Frm_Entry.Cbo_BD.SelectedIndex = 3
                        Case Else
                            Frm_Entry.Cbo_BD.SelectedIndex = -1
                    End Select

                    Frm_Entry.Txt_BD_Y.Text = wkBirthday.Substring(1, 2)
                    Frm_Entry.Txt_BD_M.Text = wkBirthday.Substring(3, 2)
                    Frm_Entry.Txt_BD_D.Text = wkBirthday.Substring(5, 2)
                Else
                    Frm_Entry.Txt_BD_Y.Text = ""
                    Frm_Entry.Txt_BD_M.Text = ""
                    Frm_Entry.Txt_BD_D.Text = ""
                End If


            End If
        End With
        rsKihon.Close()

        select_sql = ""
        select_sql &= "SELECT * " & vbCr
        select_sql &= "  FROM T_データ" & vbCr
        select_sql &= " WHERE code      = '" & Replace(citycode, "'", "''") & "'" & vbCr
        select_sql &= "   AND recipient = '" & Replace(recipient, "'", "''") & "'" & vbCr
        select_sql &= "   AND diagnosis = #" & diagnosis & "#" & vbCr
        select_sql &= "   AND request = #" & request & "#" & vbCr
        ' The branch number is inserted unquoted, so eda is compared as a number.
        select_sql &= "   AND eda = " & eda & vbCr

        rsData = gbSess.OpenRecordset(select_sql, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        With rsData

            ' If no stored record matches, the amounts are cleared instead of keeping the previous
            ' branch's values, and the other fields keep the recipient's.
            If Not .EOF Then
                Frm_Entry.Txt_Total.Text = VB6.Format(.Fields("total").Value, "#,###,###,###")
                Frm_Entry.Txt_Payment.Text = VB6.Format(.Fields("payment").Value, "#,###,###,###")
            Else
                Frm_Entry.Txt_Total.Text = ""
                Frm_Entry.Txt_Payment.Text = ""
            End If

            ' The other fields are loaded only from a stored record.
            If Not .EOF Then
                ' A code not found among the combo's ItemData leaves its current selection in
                ' place.
                wkCode = Trim(.Fields("insurance").Value)
                For i = 0 To Frm_Entry.Cbo_Insurance.Items.Count - 1
                    If VB6.GetItemData(Frm_Entry.Cbo_Insurance, i) = wkCode Then
                        Frm_Entry.Cbo_Insurance.SelectedIndex = i
                        Exit For
                    End If
                Next i

                Frm_Entry.Txt_InsuranceNo.Text = IIf(IsDBNull(.Fields("insurance_no").Value), "", .Fields("insurance_no").Value)

                wkCode = Trim(.Fields("hospitalization").Value)
                For i = 0 To Frm_Entry.Cbo_Hospitalization.Items.Count - 1
                    If VB6.GetItemData(Frm_Entry.Cbo_Hospitalization, i) = wkCode Then
                        Frm_Entry.Cbo_Hospitalization.SelectedIndex = i
                        Exit For
                    End If
                Next i

                Frm_Entry.Txt_Rate.Text = IIf(IsDBNull(.Fields("ratio").Value), "", .Fields("ratio").Value)
                If Frm_Entry.Txt_Rate.Text <> "" Then Frm_Entry.Lbl_RateName.Text = Mid(VB6.GetItemString(Frm_Entry.Lst_Rate, 0), InStr(VB6.GetItemString(Frm_Entry.Lst_Rate, 0), ":") + 1)
                ' A rate whose label ends up empty is cleared, so code and label stay paired as on
                ' the add path.
                If Frm_Entry.Lbl_RateName.Text = "" Then
                    Frm_Entry.Txt_Rate.Text = ""
                End If

                Frm_Entry.Txt_Treatment.Text = IIf(IsDBNull(.Fields("treatment").Value), "", .Fields("treatment").Value)
                Frm_Entry.Lst_Treatment.Visible = False
                If Frm_Entry.Txt_Treatment.Text <> "" Then
                    ' As on the add path, wkClick is never set and is always False.
                    If wkClick = False Then Frm_Entry.Lbl_TreatmentName.Text = Mid(VB6.GetItemString(Frm_Entry.Lst_Treatment, 0), InStr(VB6.GetItemString(Frm_Entry.Lst_Treatment, 0), ":") + 1)
                End If
                If Frm_Entry.Lbl_TreatmentName.Text = "" Then
                    Frm_Entry.Txt_Treatment.Text = ""
                End If
            End If

        End With

        rsData.Close()
        rsData = Nothing

        ' Marking the mode as 修正 in blue and enabling delete shows on Frm_Entry that it now holds
        ' an existing branch rather than a new one.
        Frm_Entry.Lbl_EditMode.Text = "修正"
        Frm_Entry.Lbl_EditMode.ForeColor = System.Drawing.Color.Blue

        Frm_Entry.Cmd_Del.Enabled = True

        Me.Close()

        Frm_Entry.WindowState = System.Windows.Forms.FormWindowState.Normal
        Frm_Entry.Txt_Total.Focus()

    End Sub

    Private Sub Frame1_Paint(sender As Object, e As PaintEventArgs) Handles Frame1.Paint

    End Sub
End Class
