' Starts a single-instance WinForms program for one of three medical-expense business types,
' chosen from the executable's process name. It then opens Medic_ins.mdb through DAO, migrates the
' database when needed, and runs the menu form until it closes. The module fields gbSess and
' wkSess hold the one shared database and workspace. lofncConnectDB sets them, while both
' migration functions close them, copy files, and reconnect through lofncConnectDB, so migration
' must finish before any form touches gbSess. The remaining helpers are shared by the forms:
' moving focus by tab index, filling lists from code/name tables, building and showing validation
' messages from fixed IDs, and checking input.
Imports Vb = Microsoft.VisualBasic

Module Mod_Main

    ''' <summary>
    ''' Values for the EncFlg column of T_暗号化; LofncMdbUpdate_Enc writes その他設定 (9) into the single
    ''' row it inserts.
    ''' </summary>
    Public Enum Enum_EncryptionMode
        暗号化のみ = 0
        データ入力実施 = 1
        その他設定 = 9
    End Enum

#Region "共通定数・構造体宣言"

    ''' <summary>
    ''' Shared by every helper here; the migration functions close and replace it, so a reference
    ''' taken before a migration points to a closed database afterwards.
    ''' </summary>
    Public gbSess As DAO.Database '//データベース変数
    Public wkSess As DAO.Workspace
    Public gbSQL As String '//SQL文変数
    Public gbRequest As String '//共通リクエスト

    '//共通定数定義
    Public Const COM_OK_BTN As Short = 2          '//OKボタン
    Public Const COM_CAN_BTN As Short = 3         '//キャンセルボタン
    Public Const COM_OK As Short = 0              '//共通関数戻り値リターン
    Public Const COM_ERR As Short = 1             '//共通関数戻り値リターン
    Public Const COM_RED As Integer = &HFF&       '//警告文字設定用文字色

    '//基幹メッセージ構造体
    Public Structure FIRSTERR
        ''' <summary>
        ''' losubCheckFirstErr fills only obErrControl and szErrMsgNo; the two parameter fields are
        ''' left as the caller set them.
        ''' </summary>
        Dim obErrControl As Control     '//エラーの対象コントロールを格納
        Dim szErrMsgNo As String        '//エラーが発生した時のメッセージID
        Dim szErrMsg1 As String         '//メッセージパラメータ１
        Dim szErrMsg2 As String         '//メッセージパラメータ２
    End Structure
    Public iErrFlg As Short             '//エラーフラグ
    ''' <summary>
    ''' losubCheckFirstErr and lofncComMessageArray have ByRef parameters with the same names as
    ''' this field and szMsgAry below, so inside them the parameter is used and the caller chooses
    ''' which variable is updated.
    ''' </summary>
    Public typ_FirstErr As FIRSTERR     '//エラー項目格納用
    Public szMsgAry As String           '//メッセージ(結合用)
    Private Const COM_COMMON_MESSAGE_MAX As Short = 50    '//定数定義（COMMONMESSAGEのMAX数）
    Private Const COM_AP_MESSAGE_MAX As Short = 163       '//定数定義（APMESSAGEのMAX数）

#End Region

#Region "メッセージ構造体"

    '//メッセージパラメーター
    ' メッセージ構造体
    Public Structure MSG_INF
        Dim szMsgID As String         ' メッセージＩＤ
        Dim iBtn As Short             ' ボタン
        Dim iIcon As Short            ' Icon
        Dim iFocus As Short           ' デフォルトフォーカス設定
        Dim iModal As Short           ' モーダル設定
        Dim szBaseMsg As String       ' 基本文章
    End Structure
    Public typMessageTbl(213) As MSG_INF

#End Region

    ''' <summary>
    ''' Shared by both exception handlers below to record fatal exceptions before the generic
    ''' message box appears.
    ''' </summary>
    Private _Logger As New Management.Logger

    Public Sub Main()
        '//前後の/を取ったApplication.Info.DirectoryPathにAssembly名をつなげた文字列を
        'Mutexの名称として使用する
        'AssemblyInfoなどは変更してアプリケーション毎に異なるように設定しておくこと
        Dim mutexName As String = Replace(My.Application.Info.DirectoryPath, "\", "/") + "_" + My.Application.Info.AssemblyName
        Dim createdNew As Boolean
        'ミューテックスの所有権を要求する
        Dim objApp As New System.Threading.Mutex(True, mutexName, createdNew)

        Try

            If createdNew = False Then
                'ミューテックスを得られなかった場合は、すでに起動していると判断する
                Dim wkLine As String = ""
                wkLine = wkLine & String.Format("{0}。", _
                Process.GetCurrentProcess.ProcessName) & vbCr
                wkLine = wkLine & "2重起動はできません。"
                ' Return inside the Try still runs the Finally block, so the second instance
                ' closes its mutex handle before exiting.
                MsgBox(wkLine, MsgBoxStyle.Critical, "処理確認") : Return
            End If

            'UIスレッド上の例外ハンドリング
            AddHandler Application.ThreadException, AddressOf Application_ThreadException
            'その他スレッド上の例外ハンドリング
            AddHandler Threading.Thread.GetDomain.UnhandledException, AddressOf Application_UnhandledException

            Dim iRcd As Short
            Dim objRS As DAO.Recordset
            Dim wkCount As Short
            Dim b暗号化テーブル存在しない As Boolean


            '//Windows XPで起動するとき、テーマとスタイルを有効にし
            System.Windows.Forms.Application.EnableVisualStyles()
            '//テキストコントロール上でのレンダリングを、GDI+に変更
            Application.SetCompatibleTextRenderingDefault(False)

            '起動プログラムにより事業区分を初期化（逆に、起動プログラムの名称が事業区分毎に異なっていないと、動作しない）
            Dim enumJigyoKubun As JigyoInfo.Enum_JigyoKubun
            ' ProcessName is the executable name without its extension; any name other than the
            ' three listed throws, so renaming the executable stops startup before the database is
            ' opened.
            Select Case (Process.GetCurrentProcess.ProcessName)
                Case "乳幼児自動償還システム"
                    enumJigyoKubun = JigyoInfo.Enum_JigyoKubun.K01乳幼児
                Case "ひとり親家庭等医療費入力システム"
                    enumJigyoKubun = JigyoInfo.Enum_JigyoKubun.K02ひとり親
                Case "重度心身障害者医療費入力システム"
                    enumJigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障
                Case Else
                    Throw New Exception(String.Format("EXE名が想定外（'{0}','{1}','{2}'以外）: {3}", "乳幼児自動償還システム", "ひとり親家庭等医療費入力システム", "重度心身障害者医療費入力システム", Process.GetCurrentProcess.ProcessName))
            End Select
            ' The business type is kept in enumJigyoKubun as well, because the encryption
            ' migration below runs only for K03重度心障.
            JigyoInfo.Init(enumJigyoKubun)

            'データベース接続
            If lofncConnectDB() = False Then
                Dim wkLine As String = ""
                wkLine = wkLine & "データベースの接続に失敗しました。" & vbCr
                MsgBox(wkLine, MsgBoxStyle.Critical, "処理確認") : End
            End If

            '基本テーブルのフィールド数をチェック
            objRS = gbSess.OpenRecordset("SELECT * FROM T_基本", DAO.RecordsetTypeEnum.dbOpenSnapshot) '//テーブルオープン

            ' A T_基本 with exactly seven columns marks the layout that lofncMdbUpdate replaces;
            ' those seven are the columns it copies into the new file, and any other count skips
            ' that migration.
            iRcd = objRS.Fields.Count                        '//フィールド数取得
            objRS.Close() : objRS = Nothing
            If iRcd = 7 Then                                '//イベントプロシージャで実行
                '//データベースのアップデート
                If lofncMdbUpdate() = False Then
                    Dim wkLine As String = ""
                    wkLine = wkLine & "データベースのアップデートに失敗しました。" & vbCr
                    MsgBox(wkLine, MsgBoxStyle.Critical, "処理確認") : End
                End If
            End If

            'データベースが暗号化対応版か否かを判定し、対応している場合は必要に応じてデータベースをアップデート
            Dim objTabledef As DAO.TableDef
            b暗号化テーブル存在しない = True
            ' The table name is compared case-insensitively; finding T_暗号化 means the encryption
            ' migration has already been applied.
            For Each objTabledef In gbSess.TableDefs()
                If objTabledef.Name.Equals("T_暗号化", StringComparison.OrdinalIgnoreCase) = True Then
                    '暗号化処理対応済み（T_暗号化 ﾃｰﾌﾞﾙ存在）
                    b暗号化テーブル存在しない = False
                    Exit For
                End If
            Next

            ' Only the K03 business type gets T_暗号化 created here; the other two types continue
            ' with whatever tables the file already has.
            If b暗号化テーブル存在しない = True AndAlso enumJigyoKubun = JigyoInfo.Enum_JigyoKubun.K03重度心障 Then
                'データベースのアップデート
                If LofncMdbUpdate_Enc() = False Then
                    Dim wkLine As String = ""
                    wkLine = wkLine & "データベースのアップデートに失敗しました。" & vbCr
                    MsgBox(wkLine, MsgBoxStyle.Critical, "処理確認") : End
                End If
            Else
            End If


            ' Application.Run blocks until the menu form closes; settings are saved and the mutex
            ' released only when it returns normally.
            Application.Run(New Frm_Menu)
            My.Settings.Save()
            objApp.ReleaseMutex()
        Finally
            'ミューテックスを開放する
            If objApp IsNot Nothing Then objApp.Dispose()
        End Try
    End Sub


#Region "共通関数"

    ''' <summary>
    ''' Handling ThreadException keeps the message loop running after the message box, so the user
    ''' can continue in the current form.
    ''' </summary>
    Public Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        Dim ex As Exception = e.Exception
        _Logger.Fatal(ex)
        showErrorMessage()
    End Sub

    ''' <summary>
    ''' UnhandledException only notifies; the process still ends after the log entry and message
    ''' box.
    ''' </summary>
    Public Sub Application_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception = DirectCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then
            _Logger.Fatal(ex)
            showErrorMessage()
        End If
    End Sub

    Private Sub showErrorMessage()
        MsgBox("大変申し訳ございません。アプリケーションでエラーが発生しました。" + vbCrLf + _
               "しばらくお待ちいただいてから、再度ご利用ください。" + vbCrLf + vbCrLf + _
               "改善しない場合は、ヘルプデスクまでお知らせください。", _
               MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Exclamation Or MsgBoxStyle.Critical, _
               "アプリケーションエラー")
    End Sub

    '//データベース接続関数
    '**  機能:データベースへの接続を行う
    '** 戻値:接続 = True 未接続 = False
    Public Function lofncConnectDB() As Boolean

        lofncConnectDB = False                   '//戻り値初期化
        ' The file is always Medic_ins.mdb beside the executable, and Workspaces(0) is the
        ' engine's default workspace. There is no error handling, so an open failure throws to the
        ' caller rather than returning False.
        gbSess = DAODBEngine_definst.OpenDatabase(My.Application.Info.DirectoryPath & "\Medic_ins.mdb")
        wkSess = DAODBEngine_definst.Workspaces(0)
        lofncConnectDB = True                   '//戻り値設定
    End Function

    '//データベース切断関数
    '**  機能:データベースへの切断を行う
    '** 戻値:切断 = True 未切断 = False
    Public Function lofncDisConnect() As Boolean

        lofncDisConnect = False             '//戻り値初期化
        ' The database is closed before the workspace, and both globals are cleared so later use
        ' fails visibly rather than reaching a closed object.
        gbSess.Close()                    '//データベースクローズ
        gbSess = Nothing                  '//オブジェクト削除
        wkSess.Close()                    '//データベースクローズ
        wkSess = Nothing                  '//オブジェクト削除
        lofncDisConnect = True              '//戻り値設定
    End Function

    '//フォームのコントロールオブジェクトの数、
    '//TABINDEXの値をコントロールオブジェクト配列に格納する
    '**  機能:コントロールオブジェクトの数、TABINDEXの値を配列に格納する処理
    Public Sub losubControlmember(ByRef fname As Object, ByRef cmember() As Control)
        ' Builds a lookup where each slot index equals a control's TabIndex, for use by
        ' losubNextfocus. cmember needs at least (highest TabIndex + 1) slots, and two controls
        ' with the same TabIndex leave the later one in the slot. Only the form's direct Controls
        ' are visited, not controls inside containers.
        Dim wi As Short, i As Short, wTop As Short
        Dim tfrm As Object
        ' Resume Next makes a TabIndex outside cmember's bounds skip that control silently instead
        ' of failing.
        On Error Resume Next

        '//Tagプロパティに格納されているTABINDEXをcmemberに格納
        wTop = fname.Controls.Count
        For i = 0 To wTop - 1
            wi = fname.Controls(i).TabIndex
            cmember(wi) = fname.Controls(i)
        Next
    End Sub

    '//次フォーカス表示関数
    '**  機能:次のフォーカスを設定する処理
    Public Sub losubNextfocus(ByRef fname As Object, ByRef cmember() As Control, ByRef wkCnt As Short)
        ' Moves focus to the next slot of the array built by losubControlmember, wrapping at wkCnt
        ' and skipping controls whose TabStop is False. For example, with wkCnt = 5 and the active
        ' control at TabIndex 4, wi becomes 5, wraps to 0, and slot 0 gets focus if its TabStop is
        ' True.
        Dim wi As Short

        On Error GoTo errhandle

        '//共通のSubであるためTxtModel.TabIndexではなくfname.ActiveControl.TabIndexを使用する
        wi = fname.ActiveControl.TabIndex

' The error handler resumes here, so an empty slot (whose TabStop access raises an error) is
' stepped over by the increment below.
nextcontrol:
        wi = wi + 1
        If wi = wkCnt Then
            wi = 0
        End If

        '//次のコントロールがTabStop = Falseになっているかどうかチェックしている
        While cmember(wi).TabStop = False

            '//TabStop = False である場合
            wi = wi + 1

            If wi = wkCnt Then
                wi = 0
            End If

        End While

        cmember(wi).Focus()
        Exit Sub

errhandle:
        If Err.Number <> 0 Then
            Err.Clear()
            Resume nextcontrol
        End If
    End Sub

    '//コンボボックスにデータベース内容を設定する関数
    'DBから取得する内容
    '     No   |  Name
    '-----------|------------
    '     1    |   本務
    '-----------|------------
    '     2    |    非           -> Text（Name)
    '-----------|------------
    '     3    |    現
    '-----------|------------
    '     ・       ・
    '-----------|------------
    '**  機能:選択肢にテーブルの内容を表示する処理
    Public Function lofncSetCombo(ByRef wkTbl As String, ByRef wkConbo As System.Windows.Forms.ComboBox) As Boolean
        Dim iRsCnt As Short
        Dim objRS As DAO.Recordset
        Dim wcode As Short
        Dim WkName As String
        lofncSetCombo = False                               '//関数値初期化
        ' wkTbl may be a table name or a SELECT, as long as each row has numeric "code" and "name"
        ' fields; code goes into a Short, so larger values raise an overflow. The combo is cleared
        ' only when rows exist, so an empty source leaves the previous items in place.
        objRS = gbSess.OpenRecordset(wkTbl, DAO.RecordsetTypeEnum.dbOpenSnapshot)              '//テーブルオープン
        If objRS.RecordCount = 0 Then
        Else                                                '//対象テーブルデータが存在する場合
            wkConbo.Items.Clear()                           '表示クリア

            '//テーブル内のレコードが存在する場合は繰り返し処理
            Do Until objRS.EOF
                wcode = objRS.Fields("code").Value
                WkName = objRS.Fields("name").Value

                ' 表示例：（3,入院）
                wkConbo.Items.Add(wcode & ":" & WkName)

                ' Count - 1 is the index of the item just added, so the code can be read back from
                ' the selected index without parsing the text.
                Call Compatibility.VB6.SetItemData(wkConbo, wkConbo.Items.Count - 1, wcode) 'その行に相当するIDデータを設定
                objRS.MoveNext()                          '//テーブルの内容を読込み
            Loop
        End If
        objRS.Close() : objRS = Nothing                     '//データセットクローズ,オブジェクト削除
        lofncSetCombo = True
    End Function

    ''' <summary>
    ''' ListBox overload with the same row format and item data, except that the list is never
    ''' cleared, so calling it twice appends a second copy of every row.
    ''' </summary>
    Public Function lofncSetCombo(ByRef wkTbl As String, ByRef wkList As System.Windows.Forms.ListBox) As Boolean
        Dim iRsCnt As Short
        Dim objRS As DAO.Recordset
        Dim wcode As Short
        Dim WkName As String
        lofncSetCombo = False

        objRS = gbSess.OpenRecordset(wkTbl, DAO.RecordsetTypeEnum.dbOpenSnapshot)              '//テーブルオープン
        If objRS.RecordCount = 0 Then
        Else                                                '//対象テーブルデータが存在する場合

            '//テーブル内のレコードが存在する場合は繰り返し処理
            Do Until objRS.EOF
                wcode = objRS.Fields("code").Value
                WkName = objRS.Fields("name").Value

                wkList.Items.Add(wcode & ":" & WkName)

                Call Compatibility.VB6.SetItemData(wkList, wkList.Items.Count - 1, wcode)
                objRS.MoveNext()                          '//テーブルの内容を読込み
            Loop
        End If
        objRS.Close() : objRS = Nothing                     '//データセットクローズ,オブジェクト削除
        lofncSetCombo = True
    End Function


    '//マスタIDチェックデジットチェック
    '**  機能:証感染医療受給者証交付申請書 11桁入力時にデジットチェックを行う処理
    Public Function lofncCheckDigit(ByRef wkNo As String) As String

        Dim iEndflg As Short

        Dim szWkInsNo As String
        Dim iSum As Integer
        Dim iWari As Integer
        Dim strWork1 As String
        Dim strWork2 As String

        Dim i As Short

        lofncCheckDigit = ""

        '//データセット（加入者台帳管理番号）設定
        szWkInsNo = StrReverse(wkNo)

        '//変数初期化
        strWork1 = 0
        strWork2 = 0

        '//チェックデジット処理（奇数番目の値に２を掛ける）
        For i = 1 To 11 Step 2

            '//逆順のため右から奇数番目の数字（i= 11の場合は先頭の数字）
            strWork1 = Val(Mid(szWkInsNo, i, 1)) * 2       '//戻り偶数一桁目

            strWork1 = Compatibility.VB6.Format(strWork1, "00")                         '//前ゼロUP

            iSum = iSum + CDbl(Strings.Left(strWork1, 1)) + CDbl(Strings.Right(strWork1, 1))

        Next

        '//チェックデジット処理（偶数番目の値をそのまま足す）
        For i = 2 To 10 Step 2

            '//i= 2 〜 10の場合、逆順のため右から偶数向け数字
            strWork2 = Val(Mid(szWkInsNo, i, 1))
            ' Even positions are formatted "0d", so they add 0 + d, which is just the digit.
            strWork2 = Compatibility.VB6.Format(strWork2, "00")

            iSum = iSum + CDbl(Strings.Left(strWork2, 1)) + CDbl(Strings.Right(strWork2, 1))
        Next

        '//１０の位をきりすてる
        iSum = CInt(Compatibility.VB6.Format(iSum, "00"))

        ' The largest possible total is 6 × 9 + 5 × 9 = 99, so iSum has one or two digits. The
        ' last digit of (first digit × 10 − last digit) is the digit that brings the total up to a
        ' multiple of ten. For example, 45 gives 40 − 5 = 35, which returns "5"; 7 gives 70 − 7 =
        ' 63, which returns "3"; and 40 gives 40, which returns "0".
        iSum = CDbl(Left(CStr(iSum), 1)) * 10 - CDbl(Right(CStr(iSum), 1))

        lofncCheckDigit = Right(iSum, 1)

    End Function

    '//エントリーフィールド復帰処理
    '**  機能:エントリーフィールドの背景色を復帰する処理
    '**  機能:コントロール内の背景色をエントリーフィールド色に変更する
    Public Sub losubEntRepaint(ByRef obForm As Form, ByRef ctlTarget As Control)
        ' The system window background colour follows the Windows setting rather than a fixed white.
        ctlTarget.BackColor = System.Drawing.SystemColors.Window
    End Sub

    '*******************************************************************************
    '   Machine    :             Date:  05/11/29
    '   Name       : lofncComMessageArray
    '   Feature    :  COMMONMESSAGE検索関数
    '   Parameter  : ＩＮ： szErrCd    -- メッセージID
    '   Parameter  : ＩＮ： szMsgAry   -- メッセージ構造体の格納先
    '   Parameter  : ＩＮ/ＯＵＴ：   -- メッセージの可変部分の値
    '*******************************************************************************
    Public Function lofncComMessageArray(ByRef szErrCd As String, _
                        ByRef szMsgAry As String, _
                        ByRef bDspflg As Boolean, _
                        ByVal ParamArray szMsgArgs() As Object) As Short

        Dim i As Short
        Dim wdUbound As Short
        Dim wdLbound As Short
        Dim ijj As Short
        Dim szMsgargs2() As String
        Dim stErrMsg As MSG_INF
        On Error GoTo errhandle
        Dim szParam() As String = New String(0) {}
        Dim wkFnlMsg As String
        Dim wkBtn As String
        Dim wkRtnName As Short
        Dim wkIcon As Short
        Dim wkModar As Short

        '// メッセージ表示用
        If bDspflg = True Then
            ' In display mode szMsgAry must already begin with "[ID]" as written by
            ' Com_GetErrMsgInfo; characters 2 to 6 are the ID, for example "[ERR02]..." yields
            ' "ERR02". The lookup only supplies style flags here, so an empty argument array is
            ' enough.
            Call Com_GetErrMsgInfo(Mid(szMsgAry, 2, 5), stErrMsg, szParam)

            ' The MsgBoxStyle values add up to one style; for ERR01, OkOnly 0 + Critical 16 +
            ' DefaultButton1 0 + SystemModal 4096 = 4112. The whole accumulated text is shown at
            ' once.
            wkModar = stErrMsg.iBtn + stErrMsg.iIcon + stErrMsg.iFocus + stErrMsg.iModal
            ' OK and Yes map to COM_OK_BTN, Cancel and No to COM_CAN_BTN; any other result leaves
            ' the return value at 0.
            Select Case MsgBox(szMsgAry, wkModar, "入力チェック")
                    '// ＯＫ押下時
                Case MsgBoxResult.Ok
                    lofncComMessageArray = COM_OK_BTN

                    '// ｷｬﾝｾﾙ押下時
                Case MsgBoxResult.Cancel
                    lofncComMessageArray = COM_CAN_BTN

                    '// はい押下時
                Case MsgBoxResult.Yes
                    lofncComMessageArray = COM_OK_BTN

                    '// いいえ押下時
                Case MsgBoxResult.No
                    lofncComMessageArray = COM_CAN_BTN
                    Exit Function
            End Select

        Else

            ' //値チェック
            ' //配列の実体数が1の時はszMsgArgsを渡す　それ以外は一度szMsgに格納して渡す
            wdLbound = LBound(szMsgArgs)
            wdUbound = UBound(szMsgArgs)

            If wdUbound <> -1 Then
                ReDim szMsgargs2(wdUbound)
                For ijj = wdLbound To wdUbound
                    szMsgargs2(ijj) = szMsgArgs(ijj)
                Next
            Else
                ReDim szMsgargs2(0)
            End If

            wkRtnName = Com_GetErrMsgInfo(szErrCd, stErrMsg, szMsgargs2)
            ' The formatted line and a CrLf are appended to the caller's string; an unknown ID
            ' leaves szBaseMsg unset, so only the line break is added. This path returns 0.
            szMsgAry = szMsgAry & stErrMsg.szBaseMsg & vbCrLf
            Exit Function
        End If

        Exit Function

errhandle:
        lofncComMessageArray = COM_ERR
    End Function

    '*******************************************************************************
    '   Machine    :             Date:  05/11/28
    '   Name       : losubCheckFirstErr
    '   Feature    : FIRSTERR型構造体に値をセットする共通関数
    '                エラー項目チェック（ＴｂｃｔｒｌＮｏ：小さい項目を一番エラー項目とする
    '   Return     :
    '   Parameter  : FIRSTERR型構造体     -- セットする値を格納する project内の構造体
    '              : オブジェクト         -- 対象のコントロール名
    '              : メッセージＮＯ      -- セットするメッセージＮＯ
    '*******************************************************************************
    Public Sub losubCheckFirstErr(ByRef typ_FirstErr As FIRSTERR, ByVal obControl As Object, _
                                ByVal szErrMsgNo As String, _
                                ByVal szErrMsg1 As String, ByVal szErrMsg2 As String)

        ' Keeps the error for the control with the lowest TabIndex among all calls since the
        ' caller last cleared szErrMsgNo; calls with an empty message ID change nothing.
        If typ_FirstErr.szErrMsgNo <> "" And szErrMsgNo <> "" Then
            '//２回目以降
            If typ_FirstErr.obErrControl IsNot Nothing And obControl IsNot Nothing Then

                ' For example, with TabIndex 5 stored, a new error on TabIndex 3 replaces it and
                ' one on TabIndex 7 does not. TabIndex is read late-bound from the Object
                ' parameter.
                If typ_FirstErr.obErrControl.TabIndex > obControl.TabIndex Then
                    '//小さいタブインデックスはより奥のためその項目をセット
                    typ_FirstErr.obErrControl = obControl
                    typ_FirstErr.szErrMsgNo = szErrMsgNo
                End If
            ElseIf Not obControl Is Nothing Then

                typ_FirstErr.obErrControl = obControl

                typ_FirstErr.szErrMsgNo = szErrMsgNo
            End If
        ElseIf szErrMsgNo <> "" Then
            '//１回目
            typ_FirstErr.obErrControl = obControl

            typ_FirstErr.szErrMsgNo = szErrMsgNo
        End If

        Exit Sub
    End Sub

    '*******************************************************************************
    '   Machine    :             Date:  05/11/09
    '   Name       : Com_GetErrMsgInfo
    '   Feature    :  共通メッセージ判別関数
    '   Return     :  0:正常終了   1:異常終了
    '   Parameter  : ＩＮ： szMsgID  -- メッセージID
    '   Parameter  : ＩＮ： typMsg   -- メッセージ構造体の格納先
    '   Parameter  : ＩＮ/ＯＵＴ：   -- メッセージの可変部分の値
    '*******************************************************************************
    Public Function Com_GetErrMsgInfo(ByRef szMsgID As String, _
                                        ByRef typMsg As MSG_INF, _
                                        ByRef szMsgArgs() As String) As Short

        Dim i As Short
        Dim wdUbound As Short
        Dim szWkMsg As String
        Dim wkFnlMsg As String
        Dim wkcon1 As Short
        Dim wkcon2 As Short
        Dim wkCnt As Short
        Dim wkpara() As String
        Dim j As Short
        Dim wkMin As Short
        Dim wkLBound As Short

        Dim obMessageInf As MSG_INF

        On Error GoTo errhandle

        ' Only ERR01 to ERR06 are known; any other ID returns COM_ERR before typMsg is touched.
        ' The ID must stay five characters, because lofncComMessageArray reads it back from the
        ' bracketed prefix by position.
        Select Case szMsgID                                            ' //構造体
            Case "ERR01"
                typMsg.szMsgID = "ERR01"
                typMsg.iBtn = MsgBoxStyle.OkOnly
                typMsg.iIcon = MsgBoxStyle.Critical
                typMsg.iFocus = MsgBoxStyle.DefaultButton1
                typMsg.iModal = MsgBoxStyle.SystemModal
                typMsg.szBaseMsg = "%sは必ず入力してください。　"
            Case "ERR02"
                typMsg.szMsgID = "ERR02"
                typMsg.iBtn = MsgBoxStyle.OkOnly
                typMsg.iIcon = MsgBoxStyle.Critical
                typMsg.iFocus = MsgBoxStyle.DefaultButton1
                typMsg.iModal = MsgBoxStyle.SystemModal
                typMsg.szBaseMsg = "%sの入力に誤りがあります。　"
            Case "ERR03"
                typMsg.szMsgID = "ERR03"
                typMsg.iBtn = MsgBoxStyle.OkOnly
                typMsg.iIcon = MsgBoxStyle.Critical
                typMsg.iFocus = MsgBoxStyle.DefaultButton1
                typMsg.iModal = MsgBoxStyle.SystemModal
                typMsg.szBaseMsg = "%sに請求月より未来の年月が入力されています。　"
            Case "ERR04"
                typMsg.szMsgID = "ERR04"
                typMsg.iBtn = MsgBoxStyle.OkOnly
                typMsg.iIcon = MsgBoxStyle.Critical
                typMsg.iFocus = MsgBoxStyle.DefaultButton1
                typMsg.iModal = MsgBoxStyle.SystemModal
                typMsg.szBaseMsg = "請求月にシステム日付より未来の年月が入力されています。　"
            Case "ERR05"
                typMsg.szMsgID = "ERR05"
                typMsg.iBtn = MsgBoxStyle.OkOnly
                typMsg.iIcon = MsgBoxStyle.Critical
                typMsg.iFocus = MsgBoxStyle.DefaultButton1
                typMsg.iModal = MsgBoxStyle.SystemModal
                typMsg.szBaseMsg = "%sの値が最大値を超えています。　"
            Case "ERR06"
                typMsg.szMsgID = "ERR06"
                typMsg.iBtn = MsgBoxStyle.OkOnly
                typMsg.iIcon = MsgBoxStyle.Critical
                typMsg.iFocus = MsgBoxStyle.DefaultButton1
                typMsg.iModal = MsgBoxStyle.SystemModal
                typMsg.szBaseMsg = "生年月日に実診療年月より未来の年月が入力されています。　"
            Case Else
                Return COM_ERR
        End Select                                                     ' //構造体

        wkFnlMsg = typMsg.szBaseMsg
        wkCnt = 0                                                      ' //配列数

        ' Counts "%s" placeholders case-insensitively, so "%S" also counts; ERR04 and ERR06 have
        ' none.
        For i = 1 To Len(wkFnlMsg) Step 1
            If StrConv(Mid(wkFnlMsg, i, 2), vbLowerCase) = "%s" Then         ' //値を取得する場所は有るか？
                wkCnt = wkCnt + 1
            End If
        Next

        wdUbound = UBound(szMsgArgs)

        ' The argument array is sized to placeholders + 1. wkLBound is still 0 here, so copying
        ' starts at index 0, and more arguments than that size raises an index error that the
        ' handler turns into COM_ERR. Without placeholders the arguments are ignored.
        If (wkCnt <> 0) Then
            ReDim wkpara(wkCnt)
            For i = wkLBound To wdUbound
                wkpara(i) = szMsgArgs(i)
            Next
        Else
            ReDim wkpara(0)
        End If

        wkLBound = LBound(szMsgArgs)
        szWkMsg = ""
        j = 0

        For i = 1 To Len(wkFnlMsg) Step 1
            If StrConv(Mid(wkFnlMsg, i, 2), vbLowerCase) = "%s" Then
                szWkMsg = szWkMsg & wkpara(j)                               ' //取得した場所に分割して
                i = i + 1
                j = j + 1
            ElseIf StrConv(Mid(wkFnlMsg, i, 2), vbLowerCase) = "%n" Then
                szWkMsg = szWkMsg & vbCrLf
                i = i + 1
            Else
                szWkMsg = szWkMsg & Mid(wkFnlMsg, i, 1)
            End If
        Next

        ' The "[ID]" prefix is what lofncComMessageArray later parses to find the message style.
        typMsg.szBaseMsg = "[" & szMsgID & "]" & szWkMsg

        Return COM_OK

errhandle:
        Return COM_ERR

    End Function

    ''' <summary>
    ''' Returns True only when every character takes more than one byte in Shift_JIS, meaning all
    ''' are full-width. Half-width katakana encode as one byte and give False, and an empty string
    ''' gives True because the loop never exits early.
    ''' </summary>
    Public Function losubChkZenkaku(ByVal wkChkStr As String) As Boolean

        Dim SJIS As System.Text.Encoding                      ' //Shift JIS用エンコード取得
        Dim i As Int32
        Dim wkChar As String

        losubChkZenkaku = False

        ' //バイト数を換算して判断する方法
        SJIS = System.Text.Encoding.GetEncoding("Shift_JIS")   ' //Shift JIS用エンコード取得

        For i = 1 To Len(wkChkStr)                             ' //1文字づつ判断
            wkChar = Mid(wkChkStr, i, 1)
            ' //GetByteCount関数を使ってByte数を数える
            If SJIS.GetByteCount(Mid(wkChkStr, i, 1)) = 1 Then
                Exit For
            End If
        Next

        ' After a normal finish i is Len + 1; an Exit For leaves i pointing at the first one-byte
        ' character.
        If i > Len(wkChkStr) Then
            losubChkZenkaku = True
        Else

        End If
        Exit Function

    End Function

    '//数字チェック共通関数
    '**  機能:コントロールオブジェクト内の値が数字なのかチェックする関数
    Public Function lofncCheckNumeric(ByRef wkCTL As Control, ByRef wkName As String) As Boolean
        Dim wkMsg As String

        ' Blank or space-only text returns False (the function's default) without a message, so
        ' callers cannot tell blank from invalid by the result alone.
        If Trim(wkCTL.Text) = "" Then
            Exit Function
        End If

        '//数字チェック
        lofncCheckNumeric = False                          '//戻り値初期化

        ' IsNumeric accepts any text Visual Basic can convert to a number, so signs and decimal
        ' points pass this check.
        If Not (IsNumeric(wkCTL.Text)) Then                '//数字でない場合
            wkMsg = ""
            wkMsg = wkMsg & wkName & "の入力に誤りがあります" & vbCr
            MsgBox(wkMsg, vbExclamation, "処理確認")
            wkCTL.Focus()               '//オブジェクトフォーカスセット
            Exit Function
        Else
            lofncCheckNumeric = True
        End If
    End Function

    ''' <summary>
    ''' Replaces Medic_ins.mdb with the template Medic_ins_NEW.mdb, keeping the old file as
    ''' Medic_ins_OLD.mdb (overwriting any earlier backup). It then empties T_設定 and T_基本 in the new
    ''' file and refills them row by row from the backup. Other tables keep the template's contents,
    ''' and the function finishes by reconnecting through lofncConnectDB.
    ''' </summary>
    Public Function lofncMdbUpdate() As Boolean
        Dim iOpcd As Short       ' //オープンコード
        Dim wkMsg As String      ' //メッセージ内容
        Dim wKQuery As String
        Dim rs As DAO.Recordset
        Dim oldRs As DAO.Recordset
        Dim oldDB As DAO.Database
        Dim iRecCnt As Short

        lofncMdbUpdate = False

        ' DBクローズ
        gbSess.Close()
        gbSess = Nothing

        wkSess.Close()
        wkSess = Nothing

        FileCopy(My.Application.Info.DirectoryPath & "\Medic_ins.mdb", My.Application.Info.DirectoryPath & "\Medic_ins_OLD.mdb")
        FileCopy(My.Application.Info.DirectoryPath & "\Medic_ins_NEW.mdb", My.Application.Info.DirectoryPath & "\Medic_ins.mdb")

        ' DBオープン
        gbSess = DAODBEngine_definst.OpenDatabase(My.Application.Info.DirectoryPath & "\Medic_ins.mdb")

        oldDB = DAODBEngine_definst.OpenDatabase(My.Application.Info.DirectoryPath & "\Medic_ins_OLD.mdb")


        '///////////////////////////////////////
        '//設定テーブル
        '///////////////////////////////////////
        ' DELETE:設定TBL
        wKQuery = ""
        wKQuery = wKQuery & "DELETE * FROM T_設定"
        gbSess.Execute(wKQuery)

        wKQuery = ""
        wKQuery = wKQuery & "select * from T_設定"
        rs = gbSess.OpenRecordset(wKQuery, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' 追加
        oldRs = oldDB.OpenRecordset(wKQuery, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Only zero versus nonzero matters here; DAO reports a nonzero count when the recordset
        ' has any rows.
        iRecCnt = oldRs.RecordCount

        '取得レコードが0件ならここで終了
        If iRecCnt = 0 Then
        Else

            '先頭へ
            oldRs.MoveFirst()

            '終わりまで
            Do Until oldRs.EOF
                rs.AddNew()
                'データセット
                With rs.Fields
                    .Item("type").Value = (oldRs.Fields.Item("type").Value)
                    .Item("kencd").Value = (oldRs.Fields.Item("kencd").Value)
                    .Item("tencd").Value = (oldRs.Fields.Item("tencd").Value)
                    .Item("no").Value = (oldRs.Fields.Item("no").Value)
                    .Item("eda").Value = (oldRs.Fields.Item("eda").Value)
                    .Item("name").Value = (oldRs.Fields.Item("name").Value)
                    .Item("insurance").Value = (oldRs.Fields.Item("insurance").Value)
                    .Item("hospitalization").Value = (oldRs.Fields.Item("hospitalization").Value)
                    .Item("treatment").Value = (oldRs.Fields.Item("treatment").Value)
                    .Item("request").Value = (oldRs.Fields.Item("request").Value)
                    .Item("path").Value = (oldRs.Fields.Item("path").Value)
                    'ver1.1
                    .Item("Ver").Value = "1.10"
                End With

                ' An argument of 1 is DAO's regular update, which commits the new row immediately.
                rs.Update(1)

                oldRs.MoveNext()
            Loop

            'クローズ
            rs.Close()
            rs = Nothing

            'クローズ
            oldRs.Close()
            oldRs = Nothing

        End If

        '///////////////////////////////////////
        '//基本テーブル
        '///////////////////////////////////////
        ' DELETE:基本TBL
        wKQuery = ""
        wKQuery = wKQuery & "DELETE * FROM T_基本"
        gbSess.Execute(wKQuery)

        wKQuery = ""
        wKQuery = wKQuery & "select * from T_基本"
        rs = gbSess.OpenRecordset(wKQuery, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' 追加
        oldRs = oldDB.OpenRecordset(wKQuery, DAO.RecordsetTypeEnum.dbOpenDynaset)

        iRecCnt = oldRs.RecordCount

        '取得レコードが0件ならここで終了
        If iRecCnt = 0 Then
        Else

            '先頭へ
            oldRs.MoveFirst()

            '終わりまで
            Do Until oldRs.EOF
                rs.AddNew()
                'データセット
                With rs.Fields
                    ' These seven columns are the ones whose count Main checks to decide whether
                    ' this migration runs.
                    .Item("code").Value = (oldRs.Fields.Item("code").Value)
                    .Item("recipient").Value = (oldRs.Fields.Item("recipient").Value)
                    .Item("name").Value = (oldRs.Fields.Item("name").Value)
                    .Item("birthday").Value = (oldRs.Fields.Item("birthday").Value)
                    .Item("n_insurance").Value = (oldRs.Fields.Item("n_insurance").Value)
                    .Item("n_insurance_no").Value = (oldRs.Fields.Item("n_insurance_no").Value)
                    .Item("n_ratio").Value = (oldRs.Fields.Item("n_ratio").Value)

                End With

                rs.Update(1)

                oldRs.MoveNext()
            Loop


            'クローズ
            rs.Close()
            rs = Nothing

            'クローズ
            oldRs.Close()
            oldRs = Nothing

        End If

        gbSess.Close()
        gbSess = Nothing

        'クローズ
        oldDB.Close()
        oldDB = Nothing

        ' lofncConnectDB reassigns both gbSess and wkSess; the workspace closed at the start is
        ' reopened here.
        If lofncConnectDB() = False Then
            wkMsg = ""
            wkMsg = wkMsg & "データベースの接続に失敗しました。" & vbCr
            MsgBox(wkMsg, MsgBoxStyle.Critical, "処理確認") : End
        End If

        lofncMdbUpdate = True
    End Function

    '暗号化対応版のデータベースへバージョンアップした場合に使用するメソッド（暗号化フラグを  T_設定  テーブルへ保存するためのテーブルを作成 etc. )
    Public Function LofncMdbUpdate_Enc() As Boolean
        Dim iOpcd As Short       '//オープンコード
        Dim wkMsg As String      '//メッセージ内容
        Dim wkTbl_name As String
        Dim wKQuery As String
        Dim rs As DAO.Recordset
        Dim oldDB As DAO.Database
        Dim iRecCnt As Short
        Dim objTableDef As DAO.TableDef

        wkTbl_name = "T_暗号化"                        ' //暗号化フラグを記録するテーブル（バージョン 1.40 で追加）

        LofncMdbUpdate_Enc = False

        '// DBクローズ
        gbSess.Close()
        gbSess = Nothing
        wkSess.Close()
        wkSess = Nothing

        '// 念のため、古いデータベースのバックアップを作成
        FileCopy(My.Application.Info.DirectoryPath & "\Medic_ins.mdb", My.Application.Info.DirectoryPath & "\Medic_ins_OLD.mdb")

        '//DBオープン
        gbSess = DAODBEngine_definst.OpenDatabase(My.Application.Info.DirectoryPath & "\Medic_ins.mdb")

        '// 崩さないよう、古いデータベースを保持
        '//       データベースオープン
        oldDB = DAODBEngine_definst.OpenDatabase(My.Application.Info.DirectoryPath & "\Medic_ins_OLD.mdb")

        '暗号化処理関係
        objTableDef = gbSess.CreateTableDef(wkTbl_name)
        ' Field type 3 is DAO's 16-bit integer type; the table has to be appended to TableDefs
        ' before it can be opened as a recordset.
        objTableDef.Fields.Append(objTableDef.CreateField("EncFlg", 3)) 'フィールド作成（Short型）
        gbSess.TableDefs.Append(objTableDef)
        objTableDef = Nothing

        rs = gbSess.OpenRecordset(wkTbl_name)
        rs.AddNew()
        rs.Fields("EncFlg").Value = Enum_EncryptionMode.その他設定 '暗号化情報を INSERT
        rs.Update(1)

        rs.Close() '//クローズ

        wKQuery = ""
        wKQuery = wKQuery & "select * from T_設定"
        rs = gbSess.OpenRecordset(wKQuery, DAO.RecordsetTypeEnum.dbOpenDynaset)

        '先頭へ
        rs.MoveFirst()
        Do Until rs.EOF

            rs.Edit()
            'データベースのバージョンを増やす（条件：T_設定テーブル内に1レコード以上存在する場合）
            rs.Fields.Item("Ver").Value = 4.0
            rs.Update(1)
            rs.MoveNext()
        Loop

        'クローズ
        rs.Close()

        gbSess.Close()
        gbSess = Nothing

        'クローズ
        oldDB.Close()
        oldDB = Nothing


        ' Reconnecting refreshes gbSess and wkSess, so the menu form opens against the migrated
        ' file.
        If lofncConnectDB() = False Then
            wkMsg = ""
            wkMsg = wkMsg & "データベースの接続に失敗しました。" & vbCr
            MsgBox(wkMsg, MsgBoxStyle.Critical, "処理確認") : End
        End If

        LofncMdbUpdate_Enc = True
    End Function

#End Region

End Module
