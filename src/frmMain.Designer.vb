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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSaveFolder = New System.Windows.Forms.Label
        Me.txtSaveFolder = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.chkShowDialog = New System.Windows.Forms.CheckBox
        Me.chkCreateFolder = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblSaveFolder
        '
        Me.lblSaveFolder.AutoSize = True
        Me.lblSaveFolder.Location = New System.Drawing.Point(12, 15)
        Me.lblSaveFolder.Name = "lblSaveFolder"
        Me.lblSaveFolder.Text = "保存先フォルダ"
        '
        'txtSaveFolder
        '
        Me.txtSaveFolder.Location = New System.Drawing.Point(12, 35)
        Me.txtSaveFolder.Name = "txtSaveFolder"
        Me.txtSaveFolder.Size = New System.Drawing.Size(300, 19)
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(318, 33)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowse.Text = "参照..."
        '
        'chkShowDialog
        '
        Me.chkShowDialog.AutoSize = True
        Me.chkShowDialog.Location = New System.Drawing.Point(12, 67)
        Me.chkShowDialog.Name = "chkShowDialog"
        Me.chkShowDialog.Text = "保存時にファイル名を指定する"
        '
        'chkCreateFolder
        '
        Me.chkCreateFolder.AutoSize = True
        Me.chkCreateFolder.Location = New System.Drawing.Point(12, 92)
        Me.chkCreateFolder.Name = "chkCreateFolder"
        Me.chkCreateFolder.Text = "日付のフォルダを作成して保存する"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(237, 125)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(318, 125)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "キャンセル"
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(405, 160)
        Me.Controls.Add(Me.lblSaveFolder)
        Me.Controls.Add(Me.txtSaveFolder)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.chkShowDialog)
        Me.Controls.Add(Me.chkCreateFolder)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = pstrTitle
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblSaveFolder As System.Windows.Forms.Label
    Friend WithEvents txtSaveFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents chkShowDialog As System.Windows.Forms.CheckBox
    Friend WithEvents chkCreateFolder As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
