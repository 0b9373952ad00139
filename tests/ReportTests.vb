Imports System.IO
Imports JalviTor.PC.Syoukan.Syoukan
Imports Xunit
Imports XLWorkbook = ClosedXML.Excel.XLWorkbook
Imports Print = GARTENIX.PC.Common.VBPrint10.Print

''' <summary>The menu's 一覧表: the month's claims filled into the template and previewed.</summary>
Public Class ReportTests

    ''' <summary>
    ''' Type 1 with billing month September 2024 gives the header month R06年09月.
    ''' </summary>
    Private Const Settings As String = "UPDATE T_設定 SET type = 1, kencd = '46', tencd = '1', no = '1234567', name = '鹿児島医院', insurance = 1, request = '2024-09-01 00:00:00'"
    ' 20 recipients with one claim each in September 2024, and one claim of another month.
    Private Const Recipients As String = "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 21) " &
        "INSERT INTO T_基本 SELECT '6', printf('%07d', i), '氏名' || i, '2020-04-01 00:00:00', 1, '06460001', 2, NULL, NULL FROM n"
    ''' <summary>
    ''' Twenty-one claims, each with total 1000 + i and payment 200. Claim 21 is billed in October,
    ''' so twenty claims are listed.
    ''' </summary>
    Private Const Claims As String = "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 21) " &
        "INSERT INTO T_データ SELECT '6', printf('%07d', i), '2024-08-01 00:00:00', 1, 1000 + i, 200, " &
        "CASE WHEN i = 21 THEN '2024-10-01 00:00:00' ELSE '2024-09-01 00:00:00' END, 1, '06460001', 1, 2, 10, '', '' FROM n"

    Private Shared Function OpenMenu() As Frm_Menu
        Dim menu As Frm_Menu = Nothing
        Answering(Sub()
                      menu = New Frm_Menu
                      menu.Show()
                  End Sub)
        Return menu
    End Function

    <Fact>
    Public Sub ListShowsSixteenClaimsAPageAndTheCountAndSaves()
        ' EncFlg 1 is stored beforehand, and on the menu that value enables Cmd_Report.
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, "UPDATE T_暗号化 SET EncFlg = 1", Settings, Recipients, Claims)
        Dim saved = Path.Combine(Path.GetTempPath(), "一覧表テスト.xlsx")
        File.Delete(saved)
        Dim menu = OpenMenu()
        Dim tabs As String() = Nothing

        ' A person at the preview reads its tabs, saves through its button and dialog, and closes it.
        Dim t As New Timer With {.Interval = 200}
        ' The first tick that finds the preview reads its tab names and clicks Button1 through
        ' BeginInvoke, so the tick returns before the save dialog's modal loop starts. Later ticks
        ' close the preview once the file exists.
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.OfType(Of Print).FirstOrDefault()
                               If f Is Nothing Then Return
                               If tabs Is Nothing Then
                                   tabs = CType(f.Controls("TabControl1"), TabControl).TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray()
                                   f.BeginInvoke(Sub() CType(f.Controls("Button1"), Button).PerformClick())
                               ElseIf File.Exists(saved) Then
                                   f.Close()
                               End If
                           End Sub
        t.Start()
        ' WithDialogs runs the click and gives the save dialog the saved path.
        WithDialogs(Sub() menu.Cmd_Report.PerformClick(), saved)
        t.Dispose()
        menu.Close()

        ' Twenty claims at 16 per page make two list pages plus the count sheet.
        Assert.Equal({"一覧表", "一覧表 (2)", "総件数"}, tabs)
        Using book As New XLWorkbook(saved)
            Dim page1 = book.Worksheet(1), page2 = book.Worksheet(2), total = book.Worksheet(3)
            Assert.Equal("R06年09月", page1.Cell("B2").GetString())
            Assert.Equal("1", page1.Cell("H2").GetString())
            Assert.Equal("2", page2.Cell("H2").GetString())
            ' Each claim uses two rows, name then birth date, from row 6: row = 6 + 2 × (n − 1).
            ' So claim 16 is on row 36, claim 17 starts page 2 at row 6, claim 20 is on row 12 and
            ' row 14 is empty.
            Assert.Equal("1", page1.Cell("A6").GetString())
            Assert.Equal("氏名1", page1.Cell("B6").GetString())
            Assert.Equal("R02.04.01", page1.Cell("B7").GetString())
            Assert.Equal("16", page1.Cell("A36").GetString())
            ' Claim 16 has total 1000 + 16 = 1,016 and payment \200 on the row below. Its
            ' diagnosis month shows as R06.08.
            Assert.Equal("1,016", page1.Cell("F36").GetString())
            Assert.Equal("\200", page1.Cell("F37").GetString())
            Assert.Equal("R06.08", page1.Cell("G36").GetString())
            Assert.Equal("17", page2.Cell("A6").GetString())
            Assert.Equal("20", page2.Cell("A12").GetString())
            Assert.Equal("", page2.Cell("A14").GetString())
            ' The count sheet shows 20件, leaving out the October claim.
            Assert.Equal("20件", total.Cell("B7").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub NoClaimForTheMonthShowsNoList()
        ' No recipients or claims are added, so the report only shows a message.
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, "UPDATE T_暗号化 SET EncFlg = 1", Settings)
        Dim menu = OpenMenu()
        Dim seen = Answering(Sub() menu.Cmd_Report.PerformClick())
        menu.Close()
        Assert.Equal({"該当データがありません。"}, seen)
    End Sub
End Class
