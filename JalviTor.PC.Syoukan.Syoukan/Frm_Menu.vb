' Main menu form that hides itself while a chosen sub-form runs modally and shows itself again
' when that form closes. It also checks the single settings row before data entry, builds the
' filtered query for the list report, and checks a submission CSV line by line into a text log. On
' load it applies the theme for the current business type and adds missing era rows. For one
' business type it also asks once for the encryption mode and greys out the buttons that mode
' excludes. The CSV check relies on form-level fields: losubFdChk sets the file name, billing date
' and parsed field slots, then lofncStrCheck and losubErrlog read and change them, so losubFdChk
' must run first.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports JalviTor.Common.DateMethod
Friend Class Frm_Menu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Field slots of the CSV line being checked, indexes 0 to 21. The parser fills slot 0 and then
    ''' jumps to slot 2, so slot 1 is never written by it. A header line fills slots 2 to 6 and a
    ''' detail line fills slots 2 to 19.
    ''' </summary>
    Dim loString(21) As String
    ''' <summary>
    ''' Set from header slots 3 and 6 joined by a comma once a header has exactly six fields.
    ''' </summary>
    Dim loKikanno As String
    ''' <summary>
    ''' Error flag for the current line. losubFdChk clears it before each line, and losubErrlog
    ''' reads it to label an entry as an error rather than a warning.
    ''' </summary>
    Dim loRErrFlg As Boolean
    ''' <summary>
    ''' Whole-run flag that losubFdChk clears before reading. While it is False, the next
    ''' losubErrlog call deletes the old log and writes the title lines; that call then sets it to
    ''' True. losubFdChk reads it at the end to choose the result message.
    ''' </summary>
    Dim loAErrFlg As Boolean
    ''' <summary>
    ''' Warning flag for the current line, cleared before each line is read.
    ''' </summary>
    Dim loWFlg As Boolean
    ''' <summary>
    ''' Timestamp captured by losubErrlog on the first log write of a run only.
    ''' </summary>
    Dim loYMDHNS As String
    ''' <summary>
    ''' Starts as the folder picked in the dialog, then becomes that folder plus the expected CSV
    ''' file name.
    ''' </summary>
    Dim loPath As String
    ''' <summary>
    ''' Expected CSV file name built from the settings row. It names the log file and starts every
    ''' log entry.
    ''' </summary>
    Dim loFileNM As String
    ''' <summary>
    ''' Raw text of the line being checked; kind-1 log entries append it unchanged.
    ''' </summary>
    Dim loRec As String
    ''' <summary>
    ''' Detail count declared in header slot 5, compared with loRCnt after the whole file is read.
    ''' </summary>
    Dim loGyoCnt As Integer
    Dim loFileName As String
    ''' <summary>
    ''' Number of lines read minus one, so that it equals the number of detail lines.
    ''' </summary>
    Dim loRCnt As Integer
    ''' <summary>
    ''' Full path of the error log, opened in Notepad when the check finds anything.
    ''' </summary>
    Dim loErrLogPass As String
    ''' <summary>
    ''' Billing month taken from the settings field request; lofncStrCheck derives its month limits
    ''' from it.
    ''' </summary>
    Dim loHouYmd As Date

    ''' <summary>
    ''' Keeps the menu hidden while the sub-form is open. Disposing the default instance means the
    ''' next click builds a fresh form instead of reusing old state; the other button handlers
    ''' follow the same pattern.
    ''' </summary>
    Private Sub Cmd_Csv_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Csv.Click
        Me.Hide()
        Frm_Csv.ShowDialog()
        Frm_Csv.Dispose()
        Me.Show()
    End Sub

    Private Sub Cmd_Demand_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Demand.Click
        Me.Hide()
        Frm_Demand.ShowDialog()
        Frm_Demand.Dispose()
        Me.Show()
    End Sub

    Private Sub Cmd_End_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_End.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the municipality and version update first, then checks the first settings row. The
    ''' entry form opens only when every required setting is present; each missing group shows its
    ''' own message, so one click can show several boxes.
    ''' </summary>
    Private Sub Cmd_Entry_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Entry.Click
        Dim wkRS As DAO.Recordset
        Dim wkSQL As String
        Dim wkErr As Boolean = False

        'Add start 2011/03/28
        '最終行追加処理
        GappeiAdd()

        'Add end

        '*******2015/07/27 追加*******

        'Record設定
        wkRS = gbSess.OpenRecordset("SELECT * FROM T_設定", , , )
        ' Only the first row of T_設定 is examined; the settings are treated as one row.
        With wkRS
            If Not .EOF Then
                '請求月
                If (IsDBNull(.Fields("request").Value)) Or (.Fields("request").Value.ToString.Trim = "") Then
                    wkSQL = ""
                    wkSQL = wkSQL & "請求月更新機能にて、請求月を設定してください。" & vbCr
                    MsgBox(wkSQL, vbExclamation, "処理確認")
                    wkErr = True
                End If

                '保険種別
                If (IsDBNull(.Fields("type").Value)) Or (.Fields("type").Value.ToString.Trim = "") _
                Or (IsDBNull(.Fields("no").Value)) Or (.Fields("no").Value.ToString.Trim = "") _
                Or (IsDBNull(.Fields("name").Value)) Or (.Fields("name").Value.ToString.Trim = "") _
                Or (IsDBNull(.Fields("insurance").Value)) Or (.Fields("insurance").Value.ToString.Trim = "") Then
                    wkSQL = ""
                    wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                    MsgBox(wkSQL, vbExclamation, "処理確認")
                    wkErr = True
                ElseIf (.Fields("type").Value = 1) Or (.Fields("type").Value = 3) Or (.Fields("type").Value = 4) Then

                    '請求形態(1 or 3 or 4)が年金or年金なし

                    If (IsDBNull(.Fields("kencd").Value)) Or (.Fields("kencd").Value.ToString.Trim = "") _
                    Or ((IsDBNull(.Fields("tencd").Value)) OrElse (Trim(.Fields("tencd").Value) = "")) Then
                        wkSQL = ""
                        wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                        MsgBox(wkSQL, vbExclamation, "処理確認")
                        wkErr = True
                    End If
                ' Type 2 needs eda instead, which the other branch of the CSV file name uses. For
                ' example, type 2 with a blank eda shows the settings message and sets wkErr, so
                ' the entry form is not opened.
                ElseIf .Fields("type").Value = 2 Then
                    '請求形態2(医療)

                    If (IsDBNull(.Fields("eda").Value)) Or (.Fields("eda").Value.ToString.Trim = "") Then
                        wkSQL = ""
                        wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                        MsgBox(wkSQL, vbExclamation, "処理確認")
                        wkErr = True
                    End If

                End If
            Else
                ' With no settings row at all, both required actions go into a single message box.
                wkSQL = ""
                wkSQL = wkSQL & "請求月更新機能にて、請求月を設定してください。" & vbCr
                wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                MsgBox(wkSQL, vbExclamation, "処理確認")
                wkErr = True
            End If
        End With
        ' Closed before the entry form opens, so no settings recordset stays open while that form
        ' runs.
        wkRS.Close()
        wkRS = Nothing

        If wkErr = False Then
            Me.Hide()
            Frm_Entry.ShowDialog()
            Frm_Entry.Dispose()
            Me.Show()
        End If
    End Sub

    Private Sub Cmd_Est_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Est.Click
        Me.Hide()
        Frm_Est.ShowDialog()
        Frm_Est.Dispose()
        Me.Show()
    End Sub
    Private Sub Cmd_Enc_Click(sender As Object, e As EventArgs) Handles Cmd_Enc.Click
        Me.Hide()
        Frm_Enc.ShowDialog()
        Frm_Enc.Dispose()
        Me.Show()
    End Sub

    ''' <summary>
    ''' The caption of this button is set at load time from the business-type information.
    ''' </summary>
    Private Sub Cmd_fdChk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_fdChk.Click

        losubFdChk()

    End Sub

    Private Sub Cmd_Report_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Report.Click

        losubPrint()
    End Sub

    ''' <summary>
    ''' Reads the billing month into gbRequest and keeps the previous value when the field is blank.
    ''' It then queries the billing rows of that month whose points and payment are both non-zero,
    ''' with names taken from the lookup tables. If no row matches it shows a notice and stops.
    ''' Otherwise the query text goes to the list report through gbSQL.
    ''' </summary>
    Private Sub losubPrint()
        Dim wkSQL As String
        Dim wkRS As DAO.Recordset

        wkSQL = ""
        wkSQL = wkSQL & "SELECT request FROM T_設定 " & vbCr
        wkRS = gbSess.OpenRecordset(wkSQL)
        With wkRS
            If Not .EOF Then
                ' The global is overwritten only by a non-blank month; a blank or missing value
                ' leaves whatever gbRequest already held.
                If (Not IsDBNull(.Fields("request").Value)) AndAlso Not (.Fields("request").Value.ToString.Trim = "") Then
                    gbRequest = Trim(.Fields("request").Value)
                End If
            End If
        End With
        wkRS.Close()
        wkRS = Nothing

        wkSQL = ""
        wkSQL = wkSQL & "SELECT T_基本.name As 氏名, " & vbCr
        wkSQL = wkSQL & "       T_基本.birthday As 生年月日, " & vbCr
        wkSQL = wkSQL & "       T_市町村.name As 市町村, " & vbCr
        wkSQL = wkSQL & "       T_基本.recipient As 受給NO, " & vbCr
        wkSQL = wkSQL & "       T_保険種別.name As 保険, " & vbCr
        wkSQL = wkSQL & "       T_データ.insurance_no As 保険番号, " & vbCr
        wkSQL = wkSQL & "       T_入外区分.name As 入外, " & vbCr
        wkSQL = wkSQL & "       T_割合.name As 割合, " & vbCr
        wkSQL = wkSQL & "       T_データ.diagnosis As 実診療年月, " & vbCr
        wkSQL = wkSQL & "       T_データ.total As 合計点数, " & vbCr 'Change 2011/03/25
        wkSQL = wkSQL & "       T_データ.payment As 自己負担額, " & vbCr
        wkSQL = wkSQL & "       T_診療科.name As 診療科, " & vbCr
        wkSQL = wkSQL & "       T_データ.PublicPay1 As 公費1, " & vbCr
        wkSQL = wkSQL & "       T_データ.PublicPay2 As 公費2  " & vbCr
        ' Access SQL needs each LEFT JOIN after the first nested in its own parentheses, which is
        ' why the FROM clause opens five of them.
        wkSQL = wkSQL & "  FROM (((((T_データ " & vbCr
        wkSQL = wkSQL & "  LEFT JOIN T_基本 " & vbCr
        wkSQL = wkSQL & "    ON T_データ.recipient = T_基本.recipient " & vbCr
        wkSQL = wkSQL & "   AND T_データ.code = T_基本.code) " & vbCr
        wkSQL = wkSQL & "  LEFT JOIN T_診療科 " & vbCr
        wkSQL = wkSQL & "    ON T_データ.treatment = T_診療科.code) " & vbCr
        wkSQL = wkSQL & "  LEFT JOIN T_入外区分 " & vbCr
        wkSQL = wkSQL & "    ON T_データ.hospitalization = T_入外区分.code) " & vbCr
        wkSQL = wkSQL & "  LEFT JOIN T_保険種別 " & vbCr
        wkSQL = wkSQL & "    ON T_データ.insurance = T_保険種別.code) " & vbCr
        wkSQL = wkSQL & "  LEFT JOIN T_割合 " & vbCr
        wkSQL = wkSQL & "    ON T_データ.ratio = T_割合.code) " & vbCr
        wkSQL = wkSQL & "  LEFT  JOIN T_市町村 " & vbCr
        ' The municipality code in T_基本 is compared as text, so the numeric master code is
        ' converted with CStr before matching.
        wkSQL = wkSQL & "    ON T_基本.code = CStr(T_市町村.code) " & vbCr
        wkSQL = wkSQL & " WHERE T_データ.total <> 0 " & vbCr
        wkSQL = wkSQL & "   AND T_データ.payment <> 0 " & vbCr
        ' Single quotes in the month are doubled so that the value stays inside the SQL string
        ' literal.
        wkSQL = wkSQL & "   AND CStr(T_データ.request) = '" & Replace(gbRequest, "'", "''") & "'" & vbCr
        wkSQL = wkSQL & " ORDER BY T_データ.code, T_データ.recipient, T_データ.diagnosis, T_データ.eda"

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        wkRS = gbSess.OpenRecordset(wkSQL)
        With wkRS
            ' Opening the recordset is only a way to see whether anything matches; gbSQL is stored
            ' even when nothing does.
            If .EOF Then
                MsgBox("該当データがありません。", vbInformation, "該当件数チェック")
                gbSQL = wkSQL
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                Exit Sub
            End If
        End With

        gbSQL = wkSQL

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        wkRS.Close()
        wkRS = Nothing

        'Report Execution
        Dim report As New REP_ITIRAN_VB(New REP_ITIRAN_VB.InputCondition With {
                                            .SQL = gbSQL
                                                })
        report.RunReport()
    End Sub

    ''' <summary>
    ''' Applies the theme colour, system name, check-button caption and encryption-button visibility
    ''' for the business type, and makes sure the newest era exists. For the K03 type it settles the
    ''' encryption mode and button states. It then checks the settings row as Cmd_Entry_Click does,
    ''' but only shows warnings, and it shows the program and database versions.
    ''' </summary>
    Private Sub Frm_Menu_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim wkRS As DAO.Recordset
        Dim wkSQL As String

        '事業区分に応じた画面文言の設定
        Label1.BackColor = JigyoInfo.Instance.テーマカラー
        Label2.BackColor = JigyoInfo.Instance.テーマカラー
        Label2.Text = JigyoInfo.Instance.システム名
        Cmd_fdChk.Text = JigyoInfo.Instance.FDチェックボタン名
        Cmd_Enc.Visible = JigyoInfo.Instance.暗号化ボタン可視化

        ' 令和対応
        GengoAdd()

        ' The encryption setup runs only for this business type; both called methods also check
        ' the type themselves and return for any other type.
        If JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障 Then
            '暗号化処理フラグ設定
            Set_EncryptionFlg()

            '暗号処理有無による各項目表示可不可判定
            Encryption_Mode()
        End If

        wkRS = gbSess.OpenRecordset("SELECT * FROM T_設定")
        Dim DBrunningMode As DAO.Recordset
        DBrunningMode = gbSess.OpenRecordset("SELECT * FROM T_暗号化")
        ' In encryption-only mode the entry, report and CSV buttons are disabled, so the settings
        ' warnings are skipped. Only the first row of T_暗号化 is read.
        If DBrunningMode.Fields("EncFlg").Value = Mod_Main.Enum_EncryptionMode.暗号化のみ Then
            '処理なし
        Else
            '*******2015/07/27 追加*******
            With wkRS
                If Not .EOF Then
                    If (IsDBNull(.Fields("request").Value)) Or (.Fields("request").Value.ToString.Trim = "") Then
                        wkSQL = ""
                        wkSQL = wkSQL & "請求月更新機能にて、請求月を設定してください。" & vbCr
                        MsgBox(wkSQL, vbExclamation, "処理確認")
                    End If

                    '保険種別
                    If (IsDBNull(.Fields("type").Value)) Or (.Fields("type").Value.ToString.Trim = "") _
                    Or (IsDBNull(.Fields("no").Value)) Or (.Fields("no").Value.ToString.Trim = "") _
                    Or (IsDBNull(.Fields("name").Value)) Or (.Fields("name").Value.ToString.Trim = "") _
                    Or (IsDBNull(.Fields("insurance").Value)) Or (.Fields("insurance").Value.ToString.Trim = "") Then
                        wkSQL = ""
                        wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                        MsgBox(wkSQL, vbExclamation, "処理確認")
                    ElseIf (.Fields("type").Value = 1) Or (.Fields("type").Value = 3) Or (.Fields("type").Value = 4) Then

                        '請求形態(1 or 3 or 4)が年金or年金なし

                        If (IsDBNull(.Fields("kencd").Value)) Or (.Fields("kencd").Value.ToString.Trim = "") _
                        Or ((IsDBNull(.Fields("tencd").Value)) OrElse (Trim(.Fields("tencd").Value) = "")) Then
                            wkSQL = ""
                            wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                            MsgBox(wkSQL, vbExclamation, "処理確認")
                        End If

                    ElseIf .Fields("type").Value = 2 Then
                        '請求形態2(医療)

                        If (IsDBNull(.Fields("eda").Value)) Or (.Fields("eda").Value.ToString.Trim = "") Then
                            wkSQL = ""
                            wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                            MsgBox(wkSQL, vbExclamation, "処理確認")
                        End If

                    End If
                Else
                    wkSQL = ""
                    wkSQL = wkSQL & "請求月更新機能にて、請求月を設定してください。" & vbCr
                    wkSQL = wkSQL & "設定機能にて、項目を設定してください。" & vbCr
                    MsgBox(wkSQL, vbExclamation, "処理確認")
                End If
            End With
        End If

        Dim wkVer As Object

        ' Without a stored Ver, the label shows an empty database version.
        wkVer = "" '2013/10/28 Add
        With wkRS
            If Not .EOF Then
                If (IsDBNull(.Fields("Ver").Value)) Or (.Fields("Ver").Value.ToString.Trim = "") Then
                Else
                    ' The stored value is formatted with one decimal place, so a stored 4 shows as
                    ' Ver.4.0.
                    wkVer = "Ver." & VB6.Format(Trim(.Fields("Ver").Value), "#.0")
                End If
            End If
        End With
        lbl_Ver.Text = String.Format("システム Ver{0}（データベース {1}）", My.Application.Info.Version, wkVer)

        wkRS.Close()
        DBrunningMode.Close()

        wkRS = Nothing
        DBrunningMode = Nothing
    End Sub

    ''' <summary>
    ''' Closing the menu for any reason calls the disconnect routine.
    ''' </summary>
    Private Sub Frm_Menu_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

        Call lofncDisConnect()
    End Sub

    ''' <summary>
    ''' Keeps the municipality master and the version number in step. Each block adds or renames
    ''' rows only when the row count or content calls for it, and each stamps T_設定.Ver. The last
    ''' step always sets Ver to 4, so that value stands after every call.
    ''' </summary>
    Private Sub GappeiAdd()
        Dim wkRS As DAO.Recordset
        Dim wkSQL As String
        Dim wkRS_S As DAO.Recordset = Nothing

        '市町村マスタ
        wkSQL = ""
        wkSQL = wkSQL & "SELECT * FROM T_市町村 "
        wkRS = gbSess.OpenRecordset(wkSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' A DAO dynaset's RecordCount counts only the records visited so far, so moving to the
        ' last record makes the counts below reliable.
        wkRS.MoveLast()
        With wkRS
            ' A table of 49 rows gains codes 50 and 51. Rows added through this recordset raise
            ' its RecordCount to 51, so the later block also adds code 52 in the same call.
            If .RecordCount = 49 Then
                .AddNew()
                .Fields("code").Value = 50
                .Fields("name").Value = "屋久島町"
                .Update()
                .AddNew()
                .Fields("code").Value = 51
                .Fields("name").Value = "南九州市"
                .Update()

                ' Each version stamp edits the first settings row, and the recordset is closed
                ' right away before wkRS_S is reused.
                wkRS_S = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenDynaset)
                With wkRS_S
                    .Edit()
                    .Fields("Ver").Value = 1.01
                    .Update()
                    .Close()
                End With
            End If
        End With

        ' Moves back to the first row because the additions and MoveLast above left the cursor
        ' elsewhere.
        wkRS.MoveFirst()

        '伊佐市
        With wkRS
            ' Scans for code 6, renames that row on every call even when the name is already
            ' correct, stamps the version, and stops at the first match.
            While wkRS.EOF = False
                If .Fields("code").Value = 6 Then
                    .Edit()
                    .Fields("name").Value = "伊佐市"
                    .Update()

                    wkRS_S = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenDynaset)
                    With wkRS_S
                        .Edit()
                        .Fields("Ver").Value = 1.11
                        .Update()
                        .Close()
                    End With

                    Exit While
                End If

                wkRS.MoveNext()
            End While

        End With

        ' Starts again from the top; this block uses only RecordCount, not a position.
        wkRS.MoveFirst()

        '姶良市
        With wkRS
            ' Adds code 52 only when exactly 51 rows exist, so a table that already has it is left
            ' alone.
            If .RecordCount = 51 Then
                '６１１CSV用対応
                .AddNew()
                .Fields("code").Value = 52
                .Fields("name").Value = "姶良市"
                .Update()
                '対象市町村追加
                wkRS_S = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenDynaset)
                With wkRS_S
                    .Edit()
                    .Fields("Ver").Value = 1.12
                    .Update()
                    .Close()
                End With
            End If
        End With

        ' The final stamp of 4 overrides the intermediate values written above in every case.
        wkRS_S = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenDynaset)
        With wkRS_S
            .Edit()
            .Fields("Ver").Value = 4
            .Update()
        End With

        wkRS.Close()
        ' Only the last settings recordset is still open here; the earlier ones were closed inside
        ' their blocks.
        If Not wkRS_S Is Nothing Then
            wkRS_S.Close()
        End If

    End Sub

    ''' <summary>
    ''' Adds the era with code 5 to T_元号 when it is missing, and to T_元号_生年月日 as well for every
    ''' business type except K01. Ver is set to 3 only when at least one row was added, so a
    ''' database that already has both rows keeps its version.
    ''' </summary>
    Private Sub GengoAdd()
        Dim wkRS_S As DAO.Recordset = Nothing
        Dim wkRS As DAO.Recordset
        Dim wkRS_B As DAO.Recordset
        Dim wkS As String
        Dim wkAddFlg As Boolean = False

        ' Looking up by code makes the call repeatable: a second run finds the row and adds
        ' nothing.
        wkS = " select * from T_元号 where code = 5 "
        wkRS = gbSess.OpenRecordset(wkS, DAO.RecordsetTypeEnum.dbOpenDynaset)
        With wkRS
            If wkRS.EOF Then
                .AddNew()
                .Fields("code").Value = 5
                .Fields("name").Value = "令和"
                .Update()
                wkAddFlg = True
            End If
        End With

        ' Birth dates for K01 are not checked against this era table, so that table is left
        ' unchanged for that type.
        If JigyoInfo.Instance.JigyoKubun <> JigyoInfo.Enum_JigyoKubun.K01乳幼児 Then
            wkS = " select * from T_元号_生年月日 where code = 5 "
            wkRS_B = gbSess.OpenRecordset(wkS, DAO.RecordsetTypeEnum.dbOpenDynaset)
            With wkRS_B
                If wkRS_B.EOF Then
                    .AddNew()
                    .Fields("code").Value = 5
                    .Fields("name").Value = "令和"
                    .Update()
                    wkAddFlg = True
                End If
            End With
            wkRS_B.Close()
        End If

        If wkAddFlg Then
            wkRS_S = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenDynaset)
            With wkRS_S
                .Edit()
                .Fields("Ver").Value = 3
                .Update()
            End With
        End If

        wkRS.Close()
        If Not wkRS_S Is Nothing Then
            wkRS_S.Close()
        End If
    End Sub

    ''' <summary>
    ''' Asks for the encryption mode when EncFlg is null or holds neither known mode, and leaves an
    ''' existing valid choice unchanged. Ver is then set to 4 in every case for this business type.
    ''' </summary>
    Private Sub Set_EncryptionFlg()

        Dim qrySetting As String = " select * from T_暗号化"
        Dim RecSetting As DAO.Recordset
        Dim RecSetting_S As DAO.Recordset = Nothing

        If Not JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障 Then Exit Sub

        RecSetting = gbSess.OpenRecordset(qrySetting, DAO.RecordsetTypeEnum.dbOpenDynaset)

        'フラグの既設定有無確認
        If IsDBNull(RecSetting.Fields("EncFlg").Value) Then
            Encryption_Question(RecSetting)

            '既存設定持ちの場合は処理なし
        ElseIf (RecSetting.Fields("EncFlg").Value = Mod_Main.Enum_EncryptionMode.暗号化のみ) Then

        ElseIf (RecSetting.Fields("EncFlg").Value = Mod_Main.Enum_EncryptionMode.データ入力実施) Then

        Else
            Encryption_Question(RecSetting)
        End If

        ' The version stamp runs even when nothing was asked.
        RecSetting_S = gbSess.OpenRecordset("SELECT * FROM T_設定", DAO.RecordsetTypeEnum.dbOpenDynaset)
        With RecSetting_S
            .Edit()
            .Fields("Ver").Value = 4
            .Update()
        End With

        RecSetting.Close()
        If Not RecSetting_S Is Nothing Then
            RecSetting_S.Close()
        End If

    End Sub
    ''' <summary>
    ''' Stores the user's answer in EncFlg of the passed settings row: Yes selects data entry and No
    ''' selects encryption only. Any other result shows a failure message and throws, which ends the
    ''' caller without a stored mode.
    ''' </summary>
    Private Sub Encryption_Question(ByVal wkRSg As DAO.Recordset)

        Dim aws As DialogResult

        If Not JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障 Then Exit Sub

        aws = MessageBox.Show("重心データ入力に本システムを使用しますか？" & vbCrLf & _
                                    "使用する場合は『はい』を、使用しない場合は『いいえ』を選択してください。", _
                                    "設定質問",
                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question)


        If aws = DialogResult.Yes Then
            With wkRSg
                .Edit()
                .Fields("EncFlg").Value = Mod_Main.Enum_EncryptionMode.データ入力実施
                .Update()
            End With

        ElseIf aws = DialogResult.No Then
            With wkRSg
                .Edit()
                .Fields("EncFlg").Value = Mod_Main.Enum_EncryptionMode.暗号化のみ
                .Update()
            End With

        Else
            MessageBox.Show("暗号化設定が失敗しました。" & vbCrLf & "画面をクローズします。",
                            "設定失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The exception carries no message; the error dialog above is the only explanation the
            ' user sees.
            Throw New Exception
        End If

    End Sub

    ''' <summary>
    ''' Applies the stored mode to the buttons. Encryption-only mode disables entry, report and CSV,
    ''' and data-entry mode disables the encryption button. Each disabled button is also taken out
    ''' of the tab order and greyed.
    ''' </summary>
    Private Sub Encryption_Mode()

        Dim qrySetting As String = " select * from T_暗号化"
        Dim RecSetting As DAO.Recordset
        Dim RecSetting_S As DAO.Recordset = Nothing

        If Not JigyoInfo.Instance.JigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障 Then Exit Sub

        RecSetting = gbSess.OpenRecordset(qrySetting, DAO.RecordsetTypeEnum.dbOpenDynaset)

        'モード設定
        If RecSetting.Fields("EncFlg").Value = Mod_Main.Enum_EncryptionMode.暗号化のみ Then
            '暗号化モード処理なし
            Cmd_Entry.Enabled = False
            Cmd_Report.Enabled = False
            Cmd_Csv.Enabled = False
            ' TabStop is cleared as well so that keyboard focus skips the disabled buttons.
            Cmd_Entry.TabStop = False
            Cmd_Report.TabStop = False
            Cmd_Csv.TabStop = False
            Cmd_Entry.BackColor = Color.Gray
            Cmd_Report.BackColor = Color.Gray
            Cmd_Csv.BackColor = Color.Gray
        ElseIf RecSetting.Fields("EncFlg").Value = Mod_Main.Enum_EncryptionMode.データ入力実施 Then
            'データ入力モード処理なし
            Cmd_Enc.Enabled = False
            Cmd_Enc.TabStop = False
            Cmd_Enc.BackColor = Color.Gray

        Else
            ' Any other value sends the user back to the question; button states are not reapplied
            ' in this pass.
            Set_EncryptionFlg()
        End If
        RecSetting.Close()

    End Sub

    ''' <summary>
    ''' Lets the user pick a folder and builds the expected CSV name from the settings row and the
    ''' month before the billing month. If that file exists it reads it with file number 5: the
    ''' first line is checked as a header of six fields and every other line as a detail of
    ''' nineteen. Each well-formed line goes to lofncStrCheck, and problems go to the log through
    ''' losubErrlog. At the end it compares the declared detail count with the lines read and
    ''' reports the result.
    ''' </summary>
    Private Sub losubFdChk()
        Dim wkSQL As String
        Dim wkRS As DAO.Recordset
        Dim wkTitle As String
        Dim wkKugiri As Short
        Dim wkFRFlg As Boolean
        Dim wkHFlg As Boolean
        Dim wkIdx1 As Short
        Dim wkIdx2 As Short
        Dim wkParam As String

        On Error GoTo losubFdChk_Err

        With FolderBrowserDialog1
            .Description = "国保連合会提出用情報のチェックを行います。フォルダーを選択してください"

            ' Cancelling the folder dialog returns before any state changes.
            If .ShowDialog(Me) = System.Windows.Forms.DialogResult.Cancel Then Exit Sub

            loPath = .SelectedPath
        End With

        wkSQL = ""
        wkSQL = wkSQL & "SELECT * FROM T_設定 " & vbCr
        wkRS = gbSess.OpenRecordset(wkSQL)
        With wkRS
            If Not .EOF Then
                ' For types 1, 3 and 4 the name is the two-digit kencd, tencd and the seven-digit
                ' no. For example kencd 4, tencd "1" and no 123 give "0410000123". The
                ' business-type number between hyphens follows, then the converted month text
                ' without its first character, then ".CSV".
                If .Fields("type").Value = 1 Or .Fields("type").Value = 3 Or .Fields("type").Value = 4 Then
                    loFileNM = ""
                    loFileNM = loFileNM & VB6.Format(.Fields("Kencd").Value, "00")
                    loFileNM = loFileNM & .Fields("tencd").Value
                    loFileNM = loFileNM & VB6.Format(.Fields("no").Value, "0000000")
                    ' Changed start 2013/10/07
                    loFileNM = loFileNM & String.Format("-{0}-", JigyoInfo.Instance.事業区分数値) & DateMethod.DateTimeToWarekiNumberString(DateAdd(DateInterval.Month, -1, .Fields("request").Value), DateMethod.WarekiNumberStringType.六桁全角無し元号数値月日).Substring(1) & ".CSV"
                    ' Changed end 2013/10/07
                Else
                    ' The other types use the seven-digit no, a hyphen and eda, then the same
                    ' suffix; for example no 123 and eda "1" begin "0000123-1".
                    loFileNM = ""
                    loFileNM = loFileNM & VB6.Format(.Fields("no").Value, "0000000") & "-"
                    loFileNM = loFileNM & .Fields("eda").Value
                    ' Changed start 2013/10/07
                    loFileNM = loFileNM & String.Format("-{0}-", JigyoInfo.Instance.事業区分数値) & DateMethod.DateTimeToWarekiNumberString(DateAdd(DateInterval.Month, -1, .Fields("request").Value), DateMethod.WarekiNumberStringType.六桁全角無し元号数値月日).Substring(1) & ".CSV"
                    ' Changed end 2013/10/07
                End If

                loPath = loPath & "\" & loFileNM

                ' Later month checks in lofncStrCheck use this date, so it must be set before any
                ' line is checked.
                loHouYmd = .Fields("request").Value

            End If
        End With
        wkRS.Close()
        wkRS = Nothing

        ' Dir returns an empty string when the file does not exist, and in that case the expected
        ' name is shown to the user.
        If Dir(loPath) = "" Then
            wkSQL = ""
            wkSQL = wkSQL & "ＣＳＶファイルが登録されていないか、名称が正しくありません。" & vbCr
            wkSQL = wkSQL & "当月のＣＳＶファイル名 = [ " & loFileNM & " ]"
            MsgBox(wkSQL, vbExclamation, "エラー")
            Exit Sub
        Else
            FileOpen(5, loPath, OpenMode.Input)
            wkFRFlg = True
            ' Clearing the run flag makes the first log write of this run replace the log left by
            ' an earlier check.
            loAErrFlg = False
            ' ヘッダー行も数えるので、-1 から数えて明細件数にする
            loRCnt = -1
            While EOF(5) = False
                loRErrFlg = False
                loWFlg = False
                wkHFlg = False
                ' wkFRFlg is True only for the first line read, so that line alone is parsed as a
                ' header.
                If wkFRFlg = True Then
                    loRec = ""
                    loRec = LineInput(5) 'Accumulate 1 line of data in variable
                    wkTitle = Replace(loRec, """", "")
                    wkIdx1 = 0
                    wkKugiri = 0
                    loGyoCnt = 0
                    ' Each pass cuts the text before the first comma, with an empty text when the
                    ' comma comes first. For example, "1,a,b,c,3,e" fills slots 0, 2, 3, 4, 5 and
                    ' 6 with "1", "a", "b", "c", "3" and "e". The header must have exactly six
                    ' fields.
                    Do
                        ' wkIdx1 is reset to 1 on each pass, so the search always starts at the
                        ' beginning of the text that remains.
                        wkParam = ","
                        wkIdx1 = 1
                        wkIdx2 = InStr(wkIdx1, wkTitle, wkParam)
                        If wkIdx2 = 0 Then  'Final
                            ' With no comma left, fewer than six fields is an error, and exactly
                            ' six stores the remaining text as the last field.
                            If wkKugiri < 6 Then
                                loRErrFlg = True
                                Call losubErrlog(1, "ヘッダーの項目数が不足です", True) 'ﾜｰﾆﾝｸﾞﾌｧｲﾙ1行追加(ﾍｯﾀﾞｰ)
                            ElseIf wkKugiri = 6 Then
                                loString(wkKugiri) = wkTitle
                            End If
                            Exit Do
                        ElseIf wkIdx2 = 1 Then
                            loString(wkKugiri) = ""
                        Else  'Position with "," is correct except first "," position
                            loString(wkKugiri) = Mid(wkTitle, wkIdx1, wkIdx2 - wkIdx1)
                        End If
                        ' Slot 5 is copied into loGyoCnt as soon as it is cut. Option Strict Off
                        ' converts the text to an integer; text that cannot convert raises an
                        ' error that goes to the handler below.
                        If wkKugiri = 5 Then
                            loGyoCnt = loString(5)
                        End If
                        ' Drops the field just taken together with its comma.
                        wkTitle = Mid(wkTitle, wkIdx2 + wkIdx1)
                        wkKugiri = wkKugiri + 1
                        If wkKugiri = 1 Then
                            wkKugiri = 2
                        End If

                        ' A seventh field means the header has too many fields, so parsing stops
                        ' there.
                        If wkKugiri > 6 Then  'Too much
                            loRErrFlg = True
                            Call losubErrlog(1, "ヘッダーの項目数が多いです", True)
                            Exit Do
                        End If
                    Loop
                    ' wkKugiri stays at 6 only when the header had exactly six fields, so the
                    ' content checks run only on a correctly sized header.
                    If wkKugiri = 6 Then
                        'Case Entry
                        Call lofncStrCheck(True) 'String Check
                        loKikanno = loString(3) & "," & loString(6)
                        loGyoCnt = loString(5)
                    End If
                    wkFRFlg = False
                Else
                    loRec = ""
                    loRec = LineInput(5)
                    wkTitle = Replace(loRec, """", "")
                    wkIdx1 = 0
                    wkKugiri = 0
                    ' Same cut-and-advance loop as the header, but for nineteen fields: eighteen
                    ' commas fill slots 0 and 2 to 18, and the text after the last comma fills
                    ' slot 19.
                    Do
                        wkParam = ","
                        wkIdx1 = 1
                        wkIdx2 = InStr(wkIdx1, wkTitle, wkParam)
                        If wkIdx2 = 0 Then  'Final
                            If wkKugiri < 19 Then
                                loRErrFlg = True
                                If wkFRFlg = True Then
                                    Call losubErrlog(1, "ヘッダーの項目数が不足です", True)
                                Else
                                    Call losubErrlog(1, "明細の項目数が不足です　　", True)
                                End If
                            ElseIf wkKugiri = 19 Then
                                loString(wkKugiri) = wkTitle
                            End If
                            Exit Do
                        ElseIf wkIdx2 = 1 Then
                            loString(wkKugiri) = ""
                        Else  'Position with "," is correct except first "," position
                            loString(wkKugiri) = Mid(wkTitle, wkIdx1, wkIdx2 - wkIdx1)
                        End If
                        wkTitle = Mid(wkTitle, wkIdx2 + wkIdx1)
                        wkKugiri = wkKugiri + 1
                        If wkKugiri = 1 Then
                            wkKugiri = 2
                        End If

                        If wkKugiri > 19 Then  'Too much
                            loRErrFlg = True
                            If wkFRFlg = True Then
                                Call losubErrlog(1, "ヘッダーの項目数が多いです", True)
                            Else
                                Call losubErrlog(1, "明細の項目数が多いです　　", True)
                            End If
                            Exit Do
                        End If
                    Loop
                    ' Content checks run only when exactly nineteen fields were found; a short or
                    ' long line has already been logged as an error.
                    If wkKugiri = 19 Then
                        Call lofncStrCheck(False)
                    End If
                End If
                ' Every line is counted, the header included; the count starts at -1 to make up
                ' for it. A header plus three detail lines leaves loRCnt at 3.
                loRCnt = loRCnt + 1
                wkFRFlg = False
            End While
            ' The CSV is closed before the count comparison, whose warning opens the log file.
            FileClose(5)
            ' ヘッダーの明細件数と明細行数が違えばワーニング
            If wkFRFlg = False And loGyoCnt <> loRCnt Then
                Call losubErrlog(3)
            End If

            ' losubErrlog sets this flag on every write, warnings included, so a file with only
            ' warnings is still reported as having problems and its log is opened.
            If loAErrFlg Then
                wkSQL = ""
                wkSQL = wkSQL & "ファイルデータにエラーがあります。" & vbCr
                wkSQL = wkSQL & "内容を確認して下さい。"
                MsgBox(wkSQL, vbExclamation, "エラー")
                ' The path is wrapped in quotes so that a folder name containing spaces reaches
                ' Notepad as one argument.
                Shell("NOTEPAD """ & loErrLogPass & """", vbNormalFocus)
            Else

                wkSQL = ""
                wkSQL = wkSQL & "ファイルデータにエラーはありませんでした。"
                MsgBox(wkSQL, vbInformation, "エラーなし")
            End If
        End If
        Exit Sub

losubFdChk_Err:
        ' 途中のエラーでもＣＳＶとエラーログを閉じ、次回のチェックで開けるようにしてから呼出元へ返す
        FileClose(5, 4)
        Throw Err.GetException()
    End Sub

    ''' <summary>
    ''' Checks the fields in loString for one line. A True argument selects the header rules and
    ''' False the detail rules. Each problem is logged through losubErrlog and sets loRErrFlg for an
    ''' error or loWFlg for a warning. Most errors end the check of that line at once, so later
    ''' fields go unchecked. It uses loHouYmd, which losubFdChk must set beforehand, and may change
    ''' slots 8 and 17 in place.
    ''' </summary>
    Public Sub lofncStrCheck(ByRef wkHFlg As Boolean)
        Dim wkYear As String
        Dim wkGengoName As String
        Dim wkHikakuYMK As String
        Dim wkGengo As String
        Dim wkHikakuY As String
        Dim wkHikakuM As String
        Dim wkHikakuYM As String
        Dim wkGengo_S As String
        Dim wkHikakuY_S As String
        Dim wkHikakuM_S As String
        Dim wkGengoName_S As String = ""
        Dim wkJituYM As String
        Dim wkJituGengoName As String = ""
        Dim wkHouYM As String
        Dim wkHouYM_S As String
        Dim wkSQL As String
        Dim wkRS As DAO.Recordset
        Dim wkHouZenMonth As Date
        Dim wkHouYMK As String = ""

        wkHouZenMonth = loHouYmd

        ' The seven-character kanji form is split by position: the era name in characters 0 and 1,
        ' the year in 2 and 3, and the month in 5 and 6.
        wkHouYMK = DateMethod.DateTimeToWarekiKanji(wkHouZenMonth, DateMethod.WarekiKanjiType.七桁)

        ' wkHouYM is the billing month. It is the latest service month allowed.
        wkHouYM = DateMethod.DateTimeToWarekiNumberString(wkHouZenMonth, DateMethod.WarekiNumberStringType.六桁全角無し元号数値月日)

        wkGengo = wkHouYMK.Substring(0, 2) & ""
        wkHikakuY = wkHouYMK.Substring(2, 2) & ""
        wkHikakuM = wkHouYMK.Substring(5, 2) & ""

        wkSQL = ""
        wkSQL = wkSQL & "SELECT * FROM T_元号 " & vbCr
        wkSQL = wkSQL & " WHERE name = '" & wkGengo & "'"

        wkGengoName = wkGengo

        ' When no era row matches, wkGengo keeps the era name instead of a code.
        wkRS = gbSess.OpenRecordset(wkSQL)
        With wkRS
            If Not .EOF Then
                wkGengo = wkRS.Fields("code").Value
            End If
        End With
        wkRS.Close()
        wkRS = Nothing

        ' One month earlier is the month the CSV file name uses; wkHouYM_S holds it, and service
        ' months that differ from it produce the not-current-month warning.
        wkHouZenMonth = DateAdd(DateInterval.Month, -1, wkHouZenMonth)

        wkHouYMK = DateMethod.DateTimeToWarekiKanji(wkHouZenMonth, DateMethod.WarekiKanjiType.七桁)

        wkHouYM_S = DateMethod.DateTimeToWarekiNumberString(wkHouZenMonth, DateMethod.WarekiNumberStringType.六桁全角無し元号数値月日)

        wkGengo_S = wkHouYMK.Substring(0, 2) & ""
        wkHikakuY_S = wkHouYMK.Substring(2, 2) & ""
        wkHikakuM_S = wkHouYMK.Substring(5, 2) & ""

        wkSQL = ""
        wkSQL = wkSQL & "SELECT * FROM T_元号 " & vbCr
        wkSQL = wkSQL & " WHERE name = '" & wkGengo_S & "'"

        wkGengoName = wkGengo_S

        wkRS = gbSess.OpenRecordset(wkSQL)
        With wkRS
            If Not .EOF Then
                wkGengo_S = wkRS.Fields("code").Value
            End If
        End With
        wkRS.Close()
        wkRS = Nothing

        wkHikakuYM = wkGengoName & wkHikakuY_S & "年" & VB6.Format(wkHikakuM_S, "00") & "月"     'Change 2019/02/18

        ' Header rules: record type is one digit from 1, 3, 5 and 7; slot 2 is a five-digit
        ' service month; slot 3 is the institution number, whose form depends on the record type;
        ' slot 4 is the business-type digit.
        If wkHFlg = True Then   'Case Entry
            If IsNumeric(loString(0)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "レコード区分が数値ではない", True)         'ﾜｰﾆﾝｸﾞﾌｧｲﾙ1行追加(明細)
            ElseIf Not (Len(loString(0)) = 1) Or Not ((loString(0) = 1) Or (loString(0) = 3) Or (loString(0) = 5) Or (loString(0) = 7)) Then
                loRErrFlg = True
                Call losubErrlog(2, "レコード区分の文字数不正", True)
            ElseIf IsNumeric(loString(2)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "診療年月が数値ではない", True)
            ElseIf Not Len(loString(2)) = 5 Then
                loRErrFlg = True
                Call losubErrlog(2, "診療年月の文字数不正", True)
            Else
                wkHikakuYMK = wkGengoName & wkHikakuY & "年" & VB6.Format(wkHikakuM, "00") & "月"

                wkYear = wkGengoName & Mid(loString(2), 2, 2) & "年" & VB6.Format(Mid(loString(2), 4, 2), "00") & "月"

                ' A month that cannot be converted ends the header check before any date
                ' comparison, so the conversions below never get an invalid value.
                If DateMethod.WarekiNumberStringToDateTimeNullable(loString(2)).HasValue = False Then
                    loRErrFlg = True
                    Call losubErrlog(2, "診療年月の年月不正", True)
                    Exit Sub
                ElseIf DateMethod.WarekiNumberStringToDateTime(loString(2)) > DateMethod.WarekiNumberStringToDateTime(wkHouYM) Then
                    loRErrFlg = True
                    Call losubErrlog(2, "診療年月が未来年月", True)
                    Exit Sub
                ElseIf DateMethod.WarekiNumberStringToDateTime(loString(2)) < DateMethod.WarekiNumberStringToDateTime(JigyoInfo.Instance.診療年月チェック和暦数値年月日文字列) Then
                    loWFlg = True
                    Call losubErrlog(2, String.Format("診療年月が{0}", JigyoInfo.Instance.診療年月チェック文字列全角年号なし), True)
                    Exit Sub
                ElseIf loString(2) <> wkHouYM_S Then
                    loWFlg = True
                    Call losubErrlog(2, "診療年月が当月でない", True)
                End If

                If loString(0) = 1 Or loString(0) = 5 Or loString(0) = 7 Then
                    ' Types 1, 5 and 7 need ten characters. A check digit computed from the first
                    ' nine is compared with the last character, and a mismatch is a warning.
                    If Not Len(loString(3)) = 10 Then
                        loRErrFlg = True
                        Call losubErrlog(2, "医療機関番号の文字数不正", True)
                        Exit Sub
                    ElseIf lofncCheckDigit(Microsoft.VisualBasic.Left(loString(3), 9)) <> Microsoft.VisualBasic.Right(Trim(loString(3)), 1) Then
                        loWFlg = True
                        Call losubErrlog(2, "★★★医療機関番号の番号不正", True)
                    End If
                ElseIf loString(0) = 3 Then
                    ' Type 3 needs the first seven and the last character to be numeric, and a
                    ' total length of nine.
                    If IsNumeric(Microsoft.VisualBasic.Left(loString(3), 7)) = False Or IsNumeric(Microsoft.VisualBasic.Right(loString(3), 1)) = False Then
                        loRErrFlg = True
                        Call losubErrlog(2, "施術機関番号が数値ではない")
                        Exit Sub
                    ElseIf Not Len(loString(3)) = 9 Then
                        loRErrFlg = True
                        Call losubErrlog(2, "施術機関番号の文字数不正", True)
                        Exit Sub
                    End If
                End If
                If IsNumeric(loString(4)) = False Then  '(Add)2012/02/03
                    loRErrFlg = True
                    Call losubErrlog(2, "事業番号が数値ではない", True)
                ElseIf Not Len(loString(4)) = 1 Or loString(4) <> JigyoInfo.Instance.事業区分数値 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "事業番号の文字数不正", True)
                End If
            End If
        Else    'Case Body
            ' Detail rules cover record types 2, 4, 6 and 8 and go field by field in slot order.
            ' Nearly every error exits, so one line gets at most one error entry, though warnings
            ' can come before it.
            If IsNumeric(loString(0)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "レコード区分が数値ではない")         'ﾜｰﾆﾝｸﾞﾌｧｲﾙ1行追加(明細)
                Exit Sub
            ElseIf Not (Len(loString(0)) = 1) Or Not ((loString(0) = 2) Or (loString(0) = 4) Or (loString(0) = 6) Or (loString(0) = 8)) Then
                loRErrFlg = True
                Call losubErrlog(2, "レコード区分の文字数不正")
                Exit Sub
            ElseIf loString(0) = 2 Or loString(0) = 6 Or loString(0) = 8 Then
                If IsNumeric(loString(2)) = False Then
                    loRErrFlg = True
                    Call losubErrlog(2, "医療機関番号が数値ではない", True)
                    Exit Sub
                ElseIf Not Len(loString(2)) = 10 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "医療機関番号の文字数不正")
                    Exit Sub
                ElseIf lofncCheckDigit(Microsoft.VisualBasic.Left(loString(2), 9)) <> Microsoft.VisualBasic.Right(Trim(loString(2)), 1) Then
                    loWFlg = True
                    Call losubErrlog(2, "★★★医療機関番号の番号不正")
                End If
            ElseIf loString(0) = 4 Then
                If IsNumeric(Microsoft.VisualBasic.Left(loString(2), 7)) = False Or IsNumeric(Microsoft.VisualBasic.Right(loString(2), 1)) = False Then
                    loRErrFlg = True
                    Call losubErrlog(2, "施術機関番号が数値ではない")
                    Exit Sub
                ElseIf Not Len(loString(2)) = 9 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "施術機関番号の文字数不正")
                    Exit Sub
                End If
            End If
            ' The department code may have up to two characters for type 2 and must be empty for
            ' types 4, 6 and 8.
            If loString(0) = 2 Then
                If Not Len(loString(3)) < 3 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "診療科コードの文字数不正")
                    Exit Sub
                End If
            ElseIf loString(0) = 4 Or loString(0) = 6 Or loString(0) = 8 Then
                If Not Len(loString(3)) = 0 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "診療科コードの文字数不正")
                    Exit Sub
                End If
            End If
            If IsNumeric(loString(4)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "診療年月が数値ではない")
                Exit Sub
            ElseIf Not Len(loString(4)) = 5 Then
                loRErrFlg = True
                Call losubErrlog(2, "診療年月の文字数不正")
                Exit Sub
            Else
                wkHikakuYMK = wkGengoName & wkHikakuY & "年" & VB6.Format(wkHikakuM, "00") & "月"

                wkYear = wkGengoName & Mid(loString(4), 2, 2) & "年" & VB6.Format(Mid(loString(4), 4, 2), "00") & "月"


                If DateMethod.WarekiNumberStringToDateTimeNullable(loString(4)).HasValue = False Then
                    loRErrFlg = True
                    Call losubErrlog(2, "診療年月の年月不正")
                    Exit Sub
                ElseIf DateMethod.WarekiNumberStringToDateTime(loString(4)) > DateMethod.WarekiNumberStringToDateTime(wkHouYM) Then
                    loRErrFlg = True
                    Call losubErrlog(2, "診療年月が未来年月")
                End If

                '若年
                If DateMethod.WarekiNumberStringToDateTime(loString(4)) < DateMethod.WarekiNumberStringToDateTime(JigyoInfo.Instance.診療年月チェック和暦数値年月日文字列) Then
                    loWFlg = True
                    Call losubErrlog(2, String.Format("診療年月が{0}", JigyoInfo.Instance.診療年月チェック文字列半角年号なし))
                End If
                ' Compares the raw five-character text with wkHouYM_S, so a value of the same
                ' month written differently would still warn.
                If loString(4) <> wkHouYM_S Then
                    loWFlg = True
                    Call losubErrlog(2, "診療年月が当月でない")
                End If
            End If

            '市町村番号
            If IsNumeric(loString(5)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "市町村番号が数値ではない")
                Exit Sub
            ElseIf Len(loString(5)) > 2 Then
                loRErrFlg = True
                Call losubErrlog(2, "市町村番号の文字数不正")
                Exit Sub
            End If

            If IsNumeric(loString(6)) = False Then  '(Add)2012/02/03
                loRErrFlg = True
                Call losubErrlog(2, "事業番号が数値ではない")
                Exit Sub
            ElseIf Not Len(loString(6)) = 1 Or loString(6) <> JigyoInfo.Instance.事業区分数値 Then
                loRErrFlg = True
                Call losubErrlog(2, "事業番号の文字数不正")
                Exit Sub
            End If

            '受給者番号
            If Len(loString(7)) > 9 Then
                loRErrFlg = True
                Call losubErrlog(2, "受給者番号の文字数不正")
                Exit Sub
            Else    '(Add)2012/02/03
                If Not Trim(loString(7)) = "" Then
                End If
            End If

            '氏名
            loString(8) = Trim(loString(8))

            '2016/03/29 15桁以上を１５桁にする。
            If (Len(loString(8)) > 15) Then
                loWFlg = True
                Call losubErrlog(2, "氏名の文字数不正（１５桁以上）")
                loString(8) = Microsoft.VisualBasic.Left(Trim(loString(8)), 15)
            End If

            '生年月日
            If IsNumeric(loString(9)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "生年月日が数値ではない")
                Exit Sub
            ElseIf Not Len(loString(9)) = 7 Then
                loRErrFlg = True
                Call losubErrlog(2, "生年月日の文字数不正")
                Exit Sub
            Else
                If Len(loString(9)) = 7 Then    '２０１１年問題　２０１２年の内容開始時に有効
                    wkSQL = ""
                    ' The first digit of the birth date selects the era row in the configured
                    ' birth-era table; the name found only builds the display text wkYear.
                    wkSQL = wkSQL & String.Format("SELECT * FROM {0} ", JigyoInfo.Instance.生年月日元号マスタ) & vbCr
                    wkSQL = wkSQL & " WHERE code = " & CLng(Microsoft.VisualBasic.Left(loString(9), 1))
                    wkRS = gbSess.OpenRecordset(wkSQL)
                    With wkRS
                        If Not .EOF Then
                            wkGengoName_S = .Fields("name").Value
                        End If
                    End With
                    wkRS.Close()
                    wkYear = wkGengoName_S & Mid(loString(9), 2, 2) & "年" & VB6.Format(Mid(loString(9), 4, 2), "00") & "月"
                Else
                End If
            End If

            If DateMethod.WarekiNumberStringToDateTimeNullable(loString(9)).HasValue = False Then
                loWFlg = True
                Call losubErrlog(2, "生年月日の年月不正")
                Exit Sub
            ElseIf DateMethod.WarekiNumberStringToDateTime(loString(9).Substring(0, 5)) > DateMethod.WarekiNumberStringToDateTime(wkHouYM_S) Then
                loWFlg = True
                Call losubErrlog(2, "生年月日が未来年月")
                Exit Sub
            End If

            '保険区分
            If IsNumeric(loString(10)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "保険区分が数値ではない")
                Exit Sub
            ElseIf Len(loString(10)) > 1 Then
                loRErrFlg = True
                Call losubErrlog(2, "保険区分の文字数不正")
                Exit Sub
            End If

            '保険者番号
            If IsNumeric(loString(11)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "保険者番号が数値ではない")
                Exit Sub
            ElseIf Len(loString(11)) > 8 Then
                loRErrFlg = True
                Call losubErrlog(2, "保険者番号の文字数不正")
                Exit Sub
            End If

            '入外区分
            If IsNumeric(loString(12)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "入外区分が数値ではない")
                Exit Sub
            ElseIf Len(loString(12)) > 1 Then
                loRErrFlg = True
                Call losubErrlog(2, "入外区分の文字数不正")
                Exit Sub
            End If

            '割合
            If IsNumeric(loString(13)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "割合が数値ではない")
                Exit Sub
            ElseIf Len(loString(13)) > 1 Then
                loRErrFlg = True
                Call losubErrlog(2, "割合の文字数不正")
                Exit Sub
            ElseIf Not (loString(13) = "1" Or loString(13) = "2" Or loString(13) = "3") Then
                loRErrFlg = True
                Call losubErrlog(2, "割合値不正")
                Exit Sub
            End If

            '実日数
            If Not Len(loString(14)) < 3 Then
                loRErrFlg = True
                Call losubErrlog(2, "実日数の文字数不正")
                Exit Sub
            End If

            '合計点数
            If IsNumeric(loString(15)) = False Then
                loString(15) = 0

                If loString(0) = 2 And (Mid(loString(2), 3, 1) = "1" Or Mid(loString(2), 3, 1) = "3" Or Mid(loString(2), 3, 1) = "4") Then
                    loRErrFlg = True
                    Call losubErrlog(2, "合計点数が数値ではない")
                ElseIf loString(0) = 4 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "請求金が数値ではない")
                End If
                Exit Sub
            ElseIf Len(loString(15)) > 10 Then
                If loString(0) = 2 And (Mid(loString(2), 3, 1) = "1" Or Mid(loString(2), 3, 1) = "3" Or Mid(loString(2), 3, 1) = "4") Then
                    loRErrFlg = True
                    Call losubErrlog(2, "合計点数の文字数不正")
                ElseIf loString(0) = 4 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "請求金の文字数不正")
                End If
                Exit Sub
            Else
                ' The value is already known to be numeric and at most ten characters here, so the
                ' zero test is the one that decides; "0.5" truncates to 0 and is rejected.
                If IsNumeric(loString(15)) = False Then
                    loRErrFlg = True
                    Call losubErrlog(2, "合計点数が数値ではない")
                    Exit Sub
                ElseIf Len(loString(15)) > 10 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "自己負担支払額の文字数不正")   '"合計点数の文字数不正"→"自己負担支払額の文字数不正"
                    Exit Sub
                ElseIf Int(loString(15)) = 0 Then
                    loRErrFlg = True
                    Call losubErrlog(2, "合計点数なし")
                    Exit Sub
                End If
            End If

            '自己負担支払額
            If IsNumeric(loString(16)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "自己負担支払額が数値ではない")
                Exit Sub
            ElseIf Len(loString(16)) > 10 Then
                loRErrFlg = True
                Call losubErrlog(2, "自己負担支払額の文字数不正")
                Exit Sub
            ElseIf Int(loString(16)) = 0 Then
                loRErrFlg = True
                Call losubErrlog(2, "自己負担支払額なし")
                Exit Sub
            End If

            '計算チェック
            Dim wkMinPrice As Decimal
            Dim wkMaxPrice As Decimal

            ' Types 4, 6 and 8, and institutions whose third character is 6, expect points times
            ' ratio times 0.1, and all others points times ratio, each within 100 either way. For
            ' example 1000 points at ratio 3 allow 2900 to 3100 for type 2, and 200 to 400 for
            ' type 4.
            If CInt(loString(0)) = 4 Or CInt(loString(0)) = 6 Or CInt(loString(0)) = 8 Or Mid(loString(2), 3, 1) = "6" Then
                wkMinPrice = CDec(loString(15)) * CDec(loString(13)) * 0.1D - 100
                wkMaxPrice = CDec(loString(15)) * CDec(loString(13)) * 0.1D + 100
            Else
                wkMinPrice = CDec(loString(15)) * CDec(loString(13)) - 100
                wkMaxPrice = CDec(loString(15)) * CDec(loString(13)) + 100
            End If
            ' An out-of-range payment does not set loRErrFlg, so it is logged as a warning unless
            ' an earlier check on this line already set that flag.
            If wkMinPrice > CDec(loString(16)) Or wkMaxPrice < CDec(loString(16)) Then
                Call losubErrlog(2, "自己負担支払額確認")
                Exit Sub
            End If

            '実診療年月
            If VB6.Format(loString(17), "00000") = "00000" Or IsDBNull(loString(17)) OrElse loString(17) = "" Then
                loString(17) = loString(4)
            End If

            If IsNumeric(loString(17)) = False Then
                loRErrFlg = True
                Call losubErrlog(2, "実診療年月が数値ではない")
                Exit Sub
            ElseIf Not Len(loString(17)) = 5 Then
                loRErrFlg = True
                Call losubErrlog(2, "実診療年月の文字数不正")
                Exit Sub
            End If

            wkYear = wkGengoName & Mid(loString(4), 2, 2) & "年" & VB6.Format(Mid(loString(4), 4, 2), "00") & "月"

            wkSQL = ""
            wkSQL = wkSQL & "SELECT * FROM T_元号 " & vbCr
            ' The era looked up from the first digit only builds the display text wkJituYM; the
            ' date comparisons below use the raw strings.
            wkSQL = wkSQL & " WHERE code = " & CLng(Microsoft.VisualBasic.Left(loString(17), 1))
            wkRS = gbSess.OpenRecordset(wkSQL)
            With wkRS
                If Not .EOF Then
                    wkJituGengoName = .Fields("name").Value
                End If
            End With
            wkRS.Close()
            wkJituYM = wkJituGengoName & Mid(loString(17), 2, 2) & "年" & VB6.Format(Mid(loString(17), 4, 2), "00") & "月"

            ' The actual month may not be later than the service month or earlier than the
            ' configured lower limit, and either case is an error.
            If DateMethod.WarekiNumberStringToDateTime(loString(4)) < DateMethod.WarekiNumberStringToDateTime(loString(17)) Then
                loRErrFlg = True
                Call losubErrlog(2, "実診療年月が未来年月")
                Exit Sub
            ElseIf DateMethod.WarekiNumberStringToDateTime(loString(17)) < DateMethod.WarekiNumberStringToDateTime(JigyoInfo.Instance.実診療年月チェック和暦数値年月日文字列) Then
                loRErrFlg = True
                Call losubErrlog(2, String.Format("実診療年月が{0}", JigyoInfo.Instance.実診療年月チェック文字列全角年号なし))
                Exit Sub
            End If

            '公費番号１～４
            '----Change 2019/02/19 №31
            If Not Len(loString(18)) < 3 Then
                loRErrFlg = True
                Call losubErrlog(2, "公費番号１の文字数不正")
                Exit Sub
            End If

            If Not Len(loString(19)) < 3 Then
                loRErrFlg = True
                Call losubErrlog(2, "公費番号２の文字数不正")
                Exit Sub
            End If


            If IsDBNull(loString(11)) OrElse loString(11) = "" Then
                loWFlg = True
                Call losubErrlog(2, "保険者番号なし")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Appends one entry to the log, a text file in the program's folder named after the CSV. Kind
    ''' 1 records the raw line, kind 2 the fields in fixed-width columns, and kind 3 the header and
    ''' detail count mismatch. The file is opened and closed on every call with file number 4, so it
    ''' never clashes with the CSV still open as number 5.
    ''' </summary>
    Public Sub losubErrlog(ByRef wkErrKind As Short, Optional ByRef wkErrItem As String = "", Optional ByRef wkHFlg As Short = False)
        Dim wkYMDHNS As String
        Dim wkErr As String

        wkErr = ""
        '--------Add 0908
        If loAErrFlg = False Then
            ' The timestamp is taken only on the first write of a run.
            loYMDHNS = VB6.Format(Now, "yymmddhhnnss")
        End If
        ' The name keeps the CSV extension: a file "X.CSV" logs to "X.CSV_Error.txt".
        loErrLogPass = My.Application.Info.DirectoryPath & "\" & loFileNM & "_Error" & ".txt"

        If loAErrFlg = False Then
            ' Only the first write of a run deletes the old log; later writes append to the new
            ' one.
            If Dir(loErrLogPass) <> "" Then
                Kill(loErrLogPass)
            End If
        End If

        FileOpen(4, loErrLogPass, OpenMode.Append, , OpenShare.Shared)
        If wkErrKind = 1 Then       'Case "Rec"
            ' A leading "!" in a VB6 Format pattern fills the "@" places from the left, giving
            ' left-aligned fixed-width columns. Without it the text is right-aligned.
            wkErr = VB6.Format(loFileNM, "!@@@@@@@@@@@@@@@@@@@@@@") & "/エラー/" & VB6.Format(wkErrItem, "!@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@") & "/" & loRec
        ElseIf wkErrKind = 2 Then   'Case "Body"
            Dim wkAfterString As String
            ' Header records of types 1 and 3 print slots 0 to 6, with the declared count in slot
            ' 5 shown as a whole number.
            If loString(0) = "1" Or loString(0) = "3" Then    'Case 1 & 3
                wkAfterString = VB6.Format((loString(0) & " "), "@@@") & "|" & VB6.Format((loString(1) & " "), "@@@@@@@") & "|" & VB6.Format((loString(2) & " "), "@@@@@@@@@@@@") & "|" & VB6.Format((loString(3) & " "), "@@@@@@@@@@@@") & "|" & VB6.Format((loString(4) & " "), "@@@@") & "| " & VB6.Format(((Int(loString(5))) & " "), "@@@@@@@@@@@@@@@!") & "|" & loString(6)
                If wkHFlg = False And loRErrFlg = True Then
                    wkYMDHNS = loRec
                End If
            Else
                ' This changes loString itself. Checks that continue after a log call see points
                ' and payment truncated to integers, for example "12.7" becomes "12", and an empty
                ' or non-numeric value as "0".
                If Not IsNumeric(loString(15)) Then
                    loString(15) = "0"
                Else
                    loString(15) = Int(loString(15))
                End If
                If Not IsNumeric(loString(16)) Then
                    loString(16) = "0"
                Else
                    loString(16) = Int(loString(16))
                End If
                ' The name is padded with full-width spaces and cut to ten characters, so the
                ' column keeps its width whatever the name's length.
                wkAfterString = VB6.Format((loString(0) & " "), "@@@") & "|" & VB6.Format((loString(1) & " "), "@@@@@@@") & "|" & VB6.Format((loString(2) & " "), "@@@@@@@@@@@@") & "|" & VB6.Format((loString(3) & " "), "@@@@") & "|" & VB6.Format((loString(4) & " "), "@@@@@@@") & "|" & VB6.Format((loString(5) & " "), "@@@@") & "|" & VB6.Format((loString(6) & " "), "@@@") & "|" & VB6.Format((loString(7) & " "), "@@@@@@@@@@@@") & "|" & Microsoft.VisualBasic.Left(loString(8) & "　　　　　　　　　　　　　　　", 10) & "|" & VB6.Format((loString(9)), "@@@@@@@@@") & "|" & VB6.Format((loString(10) & " "), "@@@") & "|" & VB6.Format((loString(11) & " "), "@@@@@@@@@@") & "|" & VB6.Format((loString(12) & " "), "@@@@") & "|" & VB6.Format((loString(13) & " "), "@@@@") & "|" & VB6.Format((loString(14) & " "), "@@@@") & "|" & VB6.Format(((Int(loString(15)) & " ")), "@@@@@@@@@@@@") & "|" & VB6.Format(((Int(loString(16)) & " ")), "@@@@@@@@@@@@") & "|" & VB6.Format((loString(17) & " "), "@@@@@@@") & "|" & VB6.Format((loString(18) & " "), "@@@@") & "|" & VB6.Format((loString(19) & " "), "@@@@") & "|" & VB6.Format((loString(20) & " "), "@@@@") & "|" & loString(21) & " "
                If wkHFlg = False And loRErrFlg = True Then
                    wkYMDHNS = loRec
                End If
            End If
            ' loRErrFlg decides the label, so a warning logged after an error on the same line
            ' also appears as an error.
            If loRErrFlg = True Then
                ' The item text is padded with full-width spaces and cut to twenty characters so
                ' that the columns after it line up.
                wkErr = VB6.Format(loFileNM, "!@@@@@@@@@@@@@@@@@@@@@@") & "/エラー/" & Microsoft.VisualBasic.Left(wkErrItem & "　　　　　　　　　　　　　　　　　　　　　　　　　", 20) & "/" & wkAfterString
            Else
                wkErr = VB6.Format(loFileNM, "!@@@@@@@@@@@@@@@@@@@@@@") & "/ﾜｰﾆﾝｸﾞ/" & Microsoft.VisualBasic.Left(wkErrItem & "　　　　　　　　　　　　　　　　　　　　　　　　　", 20) & "/" & wkAfterString
            End If
        ElseIf wkErrKind = 3 Then   'Case "Warning"
            ' Kind 3 prints both counts right-aligned in three places.
            wkErr = VB6.Format(loFileNM, "!@@@@@@@@@@@@@@@@@@@@@@") & "/ﾜｰﾆﾝｸﾞ/ﾍｯﾀﾞｰ件数          " & VB6.Format(loGyoCnt, "@@@") & "件と明細件数" & VB6.Format(loRCnt, "@@@") & "件の不一致 /" & wkErrItem 'Changed
        End If
        ' The title and column heading are written only before the first entry of a run.
        If loAErrFlg = False Then
            PrintLine(4, String.Format("{0}　ファイルデータ確認リスト", JigyoInfo.Instance.エラーログ文字列))
            PrintLine(4, "　")
            'Add start 2013/10/17
            PrintLine(4, "ファイル名            /種類  /内容　　　　　　　　      　  　　　　　/    送付  　機関番号     科  診療年月 市町村   受給者番号   氏名                 生年月日 保区 保険番号   入外 負担 日数    点数       自己負担額  実診療  公１ 公２ 返戻  備考")
            'Add end 2013/10/17
        End If
        PrintLine(4, wkErr)
        ' Closing after each write leaves the log complete if a later step fails, and lets Notepad
        ' open it at the end.
        FileClose(4)

        ' Any entry, warning or error, marks the run as having problems and stops later calls from
        ' deleting the log or repeating the heading.
        loAErrFlg = True
    End Sub
End Class
