' Exports one billing month of data rows to a fixed-layout CSV, encrypts it, and keeps a plain
' copy for checking. On load, the form reads T_設定 to pick the output folder and to build a fixed
' file name from the settings and the month before the request month. The reference button lets
' the user change only the folder, not the name. The register button counts the matching T_データ
' rows joined to T_基本, then reads them. It writes a header line and one line per row in a layout
' chosen by the setting type. It then encrypts the file under a -C or -S name, renames the plain
' file to a -確認用 name, and stores the folder back in T_設定.
Imports JalviTor.Common.DateMethod.DateMethod
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

''' <summary>
''' Shared state is loPath and loFileNM, set at load and by the folder dialog and read by the
''' export, which builds every output path from them.
''' </summary>
Friend Class Frm_Csv

    '============================================================================
    ' プロジェクト       : 共通モジュール
    ' システム名        : CSV出力用
    '============================================================================

    '-----------------------------------------------------------------------------
    '変数宣言
    '-----------------------------------------------------------------------------

    Private loControlName() As System.Windows.Forms.Control '/*フォームコントロール配列用の変数（テーブルセット用）*/
    ''' <summary>
    ''' Sum of the form's and Frame1's control counts; the array is sized from it.
    ''' </summary>
    Private loCNT As Short '/*フォームコントロール配列用の変数（コントロール数用）*/
    Private locsvFile As String '委任一覧のデータファイル
    ''' <summary>
    ''' Kept without a trailing backslash, because every output path is built as loPath &amp; "\"
    ''' &amp; name.
    ''' </summary>
    Private loPath As String   '/* 出力先のフォルダパス*/
    ''' <summary>
    ''' Set once at load; the folder dialog will not change it, and its first 9 or 10 characters are
    ''' written into the CSV header and data lines.
    ''' </summary>
    Private loFileNM As String   '/*ファイル名*/

    '-----------------------------------------------------------------------------
    ' システム         : 共通モジュール
    ' モジュール名     : CSVファイル出力
    ' 　　　           : print_Csv
    ' 機能             : 画面を閉じる
    '-----------------------------------------------------------------------------
    Private Sub Cmd_End_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_End.Click

        Me.Close()

    End Sub

    '-----------------------------------------------------------------------------
    ' システム         : 共通モジュール
    ' モジュール名     : CSVファイル出力
    ' 　　　           : print_Csv
    ' 返り値           :
    ' 機能説明         : ファイル出力先の指定
    '
    ' 備考             :
    '-----------------------------------------------------------------------------
    Private Sub Cmd_Reference_Click(ByVal Sender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Reference.Click
        Dim loFileNM_Sel As String

        ' The dialog opens on the current folder and fixed name, so the user normally only picks a
        ' folder.
        sfd.FileName = loFileNM
        sfd.InitialDirectory = loPath
        sfd.Filter = "CSVファイル(*.csv)|*.csv"
        sfd.OverwritePrompt = True
        sfd.CheckPathExists = True

        If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
            Txt_Path.Text = sfd.FileName
        Else
            ' Cancel leaves loPath and the text box as they were.
            Exit Sub
        End If
        loFileNM_Sel = System.IO.Path.GetFileName(sfd.FileName)
        ' loPath takes the chosen folder even when the name was changed, so the export goes to the
        ' new folder under the original name.
        loPath = System.IO.Path.GetDirectoryName(sfd.FileName)

        ' Only the folder may change: a different name is reported and the text box is reset to
        ' the new folder plus loFileNM. The export reads loPath and loFileNM, not the text box.
        If loFileNM <> loFileNM_Sel Then
            MsgBox("ＣＳＶファイル名(" & loFileNM & ")は変更できません。")
            Txt_Path.Text = loPath & "\" & loFileNM
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole export in order: settings row, count check, CSV write, encryption, renaming
    ''' of the plain copy, saving of the folder. Any runtime error jumps to Cmd_Reg_Click_Err, which
    ''' closes an open output file and recordset.
    ''' </summary>
    Private Sub Cmd_Reg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Reg.Click
        On Error GoTo Cmd_Reg_Click_Err

        Dim msg As String
        Dim strSQL As String
        Dim Rs_Sh As DAO.Recordset
        Dim FileNo As Short
        Dim FileNo2 As Short
        Dim i As Short
        Dim gengou As String
        Dim gengou_no As String
        Dim gengou_no_date As String
        Dim loIOCount As Short

        Dim hokennameindex As String
        Dim hokennameindex2 As String
        Dim type As Short
        Dim kencd As String
        Dim tencd As String
        Dim no As String
        Dim eda As String
        Dim name As String = ""
        Dim request As Date
        Dim request_0 As Date

        '---------------------------------------
        type = 0
        ' Defaults kept when T_設定 has no row or a field is null; type 0 matches no output case
        ' below, so no lines are written.
        kencd = ""
        tencd = ""
        no = ""
        eda = ""

        Dim gengou_code As Short
        Dim gengou_date As Date
        Dim strName As String = ""

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        gengou = ""


        '-- CSV出力したい保険者で条件を絞る ----------------------------------------------------------

        '-- 請求取込（T_設定）のレコードを取得 -------------------------------------------------------
        strSQL = ""
        ' Only the first row returned from T_設定 is read.
        strSQL = strSQL & "SELECT T_設定.type, " & vbCr
        strSQL = strSQL & "       T_設定.kencd, " & vbCr
        strSQL = strSQL & "       T_設定.tencd, " & vbCr
        strSQL = strSQL & "       T_設定.no, " & vbCr
        strSQL = strSQL & "       T_設定.eda, " & vbCr
        strSQL = strSQL & "       T_設定.name, " & vbCr
        strSQL = strSQL & "       T_設定.request " & vbCr
        strSQL = strSQL & "  FROM T_設定 " & vbCr

        Rs_Sh = gbSess.OpenRecordset(strSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        ' Each field is copied only when it is neither null nor blank; DBNull.ToString gives an
        ' empty string, so for a null field both tests are false and the default stays.
        If Rs_Sh.EOF = False Then
            '種別を判定
            If Not IsDBNull(Rs_Sh.Fields("type").Value) Or Rs_Sh.Fields("type").Value.ToString.Trim <> "" Then
                ' The trimmed text is converted implicitly to Short and selects the output layout
                ' further down.
                type = Trim(Rs_Sh.Fields("type").Value)
            End If
            If Not IsDBNull(Rs_Sh.Fields("kencd").Value) Or Rs_Sh.Fields("kencd").Value.ToString.Trim <> "" Then
                kencd = Trim(Rs_Sh.Fields("kencd").Value)
            End If
            If Not IsDBNull(Rs_Sh.Fields("tencd").Value) Or Rs_Sh.Fields("tencd").Value.ToString.Trim <> "" Then
                tencd = Trim(Rs_Sh.Fields("tencd").Value)
            End If
            If Not IsDBNull(Rs_Sh.Fields("no").Value) Or Rs_Sh.Fields("no").Value.ToString.Trim <> "" Then
                no = Trim(Rs_Sh.Fields("no").Value)
            End If
            If Not IsDBNull(Rs_Sh.Fields("eda").Value) Or Rs_Sh.Fields("eda").Value.ToString.Trim <> "" Then
                eda = Trim(Rs_Sh.Fields("eda").Value)
            End If
            If Not IsDBNull(Rs_Sh.Fields("name").Value) Or Rs_Sh.Fields("name").Value.ToString.Trim <> "" Then
                name = Trim(Rs_Sh.Fields("name").Value)
            End If
            If Not IsDBNull(Rs_Sh.Fields("request").Value) Or Rs_Sh.Fields("request").Value.ToString.Trim <> "" Then
                request = Trim(Rs_Sh.Fields("request").Value)
                ' request_0 is the month before the request month: month 5 gives month 4, and a
                ' January request falls back to December of the year before. It drives the
                ' calendar code and month fields written to the file.
                request_0 = DateAdd(DateInterval.Month, -1, request)
            End If
        End If
        Rs_Sh.Close()
        Rs_Sh = Nothing

        strSQL = ""
        ' Uses the same filters as the main query below (nonzero total and payment, same request),
        ' so the header count equals the number of data lines. loIOCount is a Short, so a count
        ' above 32767 raises an overflow that the error handler reports.
        strSQL = strSQL & "SELECT count(*) As cnt" & vbCr
        strSQL = strSQL & "  FROM T_データ " & vbCr
        strSQL = strSQL & " WHERE T_データ.total <> 0 " & vbCr
        strSQL = strSQL & "   AND T_データ.payment <> 0 " & vbCr
        strSQL = strSQL & "   AND T_データ.request = #" & request & "#" & vbCr
        Rs_Sh = gbSess.OpenRecordset(strSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        If Rs_Sh.Fields("cnt").Value <> 0 Then
            loIOCount = Rs_Sh.Fields("cnt").Value
            Rs_Sh.Close()
            Rs_Sh = Nothing
        Else
            ' The recordset is still open on this path because cmd_markan_sub_exit closes it.
            MsgBox("該当データがありません。", MsgBoxStyle.Information, "該当件数チェック")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            GoTo cmd_markan_sub_exit
        End If

        ' The first two characters of the Japanese-calendar text for request_0 are looked up by
        ' name in T_元号 to get its numeric code.
        gengou = Strings.Left(DateTimeToWarekiKanji(request_0, WarekiKanjiType.Nengetsu), 2)

        strSQL = ""
        strSQL = strSQL & "SELECT code FROM T_元号 WHERE name = '" & gengou & "'" & vbCr

        Rs_Sh = gbSess.OpenRecordset(strSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        If Rs_Sh.EOF = False Then
            gengou_code = Rs_Sh.Fields("code").Value
            ' gengou_no joins that code to characters 2 through 5 of the short Japanese-calendar
            ' number string. With no match in T_元号, gengou_code stays 0 and gengou_no adds nothing
            ' to the header.
            gengou_no = gengou_code & DateTimeToWarekiNumberString(request_0, WarekiNumberStringType.Short).Substring(1, 4)
        End If

        Rs_Sh.Close()
        Rs_Sh = Nothing

        '取得したレコードを元に請求レコードと突き合わせ ------------------------------------------

        strSQL = ""

        '---
        strSQL = strSQL & "SELECT T_基本.name As 氏名, " & vbCr
        ' The left join keeps data rows that have no T_基本 match; their name, birthday, code and
        ' recipient columns come back null.
        strSQL = strSQL & "       T_基本.birthday As 生年月日, " & vbCr
        strSQL = strSQL & "       T_基本.code As 市町村番号, " & vbCr
        strSQL = strSQL & "       T_基本.recipient As 受給NO, " & vbCr
        strSQL = strSQL & "       T_データ.diagnosis As 実診療年月, " & vbCr
        strSQL = strSQL & "       T_データ.total As 合計点数, " & vbCr
        strSQL = strSQL & "       T_データ.payment As 自己負担額, " & vbCr
        strSQL = strSQL & "       T_データ.treatment As 診療科コード, " & vbCr
        strSQL = strSQL & "       T_データ.insurance As 保険区分, " & vbCr
        strSQL = strSQL & "       T_データ.insurance_no As 保険番号, " & vbCr
        strSQL = strSQL & "       T_データ.hospitalization As 入外, " & vbCr
        strSQL = strSQL & "       T_データ.ratio As 割合, " & vbCr
        strSQL = strSQL & "       T_データ.PublicPay1 As 公費1, " & vbCr
        strSQL = strSQL & "       T_データ.PublicPay2 As 公費2 " & vbCr
        strSQL = strSQL & "  FROM T_データ " & vbCr
        strSQL = strSQL & "  LEFT JOIN T_基本 " & vbCr
        strSQL = strSQL & "    ON T_データ.recipient = T_基本.recipient " & vbCr
        strSQL = strSQL & "   AND T_データ.code = T_基本.code " & vbCr
        strSQL = strSQL & " WHERE T_データ.total <> 0 " & vbCr
        strSQL = strSQL & "   AND T_データ.payment <> 0 " & vbCr
        ' The request filter compares text: the CStr form of the stored date against request
        ' converted to a string.
        strSQL = strSQL & "   AND CStr(T_データ.request) = '" & request & "'" & vbCr
        ' Rows come grouped by code and recipient, then by diagnosis and eda, which fixes the line
        ' order in the file.
        strSQL = strSQL & " ORDER BY T_データ.code, T_データ.recipient, T_データ.diagnosis, T_データ.eda"

        Rs_Sh = gbSess.OpenRecordset(strSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        '------実際にファイル出力をする-----------------------------------------------------------------
        Select Case type
            Case 1
                FileNo = FreeFile()
                ' Output mode replaces any existing file of the same name.
                FileOpen(FileNo, loPath & "\" & loFileNM, OpenMode.Output)

                i = 1
                ' Header line: record type 1, gengou_no, the first 10 characters of the file name,
                ' the 事業区分数値 value, the row count from the count query, and the quoted settings
                ' name.
                msg = ""
                'ヘッダーレコード
                msg = msg & "1," & gengou_no & "," & Strings.Left(loFileNM, 10) & "," & String.Format("{0},", JigyoInfo.Instance.事業区分数値) & loIOCount & ",""" & name & """"
                PrintLine(FileNo, msg)

                Do Until Rs_Sh.EOF
                    'データ
                    msg = ""
                    ' Each data line starts with record type 2 and has 19 comma-separated fields,
                    ' including a blank column between 割合 and 合計点数.
                    msg = msg & "2," & Strings.Left(loFileNM, 10) & "," & Rs_Sh.Fields("診療科コード").Value & ","
                    msg = msg & gengou_code & DateTimeToWarekiNumberString(request_0, WarekiNumberStringType.Short).Substring(1, 4) & "," & Rs_Sh.Fields("市町村番号").Value
                    ' 受給NO is zero-padded to 9 digits (123 becomes 000000123), and the name is
                    ' wrapped in double quotes.
                    msg = msg & String.Format(",{0},", JigyoInfo.Instance.事業区分数値) & VB6.Format(Rs_Sh.Fields("受給NO").Value, "000000000") & ",""" & Rs_Sh.Fields("氏名").Value & """"
                    ' The birthday uses the long Japanese-calendar number form, while 実診療年月
                    ' further on uses the short form.
                    msg = msg & "," & DateTimeToWarekiNumberString(Rs_Sh.Fields("生年月日").Value, WarekiNumberStringType.Long)
                    msg = msg & "," & Rs_Sh.Fields("保険区分").Value & "," & Rs_Sh.Fields("保険番号").Value & ","
                    msg = msg & Rs_Sh.Fields("入外").Value & "," & Rs_Sh.Fields("割合").Value & ",," & Rs_Sh.Fields("合計点数").Value
                    msg = msg & "," & Rs_Sh.Fields("自己負担額").Value & "," & DateTimeToWarekiNumberString(Rs_Sh.Fields("実診療年月").Value, WarekiNumberStringType.Short) & ","
                    msg = msg & Rs_Sh.Fields("公費1").Value & "," & Rs_Sh.Fields("公費2").Value
                    PrintLine(FileNo, msg)

                    Rs_Sh.MoveNext()
                Loop
            ' Types 2 to 4 share one layout and differ only in the record type ids and in how much
            ' of the file name is written.
            Case 2, 3, 4
                Dim HansouId As String
                Dim KahiSyubetu As String
                Dim SheetName As String
                Dim SheetId As String

                FileNo = FreeFile()
                FileOpen(FileNo, loPath & "\" & loFileNM, OpenMode.Output)

                i = 1

                HansouId = ""
                KahiSyubetu = ""
                SheetName = ""
                SheetId = ""

                Select Case type
                    Case 2
                        HansouId = "3"
                        SheetId = "4"
                        ' Type 2 names begin with 7 digits, a hyphen and eda, so with no 123 and
                        ' eda 5 the nine characters are 0000123-5. Types 3 and 4 names begin with
                        ' a 10-digit prefix.
                        SheetName = Strings.Left(loFileNM, 9)
                    Case 3
                        HansouId = "5"
                        SheetId = "6"
                        SheetName = Strings.Left(loFileNM, 10)
                    Case 4
                        HansouId = "7"
                        SheetId = "8"
                        SheetName = Strings.Left(loFileNM, 10)
                    Case Else
                        Throw New Exception("想定外")
                End Select


                'パートⅡヘッダーレコード
                msg = ""
                ' Same header as type 1, except that HansouId is the record type and SheetName is
                ' the third field.
                msg = msg & String.Format("{0},", HansouId) & gengou_no & "," & SheetName & "," & String.Format("{0},", JigyoInfo.Instance.事業区分数値) & loIOCount & ",""" & name & """"
                PrintLine(FileNo, msg)

                Do Until Rs_Sh.EOF

                    'パートⅡデータ
                    msg = ""
                    ' Data lines follow type 1 except for the leading SheetId, with the third
                    ' field left empty where type 1 writes 診療科コード; the remaining columns keep the
                    ' same order.
                    msg = msg & String.Format("{0},", SheetId) & SheetName & ",," & gengou_code & DateTimeToWarekiNumberString(request_0, WarekiNumberStringType.Short).Substring(1, 4) & ","
                    msg = msg & Rs_Sh.Fields("市町村番号").Value & String.Format(",{0},", JigyoInfo.Instance.事業区分数値) & VB6.Format(Rs_Sh.Fields("受給NO").Value, "000000000")
                    msg = msg & ",""" & Rs_Sh.Fields("氏名").Value & """"
                    msg = msg & "," & DateTimeToWarekiNumberString(Rs_Sh.Fields("生年月日").Value, WarekiNumberStringType.Long)
                    msg = msg & "," & Rs_Sh.Fields("保険区分").Value & "," & Rs_Sh.Fields("保険番号").Value & ","
                    msg = msg & Rs_Sh.Fields("入外").Value & "," & Rs_Sh.Fields("割合").Value & ",," & Rs_Sh.Fields("合計点数").Value
                    msg = msg & "," & Rs_Sh.Fields("自己負担額").Value & "," & DateTimeToWarekiNumberString(Rs_Sh.Fields("実診療年月").Value, WarekiNumberStringType.Short) & ","
                    msg = msg & Rs_Sh.Fields("公費1").Value & "," & Rs_Sh.Fields("公費2").Value
                    PrintLine(FileNo, msg)

                    Rs_Sh.MoveNext()
                Loop

        End Select

        'パートⅢ（追記請求データの記録）　○対象でない


        '当事業所の専用パートⅡレコードを作成する　○対象でない(非表示)

        FileClose(FileNo)

        '作成した三様式dataを暗号化処理

        'ファイル名の作成
        Dim loFile1 As String
        Dim loFile2 As String
        Dim loTempFile As String
        Dim lowk As String


        ' loFile1 is the plain CSV just written. loTempFile gets a yyyyMMddHHmmss prefix, so
        ' encryption never writes straight over an existing submission file.
        loFile1 = loPath & "\" & loFileNM       '/*出力したファイル*/
        loFile2 = loPath & "\" & Path.GetFileNameWithoutExtension(loFileNM) & "-S" & Path.GetExtension(loFileNM)       '/* 暗号化ファイル*/
        loTempFile = loPath & "\" & Format(Now, "yyyyMMddHHmmss") & loFileNM       '/* 同じ暗号化ファイル名が存在する場合の処理用*/


        ' The submission suffix depends on the business type: -C for K03重度心障 and -S otherwise,
        ' matching the label set at load. A.CSV becomes A-C.CSV or A-S.CSV.
        If JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障 Then
            loFile2 = loPath & "\" & Path.GetFileNameWithoutExtension(loFileNM) & "-C" & Path.GetExtension(loFileNM)       '/* 暗号化ファイル*/

        Else
            loFile2 = loPath & "\" & Path.GetFileNameWithoutExtension(loFileNM) & "-S" & Path.GetExtension(loFileNM)       '/* 暗号化ファイル*/
        End If


        '/*実際に暗号化したファイル名前が既にあれば削除*/
        If System.IO.File.Exists(loFile2) = False Then
            '暗号化を実装
            '要件によって、暗号化方式を選択する
            If (JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障) Then
                'ハイブリッド暗号を使用する
                HybridEncryption.EncryptFile_Hybrid(loFile1, loTempFile)
            Else
                '従来の暗号化を使用する
                EncryptFile(loFile1, loTempFile, "<ENCRYPTION_PASSWORD>")
            End If

            ' Encryption writes under the temporary name and the file is then moved, so loFile2
            ' appears only after encryption has finished.
            File.Move(loTempFile, loFile2)
        Else

            ' Declining keeps the old encrypted file and creates no temporary file.
            If MsgBox("すでに暗号化ファイルが存在しています。" & vbCrLf & "上書きしてもよろしいでしょうか？", MsgBoxStyle.YesNo, "確認") = MsgBoxResult.Yes Then
                '暗号化を実装
                '要件によって、暗号化方式を選択する
                If (JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障) Then
                    'ハイブリッド暗号を使用する
                    HybridEncryption.EncryptFile_Hybrid(loFile1, loTempFile)
                Else
                    '従来の暗号化を使用する
                    EncryptFile(loFile1, loTempFile, "<ENCRYPTION_PASSWORD>")
                End If

                '古い暗号化ファイルは新しいファイルができてから削除する
                File.Delete(loFile2)
                ' File.Move will not replace an existing target, so the old encrypted file is
                ' deleted first, but only after the new one is complete.
                File.Move(loTempFile, loFile2)
            End If
        End If


        '/*元のファイル名前があれば削除する*/
        lowk = loPath & "\" & Path.GetFileNameWithoutExtension(loFileNM) & "-確認用" & Path.GetExtension(loFileNM)       '/* kakunin　ファイル*/
        ' The plain CSV is kept under a -確認用 name for checking. If one exists and the user
        ' declines, the new plain CSV is deleted and the older check file stays.
        If System.IO.File.Exists(lowk) = False Then
            File.Move(loFile1, lowk)         '/*元のが無かったら名前変更して保存*/

        Else

            If MsgBox("すでに確認用ファイルが存在しています。" & vbCrLf & "上書きしてもよろしいでしょうか？", MsgBoxStyle.YesNo, "確認") = MsgBoxResult.Yes Then
                File.Delete(lowk)
                File.Move(loFile1, lowk)
            Else
                File.Delete(loFile1)
            End If


        End If


        '出力先を記録する
        gbSess.Execute("update T_設定 set path = '" & Replace(loPath, "'", "''") & "';")

        ' By this point the folder has been stored in every row of T_設定, since the update has no
        ' WHERE clause, with single quotes doubled for the SQL literal.
        msg = ""
        msg = msg & "ＣＳＶ出力終了しました。" & vbCr

        MsgBox(msg, MsgBoxStyle.Information, "処理確認")

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

cmd_markan_sub_exit:
        ' Both the normal end and the no-data exit close the recordset here.
        Rs_Sh.Close()
        Rs_Sh = Nothing

        '終了
        Exit Sub
        '----------------------------------------------------------------------------------------------

Cmd_Reg_Click_Err:

        '開いたままの出力ファイルとレコードセットを閉じる
        If FileNo <> 0 Then FileClose(FileNo)
        ' Rs_Sh is set to Nothing after each close, so a non-Nothing value here means a recordset
        ' is still open.
        If Not Rs_Sh Is Nothing Then Rs_Sh.Close()

        Select Case Err.Number
            '容量不足
            Case 61

                ' Error 61 is the Visual Basic disk-full error; the message names the folder
                ' list's path.
                MsgBox(Dir_csv.Path & "の容量が不足しています。" & vbCrLf & "不要なものを削除してください。", MsgBoxStyle.Exclamation, "ﾒｯｾｰｼﾞ")

            Case Else

                ' Any other error shows its number and description; only the file and recordset
                ' are closed, and partly written files are left in place.
                MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "エラー")

        End Select

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub

    '-----------------------------------------------------------------------------
    ' システム         : 日レセ委任一覧
    ' モジュール名     : ファイル名チェック
    ' 　　　           : lofncCheckFile
    ' 機能             : ファイル名チェック
    ' 返り値           : YES/NO
    ' 機能説明         : ファイルの有無確認
    '
    ' 　　　           : 指定したファイルの存在を確認する（パス付のみ）。
    '                  : 存在した場合、ファイルを削除する
    '
    ' 備考             :
    '-----------------------------------------------------------------------------
    Private Function lofncCheckFile(ByRef FileName As String, ByRef MsgFlg As Boolean) As Object

        ' Returns True when the output folder is usable. It checks the drive of FileName through
        ' Scripting.FileSystemObject, then checks loPath and offers to create it, or else deletes
        ' an existing FileName. It returns False when the drive is not ready, or when the folder
        ' is missing and the user declines or MsgFlg is False.
        Dim MyObject As Object
        Dim fs As String
        Dim drv As Object
        Dim msg As String

        lofncCheckFile = False

        'ドライブの存在チェック
        MyObject = CreateObject("Scripting.FileSystemObject")
        ' GetAbsolutePathName resolves a relative FileName against the current directory before
        ' the drive name is taken.
        drv = MyObject.GetDrive(MyObject.GetDriveName(MyObject.GetAbsolutePathName(FileName)))
        Select Case drv.IsReady
            Case False
                If MsgFlg = True Then    'メッセージ表示する？
                    msg = ""
                    msg = msg & "出力先が見つかりません。" & vbCr
                    MsgBox(msg, MsgBoxStyle.Exclamation, "処理確認")
                    drv = Nothing
                    MyObject = Nothing
                End If

            Case Else
                drv = Nothing

                'フォルダチェック
                If (loPath = "") Or (Dir(loPath, FileAttribute.Directory) = "") Then
                    ' The folder test uses loPath, not the folder of FileName; with MsgFlg False a
                    ' missing folder returns False without asking.
                    If MsgFlg = True Then    'メッセージ表示する？
                        msg = ""
                        msg = msg & "出力先が見つかりません。" & vbCr
                        msg = msg & "フォルダを作成しますか？" & vbCr
                        If MsgBox(msg, MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "処理確認") = MsgBoxResult.Yes Then
                            ' After MkDir the function returns True without deleting FileName,
                            ' since a newly made folder holds no files.
                            MkDir(loPath)
                            lofncCheckFile = True    'しれっとフォルダが存在している状態にする。。。
                        End If
                    End If
                Else
                    'はじめにファイル名を取得
                    If Dir(FileName, FileAttribute.Normal) <> "" Then
                        ' An existing file at FileName is removed so that the next write starts
                        ' fresh.
                        Kill(FileName)
                    End If
                    MyObject = Nothing
                    lofncCheckFile = True
                End If

        End Select

    End Function

    '-----------------------------------------------------------------------------
    ' システム         : 日レセ委任一覧
    ' モジュール名     : CSVファイル出力
    ' 　　　           : print_Csv
    ' 機能             : フォルダキーに連動する
    ' 返り値           :
    ' 機能説明         :
    '
    ' 備考             :
    '-----------------------------------------------------------------------------
    Private Sub Dir_csv_Change(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Dir_csv.Change

        Dim drv As Object

        drv = Me

        ' Only the text box follows the folder list; loPath is not changed here, so the export
        ' target stays as set at load or by the dialog.
        Txt_Path.Text = Dir_csv.Path


    End Sub

    '-----------------------------------------------------------------------------
    ' システム         : 日レセ委任一覧
    ' モジュール名     : CSVファイル出力、
    ' 　　　           : print_Csv
    ' 機能             : ドライブキーに連動する
    ' 返り値           :
    ' 機能説明         :
    '
    ' 備考             :
    '-----------------------------------------------------------------------------
    Private Sub Drv_csv_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Drv_csv.SelectedIndexChanged

        On Error GoTo DrvCsv_Change_Err

        ' Changing the drive moves the folder list to that drive, and the folder list's Change
        ' handler then updates the text box.
        Dir_csv.Path = Drv_csv.Drive   'ディレクトリの設定
        Exit Sub

DrvCsv_Change_Err:

        Select Case Err.Number

            '無効なパス
            Case 68
                MsgBox("出力先が見つかりません。", MsgBoxStyle.Exclamation, "処理確認")
                ' Error 68 (device unavailable) resets the drive list to the folder list's path,
                ' and Resume Next continues after the failed assignment.
                Drv_csv.Drive = Dir_csv.Path
                Resume Next

            Case Else
                MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "エラー")

        End Select

    End Sub
    Private Function lofncInputCheck() As Boolean

        Dim msg As String
        Dim strSQL As String   'ＳＱＬ
        Dim i As Short

        ' Nothing runs between this assignment and the final one, so the function always returns
        ' True.
        lofncInputCheck = False

        msg = ""

        '正常処理
        lofncInputCheck = True

    End Function
    Private Sub Frm_Csv_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        '[Enter]→[TAB]と認識させる
        If KeyCode = System.Windows.Forms.Keys.Enter Then
            ' losubNextfocus gets the array and count filled at load to choose the next control.
            Call losubNextfocus(Me, loControlName, loCNT)
        End If

    End Sub

    Private Sub Frm_Csv_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo Form_Load_Err

        Dim strSQL As String
        Dim Rs_Sh As DAO.Recordset
        Dim strPath As String
        Dim strTextPath As String
        Dim i As Short

        '子請求データCSV出力画面load
        'ファイル名は事業所コード-保険者区分・保険者番号-保険者枝番号-請求年月

        '/* フォームコントロール配列用の変数（コントロール数用）に値を格納する*/
        ' VB6 の Controls はフレーム内も含んでいたので、Frame1 の分も数えて TabIndex で並べる
        loCNT = Me.Controls.Count + Frame1.Controls.Count
        ' ReDim gives indexes 0 to loCNT, one slot more than the number of controls.
        ReDim loControlName(loCNT)

        losubControlmember(Me, loControlName)
        losubControlmember(Frame1, loControlName)

        If (JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障) Then
            Label1.Text = "(指定ファイル名)-C.csv が提出用のファイルです。"
        Else
            Label1.Text = "(指定ファイル名)-S.csv が提出用のファイルです。"
        End If
        '---------------------------------------------------------------------
        '事業所情報を取得
        '---------------------------------------------------------------------
        strSQL = ""
        strSQL = strSQL & "SELECT * FROM T_設定 " & vbCr

        Rs_Sh = gbSess.OpenRecordset(strSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        If Rs_Sh.EOF = False Then
            ' A stored path is used as it stands, and a null or empty path falls back to the desktop.
            If Not IsDBNull(Rs_Sh.Fields("path").Value) AndAlso Rs_Sh.Fields("path").Value.ToString.Trim <> "" Then
                strPath = Trim(Rs_Sh.Fields("path").Value)
            Else
                strPath = My.Computer.FileSystem.SpecialDirectories.Desktop
            End If
            strTextPath = strPath
            loPath = strTextPath
            ' Types 1, 3 and 4 build the name from Kencd (2 digits), tencd and no (7 digits):
            ' Kencd 7, tencd 1 and no 123 give 0710000123, the 10-character prefix Cmd_Reg writes
            ' when tencd is one character. Then come the 事業区分数値 value, the month before request
            ' from the second character of its short number string, and .CSV.
            If Rs_Sh.Fields("type").Value = 1 Or Rs_Sh.Fields("type").Value = 3 Or Rs_Sh.Fields("type").Value = 4 Then
                'CSVファイル名
                loFileNM = ""

                'データ部の出力
                loFileNM = loFileNM & VB6.Format(Rs_Sh.Fields("Kencd").Value, "00") & ""    '8
                loFileNM = loFileNM & Rs_Sh.Fields("tencd").Value & ""    '9
                loFileNM = loFileNM & VB6.Format(Rs_Sh.Fields("no").Value, "0000000") & "-" _
                & String.Format("{0}-", JigyoInfo.Instance.事業区分数値) _
                & DateTimeToWarekiNumberString(DateAdd(DateInterval.Month, -1, Rs_Sh.Fields("request").Value), WarekiNumberStringType.Short).Substring(1) & ".CSV"    '9
            Else
                'CSVファイル名
                loFileNM = ""

                'データ部の出力
                loFileNM = loFileNM & VB6.Format(Rs_Sh.Fields("no").Value, "0000000") & "-"    '9
                ' Type 2 and any other type start with no padded to 7 digits, a hyphen and eda
                ' instead of Kencd and tencd.
                loFileNM = loFileNM & Rs_Sh.Fields("eda").Value
                loFileNM = loFileNM & String.Format("-{0}-", JigyoInfo.Instance.事業区分数値) _
                & DateTimeToWarekiNumberString(DateAdd(DateInterval.Month, -1, Rs_Sh.Fields("request").Value), WarekiNumberStringType.Short).Substring(1) & ".CSV"    '9
            End If

            ' If T_設定 has no row, loPath and loFileNM stay unset and the text box keeps its
            ' design-time text.
            Txt_Path.Text = strTextPath & "\" & loFileNM
        End If

        Rs_Sh.Close()
        Rs_Sh = Nothing

        ' KeyPreview lets Frm_Csv_KeyDown see Enter pressed in any child control.
        KeyPreview = True

        '終了
        Exit Sub
        '---------------------------------------------
Form_Load_Err:

        Select Case Err.Number
            'ドライブが間違っている場合の処理
            Case 68
                ' Error 68 means the stored drive is not ready. The message appears only before
                ' the first retry; after that strPath steps through the Drv_csv drive entries, and
                ' Resume re-runs the statement that raised the error.
                If i = 0 Then
                    MsgBox(strPath & "のﾃﾞﾊﾞｲｽが準備されていません。" & vbCrLf & "準備ができたら「OK」を押してください。", MsgBoxStyle.Exclamation, "ﾒｯｾｰｼﾞ")
                End If
                strPath = Drv_csv.Items(i) & "\"
                i = i + 1
                Resume
            Case Else
                MsgBox("予期せぬエラーです。" & vbCrLf & "エラーコード：" & Str(Err.Number) & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "エラー")

        End Select

    End Sub

    Private Sub txt_Path_Enter(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles Txt_Path.Enter

        ' Entering the path box selects its whole text.
        Txt_Path.SelectionStart = 0
        Txt_Path.SelectionLength = Len(Txt_Path.Text)

    End Sub


    'AESを使った暗号に使用するキーとIVは、パスワードから生成する
    '使用するアルゴリズムによって、KeySizeとBlockSizeを調整する
    Private Shared Sub GenerateKeyFromPassword(ByVal password As String, ByVal keySize As Integer, ByRef key As Byte(), ByVal blockSize As Integer, ByRef iv As Byte())
        'ソルトを作成する
        Dim salt As Byte() = System.Text.Encoding.UTF8.GetBytes("saltは必ず8バイト以上")
        'Rfc2898DeriveBytesオブジェクトを作成する
        Dim deriveBytes As Rfc2898DeriveBytes = New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt)
        '反復処理回数を指定する デフォルトで1000回
        deriveBytes.IterationCount = 1000
        '秘密鍵を生成する
        key = deriveBytes.GetBytes(keySize \ 8)
        'Initialization Vectorを生成する
        iv = deriveBytes.GetBytes(blockSize \ 8)
    End Sub

    ''' <summary>
    ''' Encrypts sourceFile into destFile with AES through RijndaelManaged, which defaults to a
    ''' 256-bit key and 128-bit blocks. GenerateKeyFromPassword takes the 32-byte key and then the
    ''' 16-byte IV in order from one PBKDF2 stream with a fixed salt and 1000 iterations. The same
    ''' password therefore always yields the same key and IV, so the reader can derive them again.
    ''' </summary>
    Public Shared Sub EncryptFile(ByVal sourceFile As String, ByVal destFile As String, ByVal password As String)
        'AESマネージオブジェクトを作成する
        Dim aes As RijndaelManaged = New RijndaelManaged()
        Dim key As Byte()
        Dim iv As Byte()
        '秘密鍵とInitialization Vectorを生成する
        GenerateKeyFromPassword(password, aes.KeySize, key, aes.BlockSize, iv)
        aes.Key = key
        aes.IV = iv

        '出力ファイルを開く
        Dim outFs As FileStream = New FileStream(destFile, FileMode.Create, FileAccess.Write)
        '暗号化オブジェクトの作成
        Dim encrypto As ICryptoTransform = aes.CreateEncryptor()

        ' Bytes written to cs are encrypted in CBC mode and passed on to outFs.
        Dim cs As CryptoStream = New CryptoStream(outFs, encrypto, CryptoStreamMode.Write)
        '入力ファイルを開く
        Dim inFs As FileStream = New FileStream(sourceFile, FileMode.Open, FileAccess.Read)

        '入力ファイルの内容を読み込んで暗号化し、書き込む
        Dim data(1023) As Byte


        While True
            ' Reads up to 1024 bytes at a time; Read returns 0 only at end of file, which ends the
            ' loop.
            Dim len As Integer = inFs.Read(data, 0, data.Length)

            If len = 0 Then
                Exit While
            End If

            cs.Write(data, 0, len)
        End While
        '閉じる

        inFs.Close()
        ' Closing cs writes the last block with PKCS7 padding, so the output is the input rounded
        ' up to the next 16 bytes, plus a full extra block when the input is already a multiple:
        ' 1000 bytes give 1008 and 1024 give 1040.
        cs.Close()
        encrypto.Dispose()
        outFs.Close()

    End Sub

End Class
