' Builds a paged list report from a caller-supplied SQL query and opens it in a print preview.
' RunReport first fills the shared header state through SetReportInfo. It then walks a snapshot
' recordset, writing records into an Excel template sixteen per page, and ends with a sheet
' holding the total count. The header helpers read their labels from that shared state and advance
' its page number for each page started, so page numbering carries on into the summary sheet.
Option Explicit On

Imports GARTENIX.PC.Common.VBPrint10
Imports JalviTor.Common.DateMethod.DateMethod

Public Class REP_ITIRAN_VB

    Public Structure InputCondition
        ''' <summary>
        ''' Run as given against gbSess; the result must supply every column RunReport reads by
        ''' name, such as 氏名, 生年月日, 合計点数 and 実診療年月.
        ''' </summary>
        Public SQL As String
    End Structure

    Private Structure ReportInfo
        ''' <summary>請求年月</summary>
        Dim 請求年月 As String

        ''' <summary>印刷年月日</summary>
        Dim 印刷年月日 As String

        ''' <summary>ページ番号</summary>
        Dim ページ番号 As Integer

        ''' <summary>総件数</summary>
        Dim 総件数 As Integer


        ''' <summary>資格証受給給付名称</summary>
        Dim 資格証受給給付名称 As String

        ''' <summary>点数名称</summary>
        Dim 点数名称 As String

        ''' <summary>年月名称</summary>
        Dim 年月名称 As String

        Dim KikanType As Integer
        ''' <summary>
        ''' Set to 7 when KikanType is 2, otherwise read from T_設定.tencd; only the value 6 changes
        ''' the output.
        ''' </summary>
        Dim TensuHyo As Integer
    End Structure

    Private _IC As InputCondition
    ''' <summary>
    ''' Rebuilt by SetReportInfo on each RunReport, then its ページ番号 and 総件数 change as pages and rows
    ''' are written.
    ''' </summary>
    Private _ReportInfo As ReportInfo

    Public Sub New(ByVal ic As InputCondition)
        _IC = ic
    End Sub

    Public Sub RunReport()
        '帳票に出力する情報をセット
        SetReportInfo()

        'データを取得
        Dim rs As DAO.Recordset = gbSess.OpenRecordset(_IC.SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        ' An empty result returns here before the template is opened, so no preview appears.
        If rs.EOF Then
            rs.Close()
            Exit Sub
        End If
        ' A snapshot counts only the records visited, so the last one is visited before RecordCount is read.
        rs.MoveLast()
        rs.MoveFirst()

        Using xlsReport = New GARTENIX.PC.Common.VBPrint10.Xls.XlsReport
            ' Template path is relative to the application folder; cells are found by names
            ' carrying the ** keyword.
            xlsReport.FileName = My.Application.Info.DirectoryPath & "\excel\一覧表.xlsx"
            xlsReport.Keyword = "**"
            xlsReport.Report.Start()
            xlsReport.Report.File()

            Setページヘッダー一覧表(xlsReport)

            Dim r As GARTENIX.PC.Common.VBPrint10.Xls.XlsReport = xlsReport

            Dim RecordPos As Integer = 0

            '明細行を出力
            For i As Integer = 0 To rs.RecordCount - 1

                _ReportInfo.総件数 += 1
                ' Each sixteenth record after the first closes the page and opens a new one with
                ' fresh headers; record index 16 starts page 2 and is written at RecordPos 0.
                If i > 0 And i Mod 16 = 0 Then
                    xlsReport.Page.End()
                    Setページヘッダー一覧表(xlsReport)
                    RecordPos = 0
                End If

                ' Each record spans two template rows, so the third record on a page (RecordPos 2)
                ' lands at row offset 4.
                Dim PosY As Integer = RecordPos * 2

                ' 総件数 is incremented before this write, giving a 1-based number that continues
                ' across pages.
                r.Cell("**No", 0, PosY).Value = _ReportInfo.総件数

                r.Cell("**氏名", 0, PosY).Value = $"{rs.Fields("氏名").Value}"

                Dim 生年月日 As String = DateTimeToWarekiAlphabet(
                            CDate(rs.Fields("生年月日").Value), WarekiAlphabetType.Type2, WarekiAlphabetFillType.Normal)

                ' Slashes in the era date are replaced by periods.
                r.Cell("**生年月日", 0, PosY).Value = If(生年月日.Replace("/", "."), "")

                r.Cell("**市町村", 0, PosY).Value = $"{rs.Fields("市町村").Value}"

                r.Cell("**資格証受給給付", 0, PosY).Value = $"{rs.Fields("受給NO").Value}"

                r.Cell("**保険", 0, PosY).Value = $"{rs.Fields("保険").Value}"

                r.Cell("**保険番号", 0, PosY).Value = $"{rs.Fields("保険番号").Value}"

                r.Cell("**入外", 0, PosY).Value = $"{rs.Fields("入外").Value}"

                r.Cell("**割合", 0, PosY).Value = $"{rs.Fields("割合").Value}"

                ' Points get a yen prefix unless KikanType is 1 and TensuHyo is not 6, which
                ' matches the 点数名称 label chosen in SetReportInfo.
                If _ReportInfo.KikanType = 1 Then
                    r.Cell("**点数", 0, PosY).Value = If(Format(rs.Fields("合計点数").Value, "#,###,###,###"), "")
                    If _ReportInfo.TensuHyo.Equals(6) Then
                        r.Cell("**点数", 0, PosY).Value = "\" & Format(rs.Fields("合計点数").Value, "#,###,###,###")
                    End If

                Else
                    r.Cell("**点数", 0, PosY).Value = "\" & Format(rs.Fields("合計点数").Value, "#,###,###,###")
                End If

                r.Cell("**自己負担支払額", 0, PosY).Value = "\" & Format(rs.Fields("自己負担額").Value, "#,###,###,###")

                Dim 受診年月 As String = DateTimeToWarekiAlphabet(
                            CDate(rs.Fields("実診療年月").Value), WarekiAlphabetType.Type1, WarekiAlphabetFillType.Normal)
                r.Cell("**年月", 0, PosY).Value = If(受診年月.Replace("/", "."), "")

                r.Cell("**診療科", 0, PosY).Value = $"{rs.Fields("診療科").Value}"

                r.Cell("**公費1", 0, PosY).Value = $"{rs.Fields("公費1").Value}"

                r.Cell("**公費2", 0, PosY).Value = $"{rs.Fields("公費2").Value}"

                rs.MoveNext()
                RecordPos += 1
            Next

            With xlsReport
                ' The last list page must be closed before the summary sheet is started.
                .Page.End()
                'シート「総件数」
                Setページヘッダー総件数(xlsReport)
                .Cell("**総件数").Value = $"{_ReportInfo.総件数}件"
                .Report.End()
            End With

            ' The preview runs as a modal dialog before the report object is disposed.
            Using pView = New GARTENIX.PC.Common.VBPrint10.Print(xlsReport)
                pView.ShowDialog()
            End Using

        End Using
        ' The recordset stays open until the workbook scope has ended.
        rs.Close()

    End Sub

    Private Sub SetReportInfo()
        _ReportInfo = New ReportInfo

        ' The era letter is the first character of the alphabetic form, and the rest is the kanji
        ' form minus its first two characters.
        Dim 請求元号 = DateTimeToWarekiAlphabet(CDate(gbRequest), WarekiAlphabetType.Type1, WarekiAlphabetFillType.Normal).Substring(0, 1)
        _ReportInfo.請求年月 = 請求元号 & DateTimeToWarekiKanji(CDate(gbRequest), WarekiKanjiType.Type2).Substring(2)

        Dim prtdate = Now()
        Dim 印刷元号 = DateTimeToWarekiAlphabet(prtdate, WarekiAlphabetType.Type1, WarekiAlphabetFillType.Normal).Substring(0, 1)
        _ReportInfo.印刷年月日 = 印刷元号 & DateTimeToWarekiKanji(prtdate, WarekiKanjiType.Type3).Substring(2)

        ' Page numbering restarts for each run, since SetReportInfo is called at the start of
        ' RunReport.
        _ReportInfo.ページ番号 = 1
        _ReportInfo.総件数 = 0

        Dim strSQL = ""

        strSQL &= "SELECT type,tencd FROM T_設定 " & vbCr
        Dim RS1 As DAO.Recordset
        RS1 = gbSess.OpenRecordset(strSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        ' With no settings row, KikanType and TensuHyo keep 0 from the new structure, so the
        ' labels below fall to 請求金額 and 施術 年月.
        If RS1.EOF = False Then

            If Not IsDBNull(RS1!type.Value) Or Trim($"{RS1!type.Value}") <> "" Then
                _ReportInfo.KikanType = CInt(Trim($"{RS1!type.Value}"))
                'type:1:診療年月　2:審査年月
                If _ReportInfo.KikanType.Equals(2) Then
                    '6…還付金額　7…請求金額
                    _ReportInfo.TensuHyo = 7
                Else
                    _ReportInfo.TensuHyo = CInt(Trim($"{RS1!tencd.Value}"))
                End If
            End If
        End If
        RS1.Close()
        RS1 = Nothing

        'ヘッダ情報
        '資格証受給給付名称
        _ReportInfo.資格証受給給付名称 = JigyoInfo.Instance.帳票受給受付文字列
        ' KikanType 1 shows 合計点数 unless TensuHyo is 6; any other type shows 請求金額.
        If _ReportInfo.KikanType = 1 Then
            If _ReportInfo.TensuHyo.Equals(6) Then
                _ReportInfo.点数名称 = "請求金額"
            Else

                _ReportInfo.点数名称 = "合計点数"
            End If
            _ReportInfo.年月名称 = "実診療年月"
        Else
            _ReportInfo.点数名称 = "請求金額"
            _ReportInfo.年月名称 = "施術 年月"


        End If

    End Sub

    Private Sub Setページヘッダー一覧表(xlsReport As GARTENIX.PC.Common.VBPrint10.Xls.XlsReport)
        ' Opens a page on the template's 一覧表 sheet.
        xlsReport.Page.Start("一覧表", "1")
        SetページヘッダーSUB(xlsReport)
    End Sub

    Private Sub Setページヘッダー総件数(xlsReport As GARTENIX.PC.Common.VBPrint10.Xls.XlsReport)
        ' Opens a page on the template's 総件数 sheet.
        xlsReport.Page.Start("総件数", "1")
        SetページヘッダーSUB(xlsReport)
    End Sub

    Private Sub SetページヘッダーSUB(xlsReport As GARTENIX.PC.Common.VBPrint10.Xls.XlsReport)

        'ページヘッダー項目
        '請求年月
        xlsReport.Cell("**請求年月").Value = _ReportInfo.請求年月
        '作成年月日
        xlsReport.Cell("**作成年月日").Value = _ReportInfo.印刷年月日
        'ページ番号
        xlsReport.Cell("**ページ番号").Value = $"{_ReportInfo.ページ番号}"
        ' Incremented for each header, so 20 records give list pages 1 and 2 and the 総件数 sheet
        ' shows 3.
        _ReportInfo.ページ番号 += 1
        '資格証受給給付名称
        xlsReport.Cell("**資格証受給給付名称").Value = _ReportInfo.資格証受給給付名称
        '点数名称
        xlsReport.Cell("**点数名称").Value = _ReportInfo.点数名称
        '年月名称
        xlsReport.Cell("**年月名称").Value = _ReportInfo.年月名称

    End Sub

End Class
