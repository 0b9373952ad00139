' Looks up one recipient for the entry form and fills the form from the database session gbSess.
' lofncSearchData reads the code and recipient boxes, turns the era-based diagnosis and request
' months into first-of-month dates, and checks T_基本 joined to T_データ for rows in those months.
' Matching rows are copied into the work table WK_データ, whose largest 枝番 plus one becomes the next
' branch number in Txt_Eda. The function then fills name, birthday, insurance and rate from T_基本,
' or clears the form and applies T_設定 defaults when no base record exists. Hospitalization and
' treatment defaults from T_設定 are applied last, and focus moves according to the branch number
' and name.
Option Explicit On

Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports JalviTor.Common.DateMethod.DateMethod

Partial Class Frm_Entry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True once the form is filled, and False when a required box is blank or an error
    ''' occurs; the result is a boxed Boolean because the return type is Object.
    ''' </summary>
    Private Function lofncSearchData() As Object

        Dim intLoopCounter As Short
        Dim RECW As DAO.Recordset = Nothing, RECW2 As DAO.Recordset = Nothing

        Dim strWork As String = ""

        Dim strCode As String = ""
        Dim strRecipient As String = ""
        Dim strYymmdd1 As String = ""
        Dim strYymmdd2 As String = ""

        ' Next branch number; it stays 0 unless matching receipt rows were found.
        Dim intMakeCTLCount As Short

        On Error GoTo Err_Handler

        lofncSearchData = False

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        ' Both the code and the recipient are required; a blank one ends the search with the
        ' result still False and no query run.
        If Trim(Txt_City.Text) = "" Or Trim(Txt_Recipient.Text) = "" Then
            Exit Function
        End If

        Cmd_Link.Enabled = False

        strCode = Txt_City.Text
        strRecipient = Trim(Txt_Recipient.Text)
        ' The diagnosis month is built from the Txt_Diagonosis text, the year, 年, the month and 月,
        ' and 01日 is added so the conversion yields the first day of that month; for year 5 and
        ' month 4 the string ends in 5年4月01日.
        strYymmdd1 = Txt_Diagonosis.Text & Trim(Txt_Diagonosis_Y.Text) & "年" & Trim(Txt_Diagonosis_M.Text) & "月"
        strYymmdd1 = WarekiKanjiggyyMMddToDateTime(strYymmdd1 & "01日").ToString()
        ' The yyyy/mm/dd text is later placed between # signs as an Access date literal.
        strYymmdd1 = VB6.Format(strYymmdd1, "yyyy/mm/dd")

        ' Only 01日 is appended here, so Txt_Request must already hold the era, year and month in
        ' the same kanji form.
        strYymmdd2 = WarekiKanjiggyyMMddToDateTime(Txt_Request.Text & "01日").ToString()
        strYymmdd2 = VB6.Format(strYymmdd2, "yyyy/mm/dd")

        'レセプトチェック
        strWork = ""
        ' Although this is a left join, the WHERE conditions on T_データ's diagnosis and request drop
        ' base rows that have no data, so rows come back only when receipts exist for both months.
        strWork = strWork & "SELECT * FROM T_基本 LEFT JOIN T_データ ON " & vbCr
        strWork = strWork & "(T_基本.recipient = T_データ.recipient) AND " & vbCr
        strWork = strWork & "(T_基本.code = T_データ.code) " & vbCr
        strWork = strWork & " WHERE T_基本.code= '" & Replace(strCode, "'", "''") & "'" & vbCr
        strWork = strWork & "   AND T_基本.recipient = '" & Replace(strRecipient, "'", "''") & "'" & vbCr
        strWork = strWork & "   AND T_データ.diagnosis = #" & strYymmdd1 & "#" & vbCr
        strWork = strWork & "   AND T_データ.request = #" & strYymmdd2 & "#" & vbCr
        RECW2 = gbSess.OpenRecordset(strWork, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        If Not RECW2.EOF Then
            '枝番最大のチェック
            strWork = ""
            ' The work table is emptied first so that it ends up holding only this recipient's
            ' rows for the chosen months.
            strWork &= "delete * " & vbCr
            strWork &= " FROM WK_データ" & vbCr

            gbSess.Execute(strWork)

            strWork = ""
            strWork &= "SELECT * " & vbCr
            strWork &= " FROM WK_データ" & vbCr

            ' A dynaset is opened because AddNew and Update need an updatable recordset, while the
            ' snapshot used above is read-only.
            RECW = gbSess.OpenRecordset(strWork, DAO.RecordsetTypeEnum.dbOpenDynaset)

            'データセット
            Do Until RECW2.EOF
                RECW.AddNew()
                RECW.Fields("枝番").Value = RECW2.Fields("eda").Value
                RECW.Fields("氏名").Value = RECW2.Fields("Name").Value
                RECW.Fields("保険者番号").Value = RECW2.Fields("insurance_no").Value
                RECW.Fields("合計点数").Value = RECW2.Fields("total").Value
                RECW.Fields("自己負担支払額").Value = RECW2.Fields("payment").Value
                RECW.Update()

                RECW2.MoveNext()
            Loop
            RECW.Close()
            RECW = Nothing
            RECW2.Close()
            RECW2 = Nothing

            '枝番の最大値取得
            strWork = ""
            strWork = "select Max(枝番) AS 枝番の最大 FROM WK_データ"
            RECW2 = gbSess.OpenRecordset(strWork, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            If Not RECW2.EOF Then
                RECW2.MoveFirst()
                ' Max plus one gives the next free branch: with rows 1 and 2 in the work table the
                ' box shows 3.
                intMakeCTLCount = RECW2.Fields("枝番の最大").Value + 1
                Txt_Eda.Text = intMakeCTLCount
            End If
            RECW2.Close()
            RECW2 = Nothing
            ' WkDataAriChk runs only after the work table has been refilled.
            WkDataAriChk()
            Cmd_Del.Enabled = True
            Cmd_Link.Enabled = True
        End If


        If IsDBNull(intMakeCTLCount) = True Then
            intMakeCTLCount = 1
        Else
            ' When no receipt rows matched, the counter is still 0, so it becomes 1 and the first
            ' branch is numbered 1.
            If intMakeCTLCount = 0 Then
                intMakeCTLCount = 1
            End If
        End If

        Txt_Eda.Text = intMakeCTLCount

        ' The base record is looked up by code and recipient alone, without the months.
        strWork = ""
        strWork = strWork & "SELECT * " & vbCr
        strWork = strWork & "  FROM T_基本 " & vbCr
        strWork = strWork & " WHERE code      = '" & Replace(strCode, "'", "''") & "'" & vbCr
        strWork = strWork & "   AND recipient = '" & Replace(strRecipient, "'", "''") & "'" & vbCr
        RECW = gbSess.OpenRecordset(strWork, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        With RECW
            If Not .EOF Then
                Txt_Name.Text = IIf(IsDBNull(.Fields("name").Value), "", .Fields("name").Value)

                Dim nengoNengets As String
                Dim nengou As String
                If Not IsDBNull(.Fields("birthday").Value) Or .Fields("birthday").Value.ToString() <> "" Then
                    nengoNengets = DateTimeToWarekiNumberString(CDate(Trim(.Fields("birthday").Value)), WarekiNumberStringType.Typegge_mm_dd)
                    Debug.Print("nengoNengets:" & nengoNengets)
                    ' The first digit of the converted birthday picks the era item in Cbo_BD, from
                    ' 5 at index 0 down to 2 at index 3; any other digit clears the selection.
                    nengou = nengoNengets.Substring(0, 1)
                    Select Case nengou
                        Case "5"
                            '※令和
                            Cbo_BD.SelectedIndex = 0
                        Case "4"
                            '※平成
                            Cbo_BD.SelectedIndex = 1
                        Case "3"
                            '※昭和
                            Cbo_BD.SelectedIndex = 2
                        Case "2"
                            '※大正
                            Cbo_BD.SelectedIndex = 3
                        Case Else
                            Cbo_BD.SelectedIndex = -1
                    End Select
                    ' The remaining characters are read as a two-digit year, month and day, so a
                    ' result such as 4310415 gives era 4, year 31, month 04 and day 15.
                    Txt_BD_Y.Text = nengoNengets.Substring(1, 2)
                    Txt_BD_M.Text = nengoNengets.Substring(3, 2)
                    Txt_BD_D.Text = nengoNengets.Substring(5, 2)
                Else
                    Txt_BD_Y.Text = ""
                    Txt_BD_M.Text = ""
                    Txt_BD_D.Text = ""
                End If

                strWork = Trim(IIf(IsDBNull(.Fields("n_insurance").Value), "", .Fields("n_insurance").Value))
                For intLoopCounter = 0 To Cbo_Insurance.Items.Count - 1
                    ' A Null or blank value selects nothing new. CDbl raises an error on a
                    ' non-numeric value, which jumps to Err_Handler. If no item data matches, the
                    ' previous selection stays.
                    If strWork <> "" AndAlso CDbl(strWork) = VB6.GetItemData(Cbo_Insurance, intLoopCounter) Then
                        Cbo_Insurance.SelectedIndex = intLoopCounter
                        Exit For
                    End If
                Next
                Txt_InsuranceNo.Text = IIf(IsDBNull(.Fields("n_insurance_no").Value), "", .Fields("n_insurance_no").Value)

                Txt_Rate.Text = IIf(IsDBNull(.Fields("n_ratio").Value), "", .Fields("n_ratio").Value)
                If Txt_Rate.Text <> "" Then
                    ' The rate name is the part of the first Lst_Rate item after its first colon,
                    ' so an item 2:XYZ gives XYZ; with no colon InStr returns 0 and the whole item
                    ' is used.
                    Lbl_RateName.Text = Mid(VB6.GetItemString(Lst_Rate, 0), InStr(VB6.GetItemString(Lst_Rate, 0), ":") + 1)
                End If
                ' A rate whose name did not resolve is cleared so that a rate is not left without
                ' its name.
                If Lbl_RateName.Text = "" Then
                    Txt_Rate.Text = ""
                End If

                Txt_PublicPay1.Text = IIf(IsDBNull(.Fields("PublicPay1").Value), "", .Fields("PublicPay1").Value)
                Txt_PublicPay2.Text = IIf(IsDBNull(.Fields("PublicPay2").Value), "", .Fields("PublicPay2").Value)

            Else
                Txt_Name.Text = ""
                ' With no base record the form is reset; the birthday era is set through the text
                ' of item 1 rather than by index.
                Cbo_BD.Text = VB6.GetItemString(Cbo_BD, 1)
                Txt_BD_Y.Text = ""
                Txt_BD_M.Text = ""
                Txt_BD_D.Text = ""
                Cbo_Insurance.SelectedIndex = -1
                Txt_InsuranceNo.Text = ""
                Cbo_Hospitalization.SelectedIndex = -1
                Txt_Rate.Text = ""
                Lbl_RateName.Text = ""

                Txt_PublicPay1.Text = ""
                Txt_PublicPay2.Text = ""

                Txt_Total.Text = ""
                Txt_Payment.Text = ""
                Txt_Treatment.Text = ""
                Lbl_TreatmentName.Text = ""

                'T_設定
                RECW2 = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenSnapshot)
                With RECW2
                    If Not .EOF Then
                        ' A stored default insurance is matched against each item's data; a blank
                        ' default selects the first item, and a non-numeric one raises an error
                        ' that Err_Handler handles.
                        strWork = Trim(IIf(IsDBNull(.Fields("insurance").Value), "", .Fields("insurance").Value))
                        If strWork <> "" Then
                            For intLoopCounter = 0 To Cbo_Insurance.Items.Count - 1
                                If CDbl(strWork) = VB6.GetItemData(Cbo_Insurance, intLoopCounter) Then
                                    Cbo_Insurance.SelectedIndex = intLoopCounter
                                    Exit For
                                End If
                            Next
                        Else
                            Cbo_Insurance.SelectedIndex = 0
                        End If
                    End If
                End With
                RECW2.Close()
                RECW2 = Nothing
            End If
        End With
        RECW.Close()
        RECW = Nothing

        '記号番号はクリアしない。
        Txt_Total.Text = ""
        ' Total and payment are cleared on both paths, while the insurance number keeps whatever
        ' was loaded.
        Txt_Payment.Text = ""

        RECW2 = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        With RECW2
            If Not .EOF Then
                ' The hospitalization default uses the same matching as the insurance default, and
                ' a blank value selects item 0.
                strWork = Trim(IIf(IsDBNull(.Fields("hospitalization").Value), "", .Fields("hospitalization").Value))
                If strWork <> "" Then
                    For intLoopCounter = 0 To Cbo_Hospitalization.Items.Count - 1
                        If CDbl(strWork) = VB6.GetItemData(Cbo_Hospitalization, intLoopCounter) Then
                            Cbo_Hospitalization.SelectedIndex = intLoopCounter
                            Exit For
                        End If
                    Next
                Else
                    Cbo_Hospitalization.SelectedIndex = 0
                End If

                Txt_Treatment.Text = IIf(IsDBNull(.Fields("treatment").Value), "", .Fields("treatment").Value)
                ' The Leave handler is called directly so that the treatment text loaded here is
                ' processed as if the user had left the box.
                Txt_Treatment_Leave(Txt_Treatment, New System.EventArgs())

            End If
        End With
        RECW2.Close()
        RECW2 = Nothing

        Cmd_Del.Enabled = False

        ' A branch number above 1 means earlier receipts exist, so focus goes to Cmd_Link;
        ' otherwise it goes to the total for a known recipient or to the name for a new one.
        If intMakeCTLCount > 1 Then
            Cmd_Link.Focus()
        Else
            If Txt_Name.Text <> "" Then
                Txt_Total.Focus()
            Else
                Txt_Name.Focus()
            End If
        End If

        System.Windows.Forms.Cursor.Current = Cursors.Default
        ' DoEvents lets the form repaint with the normal cursor before the caller continues.
        System.Windows.Forms.Application.DoEvents()

        lofncSearchData = True
        Exit Function

' Any error closes the open recordsets, shows its number and description and returns False.
Err_Handler:
        If RECW IsNot Nothing Then RECW.Close()
        If RECW2 IsNot Nothing Then RECW2.Close()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        ' Str puts a leading space before a non-negative error number.
        MsgBox("予期せぬエラーです。" & vbNewLine & _
               "エラーコード：" & Str(Err.Number) & vbNewLine & _
               Err.Description, MsgBoxStyle.Exclamation, "エラー")
        Exit Function

    End Function


End Class
