Imports System.Reflection
Imports JalviTor.PC.Syoukan.Syoukan
Imports Xunit

''' <summary>初期設定 (Frm_Est) and 請求月 (Frm_Demand) on the 重度心障 scheme.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' type is 1-based while SelectedIndex is 0-based. pref and mark are set only for type 1, eda
    ''' only for type 2. Insurance index 1 is stored as 2.
    ''' </summary>
    Private Shared Function OpenEst(type As Integer, pref As String, mark As String, no As String, eda As String, name As String) As Frm_Est
        Dim f As New Frm_Est
        f.Show()
        f.Cbo_Type.SelectedIndex = type - 1
        If pref IsNot Nothing Then f.Txt_No_Pref.Text = pref : f.Txt_No_Mark.Text = mark
        f.Txt_No.Text = no
        If eda IsNot Nothing Then f.Txt_No_Eda.Text = eda
        f.Txt_Name.Text = name
        f.Cbo_Insurance.SelectedIndex = 1
        Return f
    End Function

    ''' <summary>
    ''' Opens and closes a menu, answering Yes to the scheme question, then calls lofncConnectDB. It
    ''' returns the messages seen, which tell whether setup is still asked for.
    ''' </summary>
    Private Shared Function Menu() As List(Of String)
        Dim m As Frm_Menu = Nothing
        Dim seen = Answering(Sub()
                                 m = New Frm_Menu
                                 m.Show()
                             End Sub, "Yes")
        m.Close()
        lofncConnectDB()
        Return seen
    End Function

    Private Shared Function Row(field As String) As Object
        Return Scalar("SELECT * FROM T_設定", field)
    End Function

    <Fact>
    Public Sub EstRegistersTheInstitution()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障)
        Assert.Contains("設定機能にて、項目を設定してください。" & vbCr, Menu())
        Dim f = OpenEst(1, "46", "1", "1234567", Nothing, "鹿児島医院")
        f.Txt_Treatment.Text = "10"
        Assert.Equal("内科", f.Lbl_TreatmentName.Text)
        Assert.Equal(Drawing.SystemColors.Window, f.Txt_No.BackColor)
        ' 1234567 fails the digit check, and the first Yes carries on anyway. The second Yes
        ' accepts the changed number, and OK ends. The form is hidden after registering.
        Dim seen = Answering(AddressOf f.Cmd_Reg.PerformClick, "Yes", "Yes", "OK")
        Assert.StartsWith("機関番号が間違っています。", seen(0))
        Assert.StartsWith("機関番号が変更されたので", seen(1))
        Assert.StartsWith("登録が完了しました。", seen(2))
        Assert.False(f.Visible)
        ' SQLite integers come back as Long. Insurance index 1 is stored as 2.
        Assert.Equal({1L, "46", "1", "1234567", "鹿児島医院", 2L, 10L}, {"type", "kencd", "tencd", "no", "name", "insurance", "treatment"}.Select(AddressOf Row))
        Assert.DoesNotContain("設定機能にて、項目を設定してください。" & vbCr, Menu())
    End Sub

    ' Reopened with 12 stored, the screen names it; a part of a code gets no name; a click on a later list item stores that item.
    <Fact>
    Public Sub EstShowsTheStoredTreatmentAndStoresAClickedOne()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, "UPDATE T_設定 SET type=1, kencd='46', tencd='1', no='1234560', name='医院', insurance=1, treatment=12")
        Dim f As New Frm_Est
        f.Show()
        Assert.Equal("外科", f.Lbl_TreatmentName.Text)
        ' A partial code "1" blanks the name once focus moves. Clicking list item 1 then stores
        ' 11.
        f.Txt_Treatment.Focus() : f.Txt_Treatment.Text = "1" : f.Txt_Name.Focus()
        Assert.Equal("", f.Lbl_TreatmentName.Text)
        f.Txt_Treatment.Text = ""
        Pick(f.Txt_Treatment, f.Lst_Treatment, 1)
        Answering(AddressOf f.Cmd_Reg.PerformClick, "Yes", "OK")
        Assert.Equal(11L, Row("treatment"))
    End Sub

    <Fact>
    Public Sub EstType2StoresNumberAndBranch()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障)
        ' Type 2 stores empty kencd and tencd with the branch "0". Only two messages appear, so
        ' 4610099 gets no digit question.
        Dim f = OpenEst(2, Nothing, Nothing, "4610099", "0", "医院")
        Dim seen = Answering(AddressOf f.Cmd_Reg.PerformClick, "Yes", "OK")
        Assert.Equal(2, seen.Count)
        Assert.Equal({2L, "", "", "4610099", "0"}, {"type", "kencd", "tencd", "no", "eda"}.Select(AddressOf Row))
    End Sub

    <Fact>
    Public Sub EstNameMustBeGivenInFullWidth()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障)
        ' An empty name is refused before anything is stored, so no stays NULL.
        Dim f = OpenEst(1, "46", "1", "1234560", Nothing, "")
        Dim seen = Answering(AddressOf f.Cmd_Reg.PerformClick)
        Assert.Equal({"[ERR01]名称は必ず入力してください。　" & vbCrLf}, seen)
        Assert.True(IsDBNull(Row("no")))
        f.Txt_Name.Text = "ABC"
        ' Txt_Name_Leave is private, so reflection runs it to check half-width "ABC".
        seen = Answering(Sub() GetType(Frm_Est).GetMethod("Txt_Name_Leave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f.Txt_Name, EventArgs.Empty}))
        Assert.Equal({"機関名は全角で入力してください" & vbCr}, seen)
        f.Close()
    End Sub

    <Fact>
    Public Sub EstChecksTheDigitOfType1Numbers()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障)
        ' 1234568 fails the digit check, and No stops registration after that one box. 1234560
        ' then passes without the question.
        Dim f = OpenEst(1, "46", "1", "1234568", Nothing, "医院")
        Assert.Single(Answering(AddressOf f.Cmd_Reg.PerformClick, "No"))
        Assert.True(IsDBNull(Row("no")))
        f.Txt_No.Text = "1234560"
        Assert.DoesNotContain(Answering(AddressOf f.Cmd_Reg.PerformClick, "Yes", "OK"), Function(s) s.StartsWith("機関番号が間違っています。"))
        Assert.Equal("1234560", Row("no"))
    End Sub

    <Fact>
    Public Sub DemandStoresTheMonthAndClearsOldClaims()
        ' Three claims, billed in July, August and September. Moving the month to September
        ' removes those billed earlier, so only 'c' remains.
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障,
            "INSERT INTO T_データ (code, request) VALUES ('a', '2024-07-01 00:00:00'), ('b', '2024-08-01 00:00:00'), ('c', '2024-09-01 00:00:00')")
        Dim f As New Frm_Demand
        f.Show()
        ' The screen opens on the stored billing month, 令和06年08月.
        Assert.Equal({"5:令和", "06", "08"}, {f.Cbo_Demand.Text, f.Txt_Year.Text, f.Txt_Month.Text})
        f.Txt_Month.Text = "09"
        Dim seen = Answering(AddressOf f.Cmd_Reg.PerformClick, "Yes", "Yes", "OK")
        Assert.Equal(3, seen.Count)
        Assert.Equal(#9/1/2024#, Row("request"))
        Assert.Equal("c", Scalar("SELECT group_concat(code) AS c FROM T_データ", "c"))
        f.Close()
    End Sub

    <Fact>
    Public Sub DemandRefusesAnEmptyMonthAndMonthsBeforeTheCutOff()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障)
        Dim f As New Frm_Demand
        f.Show()
        f.Txt_Month.Text = ""
        Assert.Equal({"[ERR01]月は必ず入力してください。　" & vbCrLf}, Answering(AddressOf f.Cmd_Reg.PerformClick))
        f.Txt_Month.Text = "07"
        ' July is refused as a month before the cut-off, and the stored request month stays
        ' August.
        Assert.Equal({"請求月が、令和6年7月以前のものは入力できません。　" & vbCr}, Answering(AddressOf f.Cmd_Reg.PerformClick))
        Assert.Equal(#8/1/2024#, Row("request"))
        f.Close()
    End Sub
End Class
