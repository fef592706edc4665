<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTimeLine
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTimeLine))
        Me.lvTimeLine = New System.Windows.Forms.ListView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.更新ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.返信ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.RTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.プレビュー表示切替ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.投稿表示切替ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtPreview = New System.Windows.Forms.TextBox()
        Me.txtPost = New System.Windows.Forms.TextBox()
        Me.lblReply = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvTimeLine
        '
        Me.lvTimeLine.ContextMenuStrip = Me.ContextMenuStrip1
        Me.lvTimeLine.Location = New System.Drawing.Point(0, 0)
        Me.lvTimeLine.Name = "lvTimeLine"
        Me.lvTimeLine.Size = New System.Drawing.Size(284, 153)
        Me.lvTimeLine.TabIndex = 0
        Me.lvTimeLine.UseCompatibleStateImageBehavior = False
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.更新ToolStripMenuItem, Me.ToolStripMenuItem3, Me.返信ToolStripMenuItem, Me.ToolStripMenuItem2, Me.RTToolStripMenuItem, Me.ToolStripMenuItem1, Me.プレビュー表示切替ToolStripMenuItem, Me.投稿表示切替ToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(185, 148)
        '
        '更新ToolStripMenuItem
        '
        Me.更新ToolStripMenuItem.Name = "更新ToolStripMenuItem"
        Me.更新ToolStripMenuItem.Size = New System.Drawing.Size(184, 22)
        Me.更新ToolStripMenuItem.Text = "更新"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(181, 6)
        '
        '返信ToolStripMenuItem
        '
        Me.返信ToolStripMenuItem.Name = "返信ToolStripMenuItem"
        Me.返信ToolStripMenuItem.Size = New System.Drawing.Size(184, 22)
        Me.返信ToolStripMenuItem.Text = "返信"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(184, 22)
        Me.ToolStripMenuItem2.Text = "★"
        '
        'RTToolStripMenuItem
        '
        Me.RTToolStripMenuItem.Name = "RTToolStripMenuItem"
        Me.RTToolStripMenuItem.Size = New System.Drawing.Size(184, 22)
        Me.RTToolStripMenuItem.Text = "RT"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(181, 6)
        '
        'プレビュー表示切替ToolStripMenuItem
        '
        Me.プレビュー表示切替ToolStripMenuItem.Name = "プレビュー表示切替ToolStripMenuItem"
        Me.プレビュー表示切替ToolStripMenuItem.Size = New System.Drawing.Size(184, 22)
        Me.プレビュー表示切替ToolStripMenuItem.Text = "プレビュー表示切替"
        '
        '投稿表示切替ToolStripMenuItem
        '
        Me.投稿表示切替ToolStripMenuItem.Name = "投稿表示切替ToolStripMenuItem"
        Me.投稿表示切替ToolStripMenuItem.Size = New System.Drawing.Size(184, 22)
        Me.投稿表示切替ToolStripMenuItem.Text = "投稿表示切替"
        '
        'txtPreview
        '
        Me.txtPreview.BackColor = System.Drawing.SystemColors.Window
        Me.txtPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPreview.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPreview.Location = New System.Drawing.Point(0, 159)
        Me.txtPreview.Multiline = True
        Me.txtPreview.Name = "txtPreview"
        Me.txtPreview.ReadOnly = True
        Me.txtPreview.Size = New System.Drawing.Size(272, 84)
        Me.txtPreview.TabIndex = 2
        '
        'txtPost
        '
        Me.txtPost.AcceptsReturn = True
        Me.txtPost.BackColor = System.Drawing.SystemColors.Window
        Me.txtPost.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPost.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPost.Location = New System.Drawing.Point(0, 249)
        Me.txtPost.Multiline = True
        Me.txtPost.Name = "txtPost"
        Me.txtPost.Size = New System.Drawing.Size(272, 84)
        Me.txtPost.TabIndex = 3
        Me.txtPost.Visible = False
        '
        'lblReply
        '
        Me.lblReply.BackColor = System.Drawing.Color.Transparent
        Me.lblReply.Location = New System.Drawing.Point(3, 340)
        Me.lblReply.Name = "lblReply"
        Me.lblReply.Size = New System.Drawing.Size(100, 23)
        Me.lblReply.TabIndex = 4
        Me.lblReply.Text = "@"
        Me.lblReply.Visible = False
        '
        'frmTimeLine
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 392)
        Me.Controls.Add(Me.lblReply)
        Me.Controls.Add(Me.txtPost)
        Me.Controls.Add(Me.lvTimeLine)
        Me.Controls.Add(Me.txtPreview)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmTimeLine"
        Me.Text = "Viewer"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lvTimeLine As System.Windows.Forms.ListView
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents 返信ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RTToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtPreview As System.Windows.Forms.TextBox
    Friend WithEvents 更新ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtPost As System.Windows.Forms.TextBox
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents プレビュー表示切替ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 投稿表示切替ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblReply As System.Windows.Forms.Label
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator

End Class
