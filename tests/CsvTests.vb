Imports System.IO
Imports System.Reflection
Imports JalviTor.PC.Syoukan.Syoukan
Imports Xunit

''' <summary>CSV出力 (Frm_Csv) and 暗号化 (Frm_Enc): the files they write.</summary>
Public Class CsvTests
    ''' <summary>
    ''' The expected file names start with 4611234567. That is kencd 46, tencd 1 and no 1234567
    ''' joined, all taken from this row.
    ''' </summary>
    Const Settings = "UPDATE T_設定 SET type = 1, kencd = '46', tencd = '1', no = '1234567', name = 'テスト医院', request = '2024-08-01 00:00:00', insurance = 1"

    ' One claim as the entry screen stores it: the T_基本 row and its T_データ row.
    Private Shared Function Claim(code$, recipient$, name$, birthday$, eda%, total%, payment%, request$, hosp%, treatment%, pp1$) As String()
        ' Two statements come back. The T_基本 insert is skipped when code and recipient already
        ' have a row, so a second claim for the same recipient adds only its T_データ row. An empty
        ' pp1 becomes NULL in T_データ but stays '' in T_基本.
        Return {$"INSERT INTO T_基本 SELECT '{code}', '{recipient}', '{name}', '{birthday} 00:00:00', 1, '06460012', 3, '{pp1}', '' WHERE NOT EXISTS (SELECT 1 FROM T_基本 WHERE code = '{code}' AND recipient = '{recipient}')",
                $"INSERT INTO T_データ VALUES ('{code}', '{recipient}', '2024-07-01 00:00:00', {eda}, {total}, {payment}, '{request} 00:00:00', 1, '06460012', {hosp}, 3, {treatment}, {If(pp1 = "", "NULL", $"'{pp1}'")}, NULL)"}
    End Function

    ''' <summary>
    ''' Settings comes first so that the later UPDATEs act on the row it sets. The first two claims
    ''' share one recipient, with eda 1 and 2. The fourth claim has a different request value from
    ''' Settings, so it is left out of the check copy.
    ''' </summary>
    Private Shared ReadOnly Claims As String() = {Settings}.
        Concat(Claim("50", "000012345", "鹿児島　太郎", "1980-05-10", 1, 1234, 3000, "2024-08-01", 1, 10, "")).
        Concat(Claim("50", "000012345", "鹿児島　太郎", "1980-05-10", 2, 500, 1500, "2024-08-01", 3, 12, "")).
        Concat(Claim("6", "000000077", "伊佐　花子", "2019-06-01", 1, 80, 240, "2024-08-01", 1, 11, "81")).
        Concat(Claim("6", "000000078", "伊佐　次郎", "2020-01-01", 1, 90, 270, "2024-07-01", 1, 11, "")).ToArray()

    ''' <summary>
    ''' The folder is deleted and made again, so Directory.GetFiles sees only the files of the
    ''' current test even though several tests share the name "csv".
    ''' </summary>
    Private Shared Function NewFolder(name$) As String
        Dim d = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "out", name)
        If Directory.Exists(d) Then Directory.Delete(d, True)
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' Three claims of 2024-08 (and one of 2024-07) stored, 実行 pressed in Frm_Csv with T_設定.path = dir,
    ' after the given SQL; returns the message boxes' texts. On 重度心障 the plain check copy is
    ' dir/4611234567-3-0607-確認用.CSV (UTF-8 under Mono, CRLF lines), on ひとり親 4611234567-2-0607-確認用.CSV.
    Private Shared Function WriteCsv(kubun As JigyoInfo.Enum_JigyoKubun, dir$, ParamArray sql() As String) As List(Of String)
        ' The path update and the caller's SQL run after Claims, so an UPDATE passed in, such as a
        ' new request, overrides the value Settings gave.
        OpenFreshDatabase(kubun, Claims.Concat({$"UPDATE T_設定 SET path = '{dir}'"}).Concat(sql).ToArray())
        Dim f As New Frm_Csv
        Try
            Return Answering(Sub()
                                 f.Show()
                                 f.Cmd_Reg.PerformClick()
                             End Sub)
        Finally
            ' Closing in Finally keeps a failed export from leaving the form open for the next
            ' test.
            f.Close()
        End Try
    End Function

    <Fact>
    Public Sub CsvWritesCheckCopyAndEncryptedFile()
        Dim dir = NewFolder("csv")
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Claims)
        Dim f As New Frm_Csv
        ' The only dialog answer is a file inside dir. The last assertion shows that its folder,
        ' not the file name, ends up in T_設定.path.
        Dim seen = WithDialogs(Sub()
                                   f.Show()
                                   f.Cmd_Reference.PerformClick()
                                   f.Cmd_Reg.PerformClick()
                               End Sub, Path.Combine(dir, "4611234567-3-0607.CSV"))
        f.Close()
        Assert.Equal({"ＣＳＶ出力終了しました。" & vbCr}, seen)
        Dim check = Path.Combine(dir, "4611234567-3-0607-確認用.CSV")
        ' There is one header line, then one line per claim of the request month. The treatment
        ' (10, 12, 11) and hosp values come through. An empty pp1 gives an empty field, while "81"
        ' is kept.
        Assert.Equal({"1,50607,4611234567,3,3,""テスト医院""",
                      "2,4611234567,10,50607,50,3,000012345,""鹿児島　太郎"",3550510,1,06460012,1,3,,1234,3000,50607,,",
                      "2,4611234567,12,50607,50,3,000012345,""鹿児島　太郎"",3550510,1,06460012,3,3,,500,1500,50607,,",
                      "2,4611234567,11,50607,6,3,000000077,""伊佐　花子"",5010601,1,06460012,1,3,,80,240,50607,81,"}, File.ReadAllLines(check))
        ' (n \ 16 + 1) * 16 rounds the check copy's length up to whole 16-byte blocks, and always
        ' adds a block when the length is already a multiple of 16. For a 300-byte copy this gives
        ' 16 + 256 + 304 = 576 bytes.
        Assert.Equal(16 + 256 + (New FileInfo(check).Length \ 16 + 1) * 16, New FileInfo(Path.Combine(dir, "4611234567-3-0607-C.CSV")).Length)
        ' Only the check copy and the -C file are written; nothing appears under the name picked
        ' in the dialog.
        Assert.Equal(2, Directory.GetFiles(dir).Length)
        Assert.Equal(dir, Scalar("SELECT path FROM T_設定", "path"))
    End Sub

    ' ひとり親 uses the password encryption (-S, no IV or key in front); a month without claims writes nothing.
    <Theory>
    <InlineData(JigyoInfo.Enum_JigyoKubun.K02ひとり親, "2024-08-01", "ＣＳＶ出力終了しました。", "4611234567-2-0607-S.CSV|4611234567-2-0607-確認用.CSV")>
    <InlineData(JigyoInfo.Enum_JigyoKubun.K03重度心障, "2024-10-01", "該当データがありません。", "")>
    Public Sub CsvOnSingleParentSchemeOrForAMonthWithoutClaims(kubun As JigyoInfo.Enum_JigyoKubun, request$, message$, files$)
        Dim dir = NewFolder("csv")
        ' Single() requires exactly one message box. StartsWith allows for the trailing vbCr seen
        ' in the other test.
        Assert.StartsWith(message, WriteCsv(kubun, dir, $"UPDATE T_設定 SET request = '{request} 00:00:00'").Single())
        ' With an ordinal sort, "-S" comes before "-確認用", so names(0) is the encrypted file and
        ' names(1) is the check copy.
        Dim names = Directory.GetFiles(dir).Select(Function(x) New FileInfo(x)).OrderBy(Function(x) x.Name, StringComparer.Ordinal).ToArray()
        Assert.Equal(files, String.Join("|", names.Select(Function(x) x.Name)))
        ' The encrypted file is the padded length of the check copy with nothing in front. The
        ' check is skipped when the month wrote no files.
        If names.Length > 0 Then Assert.Equal((names(1).Length \ 16 + 1) * 16, names(0).Length)
    End Sub

    ' A claim whose recipient has no T_基本 row stops the export; once the data is right the next export works.
    <Fact>
    Public Sub CsvWorksAgainAfterAnExportThatFailed()
        Dim dir = NewFolder("csv")
        ' Only element (1), the T_データ insert, is used, so recipient 000000099 has no T_基本 row.
        Assert.StartsWith("予期せぬエラーです。", WriteCsv(JigyoInfo.Enum_JigyoKubun.K03重度心障, dir, Claim("6", "000000099", "", "", 1, 80, 240, "2024-08-01", 1, 11, "")(1)).Single())
        ' This run opens a fresh database without the bad row but reuses the same folder without
        ' clearing it.
        Assert.Equal({"ＣＳＶ出力終了しました。" & vbCr}, WriteCsv(JigyoInfo.Enum_JigyoKubun.K03重度心障, dir))
    End Sub

    ' A real Enter in the path box reaches the form's KeyDown (KeyPreview) with the box active.
    <Fact>
    Public Sub EnterInThePathBoxMovesOn()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, Settings)
        Dim f As New Frm_Csv
        f.Show()
        f.Txt_Path.Focus()
        ' The form's private KeyDown handler is invoked through reflection, since a key event
        ' cannot be raised on the form from outside. Txt_Path must hold the focus first.
        GetType(Frm_Csv).GetMethod("Frm_Csv_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f, New KeyEventArgs(Keys.Enter)})
        Assert.Same(f.Cmd_Reg, f.ActiveControl)
        f.Close()
    End Sub

    ' Another input (old.csv) picked before the folder, then data.csv picked after it: the output takes the new name.
    <Fact>
    Public Sub EncWritesTheEncryptedCopy()
        ' Output goes to its own folder, so its file list holds only the encrypted copy.
        Dim dir = NewFolder("enc"), input = Path.Combine(dir, "data.csv"), out = NewFolder("encout")
        ' The input is 40 lines of 5 bytes joined by 39 CRLFs, which is 278 bytes.
        File.WriteAllText(input, String.Join(vbCrLf, Enumerable.Repeat("1,2,3", 40)))
        File.WriteAllText(Path.Combine(dir, "old.csv"), "1,2,3")
        Dim f As New Frm_Enc
        Dim seen = WithDialogs(Sub()
                                   f.Show()
                                   f.Cmd_InputFile.PerformClick()
                                   f.Cmd_OutputFile.PerformClick()
                                   f.Cmd_InputFile.PerformClick()
                                   f.Cmd_Reg.PerformClick()
                               End Sub, Path.Combine(dir, "old.csv"), out, input)
        f.Close()
        Assert.Equal({"暗号化するCSVファイルを選択してください", "暗号化されたファイルの出力場所を選択してください。", "暗号化するCSVファイルを選択してください", "暗号化ファイルの作成が完了いたしました"}, seen)
        ' The output name comes from the input picked last, with "-C" before the extension.
        Assert.Equal({Path.Combine(out, "data-C.csv")}, Directory.GetFiles(out))
        ' 278 bytes pad to 288, so the expected length is 16 + 256 + 288 = 560.
        Assert.Equal(16 + 256 + (New FileInfo(input).Length \ 16 + 1) * 16, New FileInfo(Path.Combine(out, "data-C.csv")).Length)
    End Sub

    <Fact>
    Public Sub EncRefusesAFileThatIsNotCsv()
        Dim input = Path.Combine(NewFolder("enc"), "data.txt")
        File.WriteAllText(input, "1,2,3")
        Dim f As New Frm_Enc
        Dim seen = WithDialogs(Sub()
                                   f.Show()
                                   f.Cmd_InputFile.PerformClick()
                               End Sub, input)
        ' seen(0) is the file dialog's prompt, and the refusal is the second message.
        Assert.Equal("CSVファイル名（data.txt）は暗号化できません", seen(1))
        Assert.Equal("", f.Txt_InputPath.Text)
        f.Close()
    End Sub
End Class
