Imports System.IO
Imports System.Text
Imports JalviTor.PC.Syoukan.Syoukan
Imports Xunit

''' <summary>The menu's file check (ファイルチェック) of the month's submission CSV, and its error log.</summary>
Public Class FileCheckTests
    ' Office 46/1/1234560 (check digit 0), billing month 2024/08, so service month 令和6年7月.
    Const FileName = "4611234560-2-0607.CSV"
    Const Head = "1,50607,4611234560,2,3,""鹿児島医院"""

    ' A detail line laid out as CSV出力 (Frm_Csv, type 1) writes it.
    Private Shared Function Claim(recipient As String, ratio As String, diagnosis As String) As String
        Return "2,4611234560,11,50607,1,2," & recipient & ",""鹿児島　太郎"",4200101,1,12345678,1," & ratio & ",,1000,3000," & diagnosis & ",,"
    End Function

    ' The menu of a scheme set up for the office, and a fresh folder to choose.
    Private Shared Function Setup(ByRef folder As String) As Frm_Menu
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K02ひとり親, "UPDATE T_設定 SET kencd='46', tencd='1', no='1234560', name='鹿児島医院', insurance=1")
        folder = Path.Combine(Path.GetTempPath(), "fdchk" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs")) & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim menu As New Frm_Menu
        menu.Show()
        Return menu
    End Function

    ' Presses the check button, chooses the folder in the folder dialog and answers the message boxes.
    Private Shared Function RunCheck(menu As Frm_Menu, folder As String) As List(Of String)
        Return WithDialogs(Sub() menu.Cmd_fdChk.PerformClick(), folder)
    End Function

    Private Shared Sub WriteCsv(folder As String, ParamArray lines() As String)
        File.WriteAllText(Path.Combine(folder, FileName), String.Join(vbCrLf, lines) & vbCrLf, New UTF8Encoding(False))
    End Sub

    <Fact>
    Public Sub CsvOfThreeClaimsHasNoErrors()
        Dim folder As String = Nothing
        Dim menu = Setup(folder)
        WriteCsv(folder, Head, Claim("000012345", "3", "50607"), Claim("000012346", "3", "50606"), Claim("000012347", "3", "50607"))
        Assert.Equal({"ファイルデータにエラーはありませんでした。"}, RunCheck(menu, folder))
        menu.Close()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub MissingFileIsNamedAndMistakesAreLoggedAndShown()
        Dim folder As String = Nothing
        Dim menu = Setup(folder)
        Assert.Equal({"ＣＳＶファイルが登録されていないか、名称が正しくありません。" & vbCr & "当月のＣＳＶファイル名 = [ " & FileName & " ]"}, RunCheck(menu, folder))
        ' A header whose detail count is not a number stops the check with an error, and leaves no file open.
        WriteCsv(folder, Head.Replace(",3,", ",3件,"))
        Assert.ThrowsAny(Of Exception)(Sub() RunCheck(menu, folder))
        WriteCsv(folder, Head.Replace(",3,", ",5,"), Claim("000012345", "5", "50607"), Claim("000012346", "3", "50608"), Claim("0000012347", "3", "50607"),
                 Claim("000012348", "3", "50607").Replace("3000", "3000円"), Claim("000012349", "3", "R0607"))
        Dim log = Path.Combine(ProgramFolder, FileName & "_Error.txt")
        For run = 1 To 2
            Assert.Equal({"ファイルデータにエラーがあります。" & vbCr & "内容を確認して下さい。"}, RunCheck(menu, folder))
            Dim lines = File.ReadAllLines(log)
            Assert.Equal(8, lines.Length)
            Assert.StartsWith(FileName & " /エラー/自己負担支払額が数値ではない　", lines(6))
            Assert.StartsWith(FileName & " /エラー/実診療年月が数値ではない　", lines(7))
            Assert.Equal("ひとり親家庭等医療　ファイルデータ確認リスト", lines(0))
            Assert.StartsWith("ファイル名            /種類  /内容", lines(2))
            Assert.StartsWith(FileName & " /エラー/割合値不正　", lines(3))
            Assert.StartsWith(FileName & " /エラー/実診療年月が未来年月　", lines(4))
            Assert.Equal(FileName & " /エラー/受給者番号の文字数不正　　　　　　　　　/ 2 |       | 4611234560 | 11 | 50607 |  1 | 2 | 0000012347 |鹿児島　太郎　　　　|  4200101| 1 | 12345678 |  1 |  3 |    |       1000 |       3000 | 50607 |    |    |    | ", lines(5))
        Next
        menu.Close()
        Directory.Delete(folder, True)
    End Sub
End Class
