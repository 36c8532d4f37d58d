<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.Label2 = New System.Windows.Forms.Label
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.btnClearPim = New System.Windows.Forms.Button
        Me.btnEnd = New System.Windows.Forms.Button
        Me.btnVcfToPim = New System.Windows.Forms.Button
        Me.btnPimToVcf = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(3, 154)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 20)
        Me.Label2.Text = "開発："
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Location = New System.Drawing.Point(64, 154)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(173, 20)
        Me.LinkLabel1.TabIndex = 4
        Me.LinkLabel1.Tag = "http://blog.example/?mode=m&no=383"
        Me.LinkLabel1.Text = "http://blog.example/"
        '
        'btnClearPim
        '
        Me.btnClearPim.Location = New System.Drawing.Point(3, 94)
        Me.btnClearPim.Name = "btnClearPim"
        Me.btnClearPim.Size = New System.Drawing.Size(234, 23)
        Me.btnClearPim.TabIndex = 2
        Me.btnClearPim.Text = "全ての連絡先をクリア"
        '
        'btnEnd
        '
        Me.btnEnd.Location = New System.Drawing.Point(3, 123)
        Me.btnEnd.Name = "btnEnd"
        Me.btnEnd.Size = New System.Drawing.Size(234, 23)
        Me.btnEnd.TabIndex = 3
        Me.btnEnd.Text = "プログラム終了"
        '
        'btnVcfToPim
        '
        Me.btnVcfToPim.Location = New System.Drawing.Point(3, 26)
        Me.btnVcfToPim.Name = "btnVcfToPim"
        Me.btnVcfToPim.Size = New System.Drawing.Size(234, 23)
        Me.btnVcfToPim.TabIndex = 0
        Me.btnVcfToPim.Text = "VCFファイル→連絡先取込"
        '
        'btnPimToVcf
        '
        Me.btnPimToVcf.Location = New System.Drawing.Point(3, 65)
        Me.btnPimToVcf.Name = "btnPimToVcf"
        Me.btnPimToVcf.Size = New System.Drawing.Size(234, 23)
        Me.btnPimToVcf.TabIndex = 1
        Me.btnPimToVcf.Text = "連絡先→VCFファイル出力"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(134, 3)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(103, 20)
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CheckBox1
        '
        Me.CheckBox1.Location = New System.Drawing.Point(3, 3)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(157, 17)
        Me.CheckBox1.TabIndex = 7
        Me.CheckBox1.Text = "名前をキーにマージ"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(3, 234)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(234, 31)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "携帯用VCF→iPhone用VCF変換"
        '
        'CheckBox2
        '
        Me.CheckBox2.Location = New System.Drawing.Point(3, 213)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(234, 15)
        Me.CheckBox2.TabIndex = 5
        Me.CheckBox2.Text = "VCFをUTF8で出力"
        Me.CheckBox2.Visible = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(106, 174)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(131, 15)
        Me.Label1.Text = "Ver.20090807"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.btnPimToVcf)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.btnClearPim)
        Me.Controls.Add(Me.btnEnd)
        Me.Controls.Add(Me.btnVcfToPim)
        Me.KeyPreview = True
        Me.Menu = Me.mainMenu1
        Me.Name = "frmMain"
        Me.Text = "ConvVCF2"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents btnClearPim As System.Windows.Forms.Button
    Friend WithEvents btnEnd As System.Windows.Forms.Button
    Friend WithEvents btnVcfToPim As System.Windows.Forms.Button
    Friend WithEvents btnPimToVcf As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
