Imports System.Reflection
Imports JalviTor.PC.Syoukan.Syoukan
Imports Xunit

''' <summary>Claim entry (Frm_Entry) and its branch list (Frm_SubEntry, 参照) on the severe-disability scheme, billing month 令和6年8月.</summary>
Public Class EntryTests
    ''' <summary>
    ''' Registers an institution so that the entry screen has an office. Person and the branches
    ''' share code '6' and recipient 123456782, with diagnosis month July and request month August.
    ''' The branches are eda 1 and 2; Branch1 has treatment 10 and Branch2 has none.
    ''' </summary>
    Const Setting = "UPDATE T_設定 SET kencd='46', tencd='1', no='1234567', name='テスト医院', insurance=1, hospitalization=1"
    Const Person = "INSERT INTO T_基本 VALUES ('6','123456782','山田　花子','1998-05-20 00:00:00',1,'06130017',3,'12','')"
    ''' <summary>
    ''' Payment is total × ratio exactly (1000 × 3 = 3000, and 2000 × 3 = 6000 for Branch2), so
    ''' these rows pass the payment check.
    ''' </summary>
    Const Branch1 = "INSERT INTO T_データ VALUES ('6','123456782','2024-07-01 00:00:00',1,1000,3000,'2024-08-01 00:00:00',1,'06130017',1,3,10,'12',NULL)"
    Const Branch2 = "INSERT INTO T_データ VALUES ('6','123456782','2024-07-01 00:00:00',2,2000,6000,'2024-08-01 00:00:00',1,'06130017',1,3,NULL,'12',NULL)"
    ''' <summary>
    ''' The columns of T_データ, in the order Row quotes them.
    ''' </summary>
    Const Cols = "code,recipient,diagnosis,eda,total,payment,request,insurance,insurance_no,hospitalization,ratio,treatment,PublicPay1,PublicPay2"

    ' Types into a control as a person does: focus, text, then Tab unless the text moved focus on.
    Private Shared Sub Key(f As Form, c As Control, text As String)
        ' Focusing first makes the Tab step leave this very control. Whatever the form does on
        ' leaving it therefore happens now, not during a later Key.
        c.Focus()
        c.Text = text
        If f.ActiveControl Is c Then f.SelectNextControl(c, True, True, True, True)
    End Sub

    ' A new menu's entry screen (the default instance, which Frm_SubEntry fills) with a city clicked in the list (item 0 is 6), the recipient and 令和6年7月 keyed.
    Private Shared Function OpenEntry(recipient As String, Optional city As Integer = 0) As Frm_Entry
        With JalviTor.PC.Syoukan.Syoukan.My.MyProject.Forms
            ' Setting a My.Forms default instance to Nothing disposes the old one, and the next
            ' read creates a new form. Each call therefore starts clean, yet it is still the
            ' instance that Frm_SubEntry fills.
            .Frm_Entry = Nothing
            OpenEntry = .Frm_Entry
        End With
        Dim f = OpenEntry
        f.Show()
        ' The city is picked first, then the recipient. After that the diagnosis year and month 06
        ' and 07 are keyed.
        Pick(f.Txt_City, f.Lst_City, city)
        Key(f, f.Txt_Recipient, recipient)
        Key(f, f.Txt_Diagonosis_Y, "06")
        Key(f, f.Txt_Diagonosis_M, "07")
        Return f
    End Function

    Private Shared Sub KeyClaim(f As Frm_Entry, total As String, payment As String)
        ' The seven controls and values pair by index: birth year, month and day, insurance
        ' number, ratio 3, total and payment. With ratio 3, a total of 1000 matches a payment of
        ' 3000.
        Dim c As Control() = {f.Txt_BD_Y, f.Txt_BD_M, f.Txt_BD_D, f.Txt_InsuranceNo, f.Txt_Rate, f.Txt_Total, f.Txt_Payment}
        Dim v = {"10", "05", "20", "06130017", "3", total, payment}
        For i = 0 To 6 : Key(f, c(i), v(i)) : Next
    End Sub

    ' 参照: acts on the branch list once it is shown and no message box of its Load is open (from the timer, inside its modal loop).
    Private Shared Sub Refer(f As Frm_Entry, act As Action(Of Frm_SubEntry))
        ' Cmd_Link shows the branch list modally, so PerformClick returns only after the list has
        ' closed. The timer is stopped before act runs so that act runs once, and it is disposed
        ' only after the list has gone.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim s = Application.OpenForms.OfType(Of Frm_SubEntry).FirstOrDefault()
                               If s Is Nothing OrElse Not s.Visible OrElse Application.OpenForms.Cast(Of Form).Any(Function(m) m.GetType().Name = "MessageBoxForm") Then Return
                               t.Stop()
                               act(s)
                           End Sub
        t.Start()
        f.Cmd_Link.PerformClick()
        t.Dispose()
    End Sub

    Private Shared Sub DoubleClick(c As Control)
        ' OnDoubleClick is protected, so reflection raises the DoubleClick event as a real double
        ' click would.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ' Every column of the only row, quoted as SQLite holds it (numbers bare).
    Private Shared Function Row(table As String, cols As String, Optional where As String = "") As String
        ' Builds SELECT quote(a)||'|'||quote(b)… so the result is one string. For example,
        ' "total,payment" with " WHERE eda=1" gives "1000|3050". A where clause needs its leading
        ' space.
        Return Scalar("SELECT " & String.Join("||'|'||", cols.Split(","c).Select(Function(c) "quote(" & c & ")")) & " AS r FROM " & table & where, "r")
    End Function

    ' City 50, a later list item, clicked; 診療科 typed after that click, a part of a code left (cleared), then clicked (12), then typed over the click.
    <Fact>
    Public Sub RegisterStoresRecipientAndClaim()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Setting)
        Dim f As Frm_Entry = Nothing
        ' "Yes" confirms the registration and "OK" closes the completion box. seen returns the
        ' texts of both.
        Dim seen = Answering(Sub()
                                 f = OpenEntry("123456787", 1)
                                 ' An unknown recipient starts at branch 1. The clicked city shows
                                 ' its code and name, and the name box keeps the plain window
                                 ' color.
                                 Assert.Equal({"1", "令和06年08月", "50", "屋久島町", Drawing.SystemColors.Window.ToArgb().ToString()}, {f.Txt_Eda.Text, f.Txt_Request.Text, f.Txt_City.Text, f.Lbl_CityName.Text, f.Txt_Name.BackColor.ToArgb().ToString()})
                                 Key(f, f.Txt_Name, "山田　花子")
                                 KeyClaim(f, "1000", "3000")
                                 Key(f, f.Txt_Treatment, "11")
                                 Assert.Equal("小児科", f.Lbl_TreatmentName.Text)
                                 Key(f, f.Txt_Treatment, "1")
                                 Assert.Equal({"", ""}, {f.Txt_Treatment.Text, f.Lbl_TreatmentName.Text})
                                 Pick(f.Txt_Treatment, f.Lst_Treatment, 2)
                                 Assert.Equal({"12", "外科"}, {f.Txt_Treatment.Text, f.Lbl_TreatmentName.Text})
                                 ' A code typed after a click replaces the clicked one. The row
                                 ' stored below has treatment 10, not 12.
                                 Key(f, f.Txt_Treatment, "10")
                                 Assert.Equal("内科", f.Lbl_TreatmentName.Text)
                                 Key(f, f.Txt_PublicPay1, "12")
                                 f.Cmd_Reg.PerformClick()
                             End Sub, "Yes", "OK")
        Assert.Equal({"データを登録します。" & vbCr & "よろしいですか？" & vbCr, "登録が完了しました。" & vbCr}, seen)
        ' The clicked city 50 is stored as code in both tables. PublicPay2 is stored as empty text
        ' in T_基本 but as NULL in T_データ.
        Assert.Equal("'50'|'123456787'|'山田　花子'|'1998-05-20 00:00:00'|1|'06130017'|3|'12'|''", Row("T_基本", "code,recipient,name,birthday,n_insurance,n_insurance_no,n_ratio,PublicPay1,PublicPay2"))
        Assert.Equal("'50'|'123456787'|'2024-07-01 00:00:00'|1|1000|3000|'2024-08-01 00:00:00'|1|'06130017'|1|3|10|'12'|NULL", Row("T_データ", Cols))
        f.Close()
    End Sub

    <Fact>
    Public Sub SecondBranchThenModifyThroughReference()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Setting, Person, Branch1)
        Dim f As Frm_Entry = Nothing, list As New List(Of String)
        Answering(Sub()
                      f = OpenEntry("123456782")
                      ' Because branch 1 already exists, the screen offers branch 2, fills the
                      ' stored name and shows Lbl_DataAri.
                      Assert.Equal({"2", "山田　花子", "True"}, {f.Txt_Eda.Text, f.Txt_Name.Text, f.Lbl_DataAri.Visible.ToString()})
                      Key(f, f.Txt_Total, "2000")
                      Key(f, f.Txt_Payment, "6000")
                      f.Cmd_Reg.PerformClick()
                      ' A second OpenEntry gives a fresh screen for the same recipient, now with
                      ' two branches.
                      f = OpenEntry("123456782")
                      Refer(f, Sub(s)
                                   ' Only the first three rows are read. The third row has no
                                   ' branch and is hidden, so the list shows only existing
                                   ' branches.
                                   For i = 0 To 2
                                       list.Add(String.Join("|", s.Txt_edaban(i).Text, s.Txt_simei(i).Text, s.Txt_hoken(i).Text, s.Txt_goukei(i).Text, s.Txt_jiko(i).Text, s.Txt_edaban(i).Visible))
                                   Next
                                   ' Double-clicking branch 1 loads it in 修正 mode, with amounts
                                   ' shown with thousands separators and Delete enabled.
                                   DoubleClick(s.Txt_edaban(0))
                               End Sub)
                      Assert.Equal({"1", "修正", "1,000", "3,000", "True"}, {f.Txt_Eda.Text, f.Lbl_EditMode.Text, f.Txt_Total.Text, f.Txt_Payment.Text, f.Cmd_Del.Enabled.ToString()})
                      ' 追加 moves to the next free branch, 3, with empty amounts.
                      Refer(f, Sub(s) s.Cmd_tuika.PerformClick())
                      Assert.Equal({"3", "", ""}, {f.Txt_Eda.Text, f.Txt_Total.Text, f.Txt_Payment.Text})
                      ' Branch 1 is reloaded and only its payment changes. The two Yes/OK pairs in
                      ' the answers belong to the two registrations.
                      Refer(f, Sub(s) DoubleClick(s.Txt_edaban(0)))
                      Key(f, f.Txt_Payment, "3050")
                      f.Cmd_Reg.PerformClick()
                  End Sub, "Yes", "OK", "Yes", "OK")
        Assert.Equal({"1|山田　花子|06130017|1,000|3,000|True", "2|山田　花子|06130017|2,000|6,000|True", "|||||False"}, list)
        ' Branch 3 was never registered, so two rows remain. Branch 1 was updated in place,
        ' keeping total 1000 with the new payment of 3050.
        Assert.Equal("2", Row("T_データ", "count(*)"))
        Assert.Equal("1000|3050", Row("T_データ", "total,payment", " WHERE eda=1"))
        ' Branch 2 was registered without a treatment being keyed, so its treatment is NULL. Its
        ' diagnosis is the keyed July.
        Assert.Equal("'2024-07-01 00:00:00'|2000|6000|NULL", Row("T_データ", "diagnosis,total,payment,treatment", " WHERE eda=2"))
        f.Close()
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheLoadedBranchAfterConfirmation()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Setting, Person, Branch1, Branch2)
        Dim f As Frm_Entry = Nothing
        Dim seen = Answering(Sub()
                                 f = OpenEntry("123456782")
                                 ' Index 1 on the list is branch 2.
                                 Refer(f, Sub(s) DoubleClick(s.Txt_edaban(1)))
                                 ' The first delete is answered No and leaves both rows. The
                                 ' second is answered Yes, then OK.
                                 f.Cmd_Del.PerformClick()
                                 Assert.Equal(2, Scalar("SELECT count(*) AS n FROM T_データ", "n"))
                                 f.Cmd_Del.PerformClick()
                             End Sub, "No", "Yes", "OK")
        Assert.Equal("データを削除します。" & vbCr & "よろしいですか？" & vbCr, seen(0))
        ' Only branch 1 remains, and the recipient stays in T_基本.
        Assert.Equal("1", Row("T_データ", "eda"))
        Assert.Equal(1, Scalar("SELECT count(*) AS n FROM T_基本", "n"))
        f.Close()
    End Sub

    ' A wrong check digit only asks; a missing name refuses ([ERR01]); a payment off points × ratio by more than 100 asks, and No stores nothing.
    <Fact>
    Public Sub EntryChecksAskOrRefuseBeforeStoring()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Setting)
        Dim f As Frm_Entry = Nothing
        Dim seen = Answering(Sub()
                                 ' Answers, in order: Yes to the check-digit question and Yes to
                                 ' the next box, then OK to [ERR01]. On the second press: Yes to
                                 ' the check digit again, then No to the payment difference. The
                                 ' payment difference is 3101 − 1000 × 3 = 101, which is over 100.
                                 f = OpenEntry("123456789")
                                 KeyClaim(f, "1000", "3101")
                                 f.Cmd_Reg.PerformClick()
                                 Key(f, f.Txt_Name, "山田　花子")
                                 f.Cmd_Reg.PerformClick()
                             End Sub, "Yes", "Yes", "OK", "Yes", "No")
        Assert.StartsWith("受給者番号は正しいですか？", seen(0))
        Assert.StartsWith("[ERR01]氏名は必ず入力してください。", seen(2))
        Assert.StartsWith("合計点数より求めた金額と自己負担支払額に差額が発生しています。", seen(4))
        Assert.Equal(5, seen.Count)
        ' The counts of both tables add up to zero.
        Assert.Equal(0, Scalar("SELECT (SELECT count(*) FROM T_基本) + count(*) AS n FROM T_データ", "n"))
        f.Close()
    End Sub

    ' A birth after the treatment month but within the billing month (令和6年8月2日) is ERR06 alone: ERR03 is for births after the billing month.
    <Fact>
    Public Sub BirthInTheBillingMonthIsOnlyAfterTheTreatmentMonth()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Setting)
        Dim f As Frm_Entry = Nothing
        Dim seen = Answering(Sub()
                                 f = OpenEntry("123456782")
                                 Key(f, f.Txt_Name, "山田　花子")
                                 KeyClaim(f, "1000", "3000")
                                 f.Cbo_BD.SelectedIndex = 0
                                 Key(f, f.Txt_BD_Y, "06") : Key(f, f.Txt_BD_M, "08") : Key(f, f.Txt_BD_D, "02")
                                 f.Cmd_Reg.PerformClick()
                             End Sub, "Yes", "OK")
        ' From the second message, takes the lines that begin with "[" and compares their
        ' seven-character codes, so [ERR06] must be the only error listed.
        Assert.Equal({"[ERR06]"}, seen(1).Split(vbCr).Where(Function(l) l.StartsWith("[")).Select(Function(l) l.Substring(0, 7)))
        f.Close()
    End Sub

    ' A recipient stored without an insurance type is found and 追加 takes it; an eleventh branch is named in a message instead of failing the branch list.
    <Fact>
    Public Sub BranchListTellsOfMoreThanTenBranches()
        ' A recursive CTE inserts branches 1 to 11 for one recipient. Nulling n_insurance tests a
        ' recipient without an insurance type.
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Setting, Person, "INSERT INTO T_データ SELECT '6','123456782','2024-07-01 00:00:00',e,1000,3000,'2024-08-01 00:00:00',1,'06130017',1,3,10,'12',NULL" &
                          " FROM (WITH RECURSIVE n(e) AS (SELECT 1 UNION ALL SELECT e + 1 FROM n WHERE e < 11) SELECT e FROM n)", "UPDATE T_基本 SET n_insurance = NULL")
        Dim f As Frm_Entry = Nothing, shown = 0
        Dim seen = Answering(Sub()
                                 f = OpenEntry("123456782")
                                 Refer(f, Sub(s)
                                              ' The list has ten rows, so all ten are visible. 追加
                                              ' then gives 12, one past the highest branch.
                                              shown = Enumerable.Range(0, 10).Count(Function(i) s.Txt_edaban(i).Visible)
                                              s.Cmd_tuika.PerformClick()
                                          End Sub)
                             End Sub)
        Assert.Equal({"枝番が１０を超えています。"}, seen)
        Assert.Equal({"10", "12"}, {shown.ToString(), f.Txt_Eda.Text})
        f.Close()
    End Sub
End Class
