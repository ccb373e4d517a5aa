<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtInCsvFile = New System.Windows.Forms.TextBox()
        Me.cmbPattern = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.BtnPatternAdd = New System.Windows.Forms.Button()
        Me.btnPatternDelete = New System.Windows.Forms.Button()
        Me.dgv1 = New System.Windows.Forms.DataGridView()
        Me.CSVデータ項目 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.タイプ = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.文字数 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.非表示 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.列番号 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.入力項目名 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.固定値データ = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.数式 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.備考 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnCsvWrite = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.chkHeader = New System.Windows.Forms.CheckBox()
        Me.btnPatternUpdate = New System.Windows.Forms.Button()
        Me.PatternDataSet1 = New CsvToCsv.PatternDataSet()
        CType(Me.dgv1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PatternDataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.Highlight
        Me.Label1.Location = New System.Drawing.Point(850, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(124, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "ITサポーターRenrebex"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(50, 120)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 12)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "取込パターン名"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(50, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(98, 12)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "読込CSVファイル名"
        '
        'txtInCsvFile
        '
        Me.txtInCsvFile.Enabled = False
        Me.txtInCsvFile.Location = New System.Drawing.Point(153, 67)
        Me.txtInCsvFile.Name = "txtInCsvFile"
        Me.txtInCsvFile.Size = New System.Drawing.Size(480, 19)
        Me.txtInCsvFile.TabIndex = 4
        '
        'cmbPattern
        '
        Me.cmbPattern.DropDownWidth = 285
        Me.cmbPattern.FormattingEnabled = True
        Me.cmbPattern.Location = New System.Drawing.Point(153, 115)
        Me.cmbPattern.Name = "cmbPattern"
        Me.cmbPattern.Size = New System.Drawing.Size(250, 20)
        Me.cmbPattern.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label5.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label5.Location = New System.Drawing.Point(29, 17)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(201, 21)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "CSVデータ変換ツール"
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(650, 64)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(80, 25)
        Me.btnBrowse.TabIndex = 5
        Me.btnBrowse.Text = "参照"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'BtnPatternAdd
        '
        Me.BtnPatternAdd.Location = New System.Drawing.Point(450, 113)
        Me.BtnPatternAdd.Name = "BtnPatternAdd"
        Me.BtnPatternAdd.Size = New System.Drawing.Size(80, 25)
        Me.BtnPatternAdd.TabIndex = 8
        Me.BtnPatternAdd.Text = "パターン登録"
        Me.BtnPatternAdd.UseVisualStyleBackColor = True
        '
        'btnPatternDelete
        '
        Me.btnPatternDelete.Location = New System.Drawing.Point(650, 113)
        Me.btnPatternDelete.Name = "btnPatternDelete"
        Me.btnPatternDelete.Size = New System.Drawing.Size(80, 25)
        Me.btnPatternDelete.TabIndex = 10
        Me.btnPatternDelete.Text = "パターン削除"
        Me.btnPatternDelete.UseVisualStyleBackColor = True
        '
        'dgv1
        '
        Me.dgv1.AllowUserToAddRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.ActiveCaption
        DataGridViewCellStyle1.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgv1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.CSVデータ項目, Me.タイプ, Me.文字数, Me.非表示, Me.列番号, Me.入力項目名, Me.固定値データ, Me.数式, Me.備考})
        Me.dgv1.Location = New System.Drawing.Point(30, 170)
        Me.dgv1.Name = "dgv1"
        Me.dgv1.RowHeadersVisible = False
        Me.dgv1.RowTemplate.Height = 21
        Me.dgv1.Size = New System.Drawing.Size(960, 440)
        Me.dgv1.TabIndex = 11
        '
        'CSVデータ項目
        '
        Me.CSVデータ項目.HeaderText = "CSVデータ項目"
        Me.CSVデータ項目.Name = "CSVデータ項目"
        Me.CSVデータ項目.Width = 150
        '
        'タイプ
        '
        Me.タイプ.HeaderText = "タイプ"
        Me.タイプ.Name = "タイプ"
        Me.タイプ.Visible = False
        Me.タイプ.Width = 10
        '
        '文字数
        '
        Me.文字数.HeaderText = "文字数"
        Me.文字数.Name = "文字数"
        Me.文字数.Visible = False
        Me.文字数.Width = 10
        '
        '非表示
        '
        Me.非表示.HeaderText = "非表示"
        Me.非表示.Name = "非表示"
        Me.非表示.Visible = False
        Me.非表示.Width = 10
        '
        '列番号
        '
        Me.列番号.HeaderText = "列番号"
        Me.列番号.Name = "列番号"
        Me.列番号.Width = 70
        '
        '入力項目名
        '
        Me.入力項目名.HeaderText = "入力項目名"
        Me.入力項目名.Name = "入力項目名"
        Me.入力項目名.Width = 150
        '
        '固定値データ
        '
        Me.固定値データ.HeaderText = "固定値データ"
        Me.固定値データ.Name = "固定値データ"
        Me.固定値データ.Width = 250
        '
        '数式
        '
        Me.数式.HeaderText = "数式"
        Me.数式.Name = "数式"
        Me.数式.Width = 150
        '
        '備考
        '
        Me.備考.HeaderText = "備考"
        Me.備考.Name = "備考"
        Me.備考.ReadOnly = True
        Me.備考.Width = 200
        '
        'btnCsvWrite
        '
        Me.btnCsvWrite.Location = New System.Drawing.Point(650, 635)
        Me.btnCsvWrite.Name = "btnCsvWrite"
        Me.btnCsvWrite.Size = New System.Drawing.Size(104, 29)
        Me.btnCsvWrite.TabIndex = 13
        Me.btnCsvWrite.Text = "CSVデータ作成"
        Me.btnCsvWrite.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(800, 635)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(112, 26)
        Me.btnExit.TabIndex = 14
        Me.btnExit.Text = "終了"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'chkHeader
        '
        Me.chkHeader.AutoSize = True
        Me.chkHeader.Location = New System.Drawing.Point(450, 640)
        Me.chkHeader.Name = "chkHeader"
        Me.chkHeader.Size = New System.Drawing.Size(111, 16)
        Me.chkHeader.TabIndex = 12
        Me.chkHeader.Text = "タイトル行を含める"
        Me.chkHeader.UseVisualStyleBackColor = True
        '
        'btnPatternUpdate
        '
        Me.btnPatternUpdate.Location = New System.Drawing.Point(550, 113)
        Me.btnPatternUpdate.Name = "btnPatternUpdate"
        Me.btnPatternUpdate.Size = New System.Drawing.Size(80, 25)
        Me.btnPatternUpdate.TabIndex = 9
        Me.btnPatternUpdate.Text = "パターン更新"
        Me.btnPatternUpdate.UseVisualStyleBackColor = True
        '
        'PatternDataSet1
        '
        Me.PatternDataSet1.DataSetName = "PatternDataSet"
        Me.PatternDataSet1.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 681)
        Me.Controls.Add(Me.btnPatternUpdate)
        Me.Controls.Add(Me.chkHeader)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnCsvWrite)
        Me.Controls.Add(Me.dgv1)
        Me.Controls.Add(Me.btnPatternDelete)
        Me.Controls.Add(Me.BtnPatternAdd)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cmbPattern)
        Me.Controls.Add(Me.txtInCsvFile)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "CSVデータのコンバート"
        CType(Me.dgv1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PatternDataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtInCsvFile As System.Windows.Forms.TextBox
    Friend WithEvents cmbPattern As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents BtnPatternAdd As System.Windows.Forms.Button
    Friend WithEvents btnPatternDelete As System.Windows.Forms.Button
    Friend WithEvents dgv1 As System.Windows.Forms.DataGridView
    Friend WithEvents 固定データ値DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CSVデータ項目 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents タイプ As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents 文字数 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents 非表示 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents 列番号 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents 入力項目名 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents 固定値データ As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents 数式 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnCsvWrite As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents chkHeader As System.Windows.Forms.CheckBox
    Friend WithEvents btnPatternUpdate As System.Windows.Forms.Button
    Friend WithEvents 備考 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PatternDataSet1 As CsvToCsv.PatternDataSet

End Class
