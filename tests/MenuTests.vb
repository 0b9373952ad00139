Imports JalviTor.PC.Syoukan.Syoukan
Imports Xunit

''' <summary>The menu opened as Main opens it, and what its load does with the database.</summary>
Public Class MenuTests

    ''' <summary>
    ''' The menu is built and shown inside Answering, so any message box raised while it loads is
    ''' answered from answers in order.
    ''' </summary>
    Private Shared Function OpenMenu(ParamArray answers() As String) As Frm_Menu
        Dim menu As Frm_Menu = Nothing
        Answering(Sub()
                      menu = New Frm_Menu
                      menu.Show()
                  End Sub, answers)
        Return menu
    End Function

    <Fact>
    Public Sub MenuShowsTheSchemeTitleAndVersions()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K02ひとり親)
        Dim menu = OpenMenu()
        Assert.Equal("ひとり親家庭等医療費入力システム", menu.Label2.Text)
        Assert.Equal(JigyoInfo.Instance.テーマカラー, menu.Label1.BackColor)
        ' The label shows the program version, then the database version 4.0 left by the upgrades.
        Assert.Matches("^システム Ver[0-9.]+（データベース Ver\.4\.0）$", menu.lbl_Ver.Text)
        menu.Close()
    End Sub

    <Theory>
    <InlineData("Yes", 1)>
    <InlineData("No", 0)>
    Public Sub SevereSchemeAsksWhetherDataIsEnteredHere(answer As String, flag As Integer)
        ' On a fresh 重度心障 database, the load asks the question. Yes stores EncFlg 1 and enables
        ' entry, report and CSV while disabling Cmd_Enc; No does the reverse.
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障)
        Dim menu As Frm_Menu = Nothing
        Dim seen = Answering(Sub()
                                 menu = New Frm_Menu
                                 menu.Show()
                             End Sub, answer)
        Assert.StartsWith("重心データ入力に本システムを使用しますか？", seen(0))
        Assert.Equal(flag, CInt(Scalar("SELECT EncFlg FROM T_暗号化", "EncFlg")))
        Assert.Equal(flag = 0, menu.Cmd_Enc.Enabled)
        Assert.Equal(flag = 1, menu.Cmd_Entry.Enabled)
        Assert.Equal(flag = 1, menu.Cmd_Report.Enabled)
        Assert.Equal(flag = 1, menu.Cmd_Csv.Enabled)
        menu.Close()
    End Sub

    ' 初期設定 opened twice from the menu: a fresh screen each time, its 診療科 list filled once.
    <Fact>
    Public Sub MenuOpensAFreshScreenEachTime()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K02ひとり親)
        Dim menu = OpenMenu(), counts As New List(Of Integer)
        ' Cmd_Est shows Frm_Est modally, so the timer records its list count and closes it from
        ' inside that loop. Two counts of 4 mean the second screen was new and its list was not
        ' filled twice.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.OfType(Of Frm_Est).FirstOrDefault(Function(x) x.Visible)
                               If f Is Nothing Then Return
                               counts.Add(f.Lst_Treatment.Items.Count)
                               f.Close()
                           End Sub
        t.Start()
        menu.Cmd_Est.PerformClick()
        menu.Cmd_Est.PerformClick()
        t.Dispose()
        Assert.Equal({4, 4}, counts)
        menu.Close()
    End Sub

    ' Main's handler for an error on the screens: the entry appended to error.log, then the box.
    <Fact>
    Public Sub UnhandledErrorIsLoggedAndTold()
        Dim log = IO.Path.Combine(ProgramFolder, "error.log")
        ' The log is deleted first, so its text comes only from this call.
        IO.File.Delete(log)
        ' The handler is called directly with no sender. The box it shows is answered through
        ' Answering.
        Dim seen = Answering(Sub() Application_ThreadException(Nothing, New Threading.ThreadExceptionEventArgs(New InvalidOperationException("テスト例外"))))
        Assert.StartsWith("大変申し訳ございません。", seen(0))
        Dim text = IO.File.ReadAllText(log)
        Assert.Contains("例外を捕捉しました。", text)
        Assert.Contains("テスト例外", text)
    End Sub
End Class
