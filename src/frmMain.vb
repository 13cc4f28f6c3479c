''' <summary>
''' Lets the user view and edit three stored settings: the save folder and two on/off flags. Load
''' reads them through GetRegistry, OK writes all three back through SetRegistry and then closes,
''' and Cancel closes without writing, so edits are kept only through OK.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        '現在の設定を表示
        txtSaveFolder.Text = GetRegistry("SaveFolder")
        ' Only the exact string "1" checks the box; any other stored value leaves it unchecked,
        ' and OK writes back "1" or "0".
        chkShowDialog.Checked = (GetRegistry("ShowDialog") = "1")
        chkCreateFolder.Checked = (GetRegistry("CreateFolder") = "1")
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        Dim fbdFolder As New FolderBrowserDialog
        fbdFolder.SelectedPath = txtSaveFolder.Text
        If fbdFolder.ShowDialog() = DialogResult.OK Then
            txtSaveFolder.Text = fbdFolder.SelectedPath
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        '設定を保存
        SetRegistry("SaveFolder", txtSaveFolder.Text)
        SetRegistry("ShowDialog", IIf(chkShowDialog.Checked, "1", "0"))
        SetRegistry("CreateFolder", IIf(chkCreateFolder.Checked, "1", "0"))
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
