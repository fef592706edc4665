<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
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
        Me.lstCommand = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtCommand = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtExecutionPath = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtWorkDirectory = New System.Windows.Forms.TextBox()
        Me.chkDontShow = New System.Windows.Forms.CheckBox()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.cmdEdit = New System.Windows.Forms.Button()
        Me.cmdHR = New System.Windows.Forms.Button()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lstCommand
        '
        Me.lstCommand.Location = New System.Drawing.Point(12, 12)
        Me.lstCommand.Name = "lstCommand"
        Me.lstCommand.Size = New System.Drawing.Size(300, 160)
        Me.lstCommand.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 185)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "コマンド"
        '
        'txtCommand
        '
        Me.txtCommand.Location = New System.Drawing.Point(90, 182)
        Me.txtCommand.Name = "txtCommand"
        Me.txtCommand.Size = New System.Drawing.Size(222, 19)
        Me.txtCommand.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 210)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "実行パス"
        '
        'txtExecutionPath
        '
        Me.txtExecutionPath.Location = New System.Drawing.Point(90, 207)
        Me.txtExecutionPath.Name = "txtExecutionPath"
        Me.txtExecutionPath.Size = New System.Drawing.Size(222, 19)
        Me.txtExecutionPath.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 235)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "作業フォルダ"
        '
        'txtWorkDirectory
        '
        Me.txtWorkDirectory.Location = New System.Drawing.Point(90, 232)
        Me.txtWorkDirectory.Name = "txtWorkDirectory"
        Me.txtWorkDirectory.Size = New System.Drawing.Size(222, 19)
        Me.txtWorkDirectory.TabIndex = 3
        '
        'chkDontShow
        '
        Me.chkDontShow.AutoSize = True
        Me.chkDontShow.Location = New System.Drawing.Point(90, 257)
        Me.chkDontShow.Name = "chkDontShow"
        Me.chkDontShow.TabIndex = 4
        Me.chkDontShow.Text = "メニューに表示しない"
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(12, 282)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(70, 23)
        Me.cmdAdd.TabIndex = 5
        Me.cmdAdd.Text = "追加"
        '
        'cmdEdit
        '
        Me.cmdEdit.Location = New System.Drawing.Point(88, 282)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(70, 23)
        Me.cmdEdit.TabIndex = 6
        Me.cmdEdit.Text = "変更"
        '
        'cmdHR
        '
        Me.cmdHR.Location = New System.Drawing.Point(164, 282)
        Me.cmdHR.Name = "cmdHR"
        Me.cmdHR.Size = New System.Drawing.Size(70, 23)
        Me.cmdHR.TabIndex = 7
        Me.cmdHR.Text = "区切り線"
        '
        'cmdDelete
        '
        Me.cmdDelete.Location = New System.Drawing.Point(240, 282)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(70, 23)
        Me.cmdDelete.TabIndex = 8
        Me.cmdDelete.Text = "削除"
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(164, 320)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(70, 23)
        Me.cmdSave.TabIndex = 9
        Me.cmdSave.Text = "保存"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(240, 320)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(70, 23)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "キャンセル"
        '
        'frmConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(324, 355)
        Me.Controls.Add(Me.lstCommand)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtCommand)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtExecutionPath)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtWorkDirectory)
        Me.Controls.Add(Me.chkDontShow)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.cmdEdit)
        Me.Controls.Add(Me.cmdHR)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmConfig"
        Me.Text = "コマンドの設定"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstCommand As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtCommand As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtExecutionPath As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtWorkDirectory As System.Windows.Forms.TextBox
    Friend WithEvents chkDontShow As System.Windows.Forms.CheckBox
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmdHR As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
