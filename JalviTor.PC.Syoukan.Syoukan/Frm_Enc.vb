' Lets the user pick a non-empty CSV file and an output folder, then encrypts the file into that
' folder through HybridEncryption.EncryptFile_Hybrid. Accepting an input through Check_InputFile
' stores its base name and extension in two fields, which Enc_Filename joins into the output file
' name. Because of this, the folder can be chosen only after an input is set, and choosing a new
' input renames a path that is already set. Cmd_Reg_Click encrypts to a timestamp-prefixed file in
' the output folder, then moves it to the final name, asking first before it replaces an existing
' file.
Imports System.IO.Path
Imports System.IO

Public Class Frm_Enc

    ''' <summary>
    ''' Base name of the last accepted input, set only when Check_InputFile passes and read by
    ''' Enc_Filename.
    ''' </summary>
    Private _InputFilename As String = ""
    ''' <summary>
    ''' Holds the extension with its leading dot and its original case, so "Data.CSV" passes the
    ''' lowercase check and later gives "Data-C.CSV".
    ''' </summary>
    Private _inputFileExtension As String = ""

    Private Sub Frm_Enc_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        '初期化
        Txt_InputPath.Text = ""
        Txt_OutputPath.Text = ""
    End Sub

    '*******************************************************************************
    '* 処理名　 : 終了ボタン
    '* 機能　   : フォームを閉じる
    '* 備考　　 : 
    '*******************************************************************************
    Private Sub Cmd_End_Click(sender As Object, e As EventArgs) Handles Cmd_End.Click

        Close()
    End Sub

    '*******************************************************************************
    '* 処理名　 : 入力ファイル参照ボタン
    '* 機能　   : 入力ファイル参照
    '* 備考　　 : 
    '*******************************************************************************
    Private Sub Cmd_InputFile_Click(sender As Object, e As EventArgs) Handles Cmd_InputFile.Click

        MessageBox.Show("暗号化するCSVファイルを選択してください", "依頼", MessageBoxButtons.OK, MessageBoxIcon.Information)

        '初期化
        Txt_InputPath.Text = ""
        OFD_Input.Filter = "CSVファイル(*.csv)|*.csv"
        OFD_Input.FilterIndex = 1
        OFD_Input.Title = "CSVファイル選択"
        OFD_Input.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        ' Cleared so the dialog opens without the previously chosen name filled in.
        OFD_Input.FileName = ""

        '入力ファイルチェック
        If OFD_Input.ShowDialog() = DialogResult.OK Then
            '入力ファイル名チェック
            If (Check_InputFile(OFD_Input.FileName) = True) Then
                Txt_InputPath.Text = OFD_Input.FileName
                _InputFilename = GetFileNameWithoutExtension(OFD_Input.FileName)
                _inputFileExtension = GetExtension(OFD_Input.FileName)
                '出力フォルダ設定済みなら、出力ファイル名を新しい入力ファイル名に合わせる
                If Txt_OutputPath.Text <> "" Then Txt_OutputPath.Text = Combine(GetDirectoryName(Txt_OutputPath.Text), Enc_Filename())
            Else
                Txt_InputPath.Text = ""
                Exit Sub
            End If
        Else
            ' The input box was cleared above, so a cancelled pick leaves no input set and
            ' Cmd_Reg_Click will refuse to run.
            MessageBox.Show("キャンセルされました。" & vbNewLine & _
                "入力ファイルを設定してください", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
    End Sub

    '*******************************************************************************
    '* 処理名　 : 入力ファイルチェック
    '* 機能　   : 入力ファイルの値が正常かをチェックする
    '* 備考　　 : 
    '*******************************************************************************
    '戻り値 True：OK　False:NG
    Private Function Check_InputFile(InputPath As String) As Boolean

        ' One message serves all three failures, so the user is not told which check failed.
        Dim ErrMsg As String
        Dim RtnBool As Boolean
        ErrMsg = "CSVファイル名（" & GetFileName(InputPath) & "）は暗号化できません"
        ' RtnBool is never changed; every failure path assigns False to the function directly and
        ' exits.
        RtnBool = True

        'ファイル存在チェック
        If Not File.Exists(InputPath) Then
            '存在しない

            Call MessageBox.Show(ErrMsg, "設定エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Check_InputFile = False
            Exit Function
        Else
            '存在する
            Dim inputInfo As New FileInfo(InputPath)
            'ファイル容量0チェック
            If inputInfo.Length <= 0 Then

                Call MessageBox.Show(ErrMsg, "設定エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Check_InputFile = False
                Exit Function

            End If

            '拡張子チェック
            If Not GetExtension(InputPath).ToLower = ".csv" Then

                Call MessageBox.Show(ErrMsg, "設定エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Check_InputFile = False
                Exit Function
            End If
        End If

        Check_InputFile = RtnBool
    End Function

    '*******************************************************************************
    '* 処理名　 : 出力フォルダ参照ボタン
    '* 機能　   : 出力フォルダ参照
    '* 備考　　 : 
    '*******************************************************************************
    Private Sub Cmd_OutputFile_Click(sender As Object, e As EventArgs) Handles Cmd_OutputFile.Click

        '入力ファイルの入力がない場合、出力はさせない
        If Txt_InputPath.Text = "" Then
            ' Enc_Filename needs the stored input name, so the folder cannot be chosen before an
            ' input is accepted.
            MessageBox.Show("入力ファイルの設定を行ってください", "設定エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        MessageBox.Show("暗号化されたファイルの出力場所を選択してください。", "依頼", MessageBoxButtons.OK, MessageBoxIcon.Information)

        '初期化
        Txt_OutputPath.Text = ""
        ' The output box was cleared just above, so a cancelled dialog leaves no output path.
        FBD_OutPutPath.Description = "フォルダを指定してください"
        FBD_OutPutPath.RootFolder = System.Environment.SpecialFolder.Desktop
        FBD_OutPutPath.SelectedPath = "C:\Windows"

        '入力ファイルチェック
        If FBD_OutPutPath.ShowDialog() = DialogResult.OK Then
            '出力ファイル名作成
            Txt_OutputPath.Text = Combine(FBD_OutPutPath.SelectedPath, Enc_Filename())
        Else

            MessageBox.Show("キャンセルされました。" & vbNewLine & _
                "出力フォルダを設定してください", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
    End Sub

    '*******************************************************************************
    '* 処理名　 : 登録ボタン
    '* 機能　   : データを出力する
    '* 備考　　 : 
    '*******************************************************************************
    Private Sub Cmd_Reg_Click(sender As Object, e As EventArgs) Handles Cmd_Reg.Click
        ' Temporary path in the output folder, so the final name is written only once encryption
        ' has finished.
        Dim EncPath As String

        ' Any runtime error below jumps to ErrorProc, where Err.Number selects the message.
        On Error GoTo ErrorProc

        If Txt_InputPath.Text = "" OrElse Txt_OutputPath.Text = "" Then
            MessageBox.Show("入力ファイル・出力ファイルの設定を行ってください", "設定エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        '出力ファイル名作成(タイムスタンプ付加)
        EncPath = Combine(GetDirectoryName(Txt_OutputPath.Text),
                          (Format(Now, "yyyyMMddHHmmss") & GetFileName(Txt_OutputPath.Text)))

        ' EncPath is the 14-digit timestamp from Format followed by the output file name in the
        ' same folder, so File.Move only renames; the existence check uses the final name.
        If Not File.Exists(Txt_OutputPath.Text) Then
            '出力ファイルが存在しない場合
            HybridEncryption.EncryptFile_Hybrid(Txt_InputPath.Text, EncPath)
            ' The move runs after EncryptFile_Hybrid returns, by which point its Using blocks have
            ' closed the file.
            File.Move(EncPath, Txt_OutputPath.Text)
        Else
            '出力ファイルが存在する場合
            If MsgBox("すでに暗号化ファイルが存在しています。" & vbNewLine &
                   "上書きしてもよろしいでしょうか？", MsgBoxStyle.YesNo, "確認") = vbYes Then
                ' Encryption runs before the delete, so an error here jumps to ErrorProc before
                ' the existing file is touched.
                HybridEncryption.EncryptFile_Hybrid(Txt_InputPath.Text, EncPath)
                ' File.Move throws if the target already exists, so the old file must be deleted
                ' before the move; it is kept until the new file exists.
                Call File.Delete(Txt_OutputPath.Text)
                File.Move(EncPath, Txt_OutputPath.Text)
            Else
                ' Answering No writes nothing and leaves the existing file as it is.
                Exit Sub
            End If

        End If

        MessageBox.Show("暗号化ファイルの作成が完了いたしました", "暗号化完了", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Exit Sub

ErrorProc:
        Select Case Err.Number
            ' 61 is the Visual Basic runtime "Disk full" error number.
            Case 61 '容量不足
                MsgBox(GetFileNameWithoutExtension(Txt_OutputPath.Text) & "の容量が不足しています。" & vbNewLine & "不要なものを削除してください。",
                       MsgBoxStyle.Exclamation, "ﾒｯｾｰｼﾞ")
            Case Else
                ' Other errors show the number and description from Err.
                MsgBox("予期せぬエラーです。" & vbNewLine &
                       "エラーコード：" & Str(Err.Number) & vbNewLine & Err.Description, MsgBoxStyle.Exclamation, "エラー")

        End Select
    End Sub

    ''' <summary>
    ''' For example, "data.csv" gives "data-C.csv". This runs when the folder is picked, and again
    ''' when another input file is accepted after that, using the input name stored at that moment.
    ''' </summary>
    Private Function Enc_Filename() As String
        ' Both fields start as "", but the callers only call this once an input path is set.
        Dim RetStr As String = ""
        ' CSVファイル名-Cにする
        RetStr = _InputFilename + "-C" + _inputFileExtension

        Return RetStr
    End Function
End Class
