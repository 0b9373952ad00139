<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_Enc
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Lbl_Teisyutu = New System.Windows.Forms.Label()
        Me.Txt_InputPath = New System.Windows.Forms.TextBox()
        Me.Txt_OutputPath = New System.Windows.Forms.TextBox()
        Me.OFD_Input = New System.Windows.Forms.OpenFileDialog()
        Me.Cmd_InputFile = New System.Windows.Forms.Button()
        Me.Cmd_OutputFile = New System.Windows.Forms.Button()
        Me.Cmd_Reg = New System.Windows.Forms.Button()
        Me.Cmd_End = New System.Windows.Forms.Button()
        Me.FBD_OutPutPath = New System.Windows.Forms.FolderBrowserDialog()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.Lbl_Code = New System.Windows.Forms.Label()
        Me.Frame1.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Lbl_Teisyutu
        '
        Me.Lbl_Teisyutu.AutoSize = True
        Me.Lbl_Teisyutu.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Lbl_Teisyutu.Location = New System.Drawing.Point(50, 299)
        Me.Lbl_Teisyutu.Name = "Lbl_Teisyutu"
        Me.Lbl_Teisyutu.Size = New System.Drawing.Size(298, 15)
        Me.Lbl_Teisyutu.TabIndex = 4
        Me.Lbl_Teisyutu.Text = "(指定ファイル名)-C.csv が提出用のファイルです。"
        '
        'Txt_InputPath
        '
        Me.Txt_InputPath.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Txt_InputPath.Location = New System.Drawing.Point(20, 41)
        Me.Txt_InputPath.Name = "Txt_InputPath"
        Me.Txt_InputPath.ReadOnly = True
        Me.Txt_InputPath.Size = New System.Drawing.Size(530, 22)
        Me.Txt_InputPath.TabIndex = 1
        Me.Txt_InputPath.TabStop = False
        '
        'Txt_OutputPath
        '
        Me.Txt_OutputPath.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Txt_OutputPath.Location = New System.Drawing.Point(20, 43)
        Me.Txt_OutputPath.Name = "Txt_OutputPath"
        Me.Txt_OutputPath.ReadOnly = True
        Me.Txt_OutputPath.Size = New System.Drawing.Size(530, 22)
        Me.Txt_OutputPath.TabIndex = 1
        Me.Txt_OutputPath.TabStop = False
        '
        'OFD_Input
        '
        Me.OFD_Input.FileName = "OpenFileDialog1"
        '
        'Cmd_InputFile
        '
        Me.Cmd_InputFile.Location = New System.Drawing.Point(574, 40)
        Me.Cmd_InputFile.Name = "Cmd_InputFile"
        Me.Cmd_InputFile.Size = New System.Drawing.Size(120, 23)
        Me.Cmd_InputFile.TabIndex = 0
        Me.Cmd_InputFile.Text = "ファイル参照"
        Me.Cmd_InputFile.UseVisualStyleBackColor = False
        '
        'Cmd_OutputFile
        '
        Me.Cmd_OutputFile.Location = New System.Drawing.Point(574, 42)
        Me.Cmd_OutputFile.Name = "Cmd_OutputFile"
        Me.Cmd_OutputFile.Size = New System.Drawing.Size(120, 23)
        Me.Cmd_OutputFile.TabIndex = 0
        Me.Cmd_OutputFile.Text = "フォルダ参照"
        Me.Cmd_OutputFile.UseVisualStyleBackColor = False
        '
        'Cmd_Reg
        '
        Me.Cmd_Reg.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Cmd_Reg.Location = New System.Drawing.Point(502, 349)
        Me.Cmd_Reg.Name = "Cmd_Reg"
        Me.Cmd_Reg.Size = New System.Drawing.Size(92, 36)
        Me.Cmd_Reg.TabIndex = 2
        Me.Cmd_Reg.Text = "実行"
        Me.Cmd_Reg.UseVisualStyleBackColor = False
        '
        'Cmd_End
        '
        Me.Cmd_End.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Cmd_End.Location = New System.Drawing.Point(648, 349)
        Me.Cmd_End.Name = "Cmd_End"
        Me.Cmd_End.Size = New System.Drawing.Size(90, 36)
        Me.Cmd_End.TabIndex = 3
        Me.Cmd_End.Text = "終了"
        Me.Cmd_End.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.Controls.Add(Me.Txt_InputPath)
        Me.Frame1.Controls.Add(Me.Cmd_InputFile)
        Me.Frame1.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Frame1.Location = New System.Drawing.Point(44, 31)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Size = New System.Drawing.Size(717, 100)
        Me.Frame1.TabIndex = 0
        Me.Frame1.TabStop = False
        Me.Frame1.Text = "入力ファイル"
        '
        'Frame2
        '
        Me.Frame2.Controls.Add(Me.Txt_OutputPath)
        Me.Frame2.Controls.Add(Me.Cmd_OutputFile)
        Me.Frame2.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Frame2.Location = New System.Drawing.Point(44, 164)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.Size = New System.Drawing.Size(717, 100)
        Me.Frame2.TabIndex = 1
        Me.Frame2.TabStop = False
        Me.Frame2.Text = "出力ファイル"
        '
        'Lbl_Code
        '
        Me.Lbl_Code.AutoSize = True
        Me.Lbl_Code.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Lbl_Code.Location = New System.Drawing.Point(50, 327)
        Me.Lbl_Code.Name = "Lbl_Code"
        Me.Lbl_Code.Size = New System.Drawing.Size(294, 15)
        Me.Lbl_Code.TabIndex = 5
        Me.Lbl_Code.Text = "文字コードはShift-JISのデータを使用してください"
        '
        'Frm_Enc
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 420)
        Me.ControlBox = False
        Me.Controls.Add(Me.Lbl_Code)
        Me.Controls.Add(Me.Frame2)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.Cmd_End)
        Me.Controls.Add(Me.Cmd_Reg)
        Me.Controls.Add(Me.Lbl_Teisyutu)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Frm_Enc"
        Me.Text = "暗号化"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.Frame2.ResumeLayout(False)
        Me.Frame2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Lbl_Teisyutu As Label
    Friend WithEvents Txt_InputPath As TextBox
    Friend WithEvents Txt_OutputPath As TextBox
    Friend WithEvents OFD_Input As OpenFileDialog
    Friend WithEvents Cmd_InputFile As Button
    Friend WithEvents Cmd_OutputFile As Button
    Friend WithEvents Cmd_Reg As Button
    Friend WithEvents Cmd_End As Button
    Friend WithEvents FBD_OutPutPath As FolderBrowserDialog
    Friend WithEvents Frame1 As GroupBox
    Friend WithEvents Frame2 As GroupBox
    Friend WithEvents Lbl_Code As Label
End Class
