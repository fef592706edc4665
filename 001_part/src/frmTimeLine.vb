''' <summary>
''' A window that lists timeline entries in a three-column list view and lets the user preview,
''' reply to, favourite, retweet or post them. Entries come from getHomeTimeline and pass through
''' setTimeLine into lvTimeLine. Selecting an entry fills txtPreview, and the reply, favourite and
''' RT menu items read the entry's id from the third column. setUI stacks the list view, preview
''' box, reply label and post box from top to bottom, while the show/hide methods grow or shrink the
''' form and set CancelSetUI so Resize skips layout, leaving callers to run setUI afterwards.
''' Settings are restored on load, saved on close, and closing ends the program.
''' </summary>
Public Class frmTimeLine
    ''' <summary>テキストボックスでReturnのKeyDownが起こった場合Trueにする</summary>
    Dim ReturnPressed As Boolean = False

    ''' <summary>返信する場合, 返信するIDを設定してください</summary>
    Dim ReplyId As Long = 0

    ''' <summary>フォームリサイズ時, setUIへの不要なアクセスを防ぐ. setUI実行中にTrue</summary>
    Dim CancelSetUI As Boolean = False

    ''' <summary>hideReply/showReply/hidePreview/showPreview/hidePost/showPostした際のフォーム拡張Height量</summary>
    Private Const FORMEXTEND_BOTH As Integer = 146
    ''' <summary>hidePreview/showPreview/hidePost/showPostした際のフォーム拡張Height量</summary>
    Private Const FORMEXTEND_ONE As Integer = 73
    ''' <summary>
    ''' Reply-mode extension: FORMEXTEND_ONE (70 box plus 3 margin) plus the 12 pixel lblReply
    ''' height set in setUI, 73 + 12 = 85.
    ''' </summary>
    Private Const FORMEXTEND_REPLY As Integer = 85

    ''' <summary>
    ''' Vertical gap setUI leaves below the list view and below txtPreview.
    ''' </summary>
    Private Const CONTROL_MARGIN As Integer = 3

    ''' <summary>
    ''' Lines holds newline-separated records of tab-separated fields. Records with fewer than four
    ''' fields are skipped, and field 1 is never shown. The list is cleared first, so each call
    ''' replaces the whole timeline.
    ''' </summary>
    Sub setTimeLine(ByVal Lines As String)
        Dim Strs() As String
        Dim Line As String
        Dim LvItem As ListViewItem

        lvTimeLine.Items.Clear()
        For Each Line In Split(Lines, vbNewLine)
            Strs = Split(Line, vbTab)
            If Strs.Length >= 4 Then
                ' Reorders fields to user, text, id; e.g. "123<TAB>x<TAB>alice<TAB>hi" becomes
                ' {"alice","hi","123"}, and every handler reads SubItems(2) as the id.
                LvItem = New ListViewItem({Strs(2), Strs(3), Strs(0)})
                LvItem.ToolTipText = Strs(3)
                lvTimeLine.Items.Add(LvItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores size, box visibility ("1" is what Load tests for) and column widths in AppConf, saves
    ''' them, then End terminates the whole application.
    ''' </summary>
    Private Sub frmTimeLine_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        AppConf("PREF/FORM_WIDTH") = Trim(Str(Width))
        AppConf("PREF/FORM_HEIGHT") = Trim(Str(Height))
        AppConf("PREF/PREVIEW_VISIBLE") = boolToStr(txtPreview.Visible)
        AppConf("PREF/POST_VISIBLE") = boolToStr(txtPost.Visible)

        AppConf("PREF/USER_COLW") = Trim(Str(lvTimeLine.Columns(0).Width))
        AppConf("PREF/TEXT_COLW") = Trim(Str(lvTimeLine.Columns(1).Width))
        AppConf("PREF/ID_COLW") = Trim(Str(lvTimeLine.Columns(2).Width))

        Call saveConfig(300, 430, False, True, 140, 140, 140)
        End
    End Sub

    ''' <summary>
    ''' Columns start at width 140 and are then overwritten from AppConf. Any exception while
    ''' restoring, such as a missing or non-numeric setting, is logged and ends the program.
    ''' </summary>
    Private Sub frmTimeLine_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        lvTimeLine.FullRowSelect = True 'アイテム選択を行単位にする
        lvTimeLine.GridLines = True 'グリッド線を表示する
        lvTimeLine.View = View.Details 'View を Detail (明細表示) に
        lvTimeLine.ShowItemToolTips = True

        Dim ColHead_User, ColHead_Content, ColHead_Id As New ColumnHeader
        ColHead_User.Text = "@"
        ColHead_User.Width = 140
        ColHead_Content.Text = "T"
        ColHead_Content.Width = 140
        ColHead_Id.Text = "#"
        ColHead_Id.Width = 140
        Dim ColHeads() As ColumnHeader
        ColHeads = New ColumnHeader() {ColHead_User, ColHead_Content, ColHead_Id}
        lvTimeLine.Columns.AddRange(ColHeads)

        '前回の設定を読み込む
        Try
            ' Strings are converted implicitly to Integer. Setting the size raises Resize, which
            ' runs setUI because CancelSetUI is False here.
            Me.Width = AppConf("PREF/FORM_WIDTH")
            Me.Height = AppConf("PREF/FORM_HEIGHT")

            If AppConf("PREF/PREVIEW_VISIBLE") = "1" Then
                txtPreview.Visible = True
            Else
                txtPreview.Visible = False
            End If

            If AppConf("PREF/POST_VISIBLE") = "1" Then
                txtPost.Visible = True
            Else
                txtPost.Visible = False
            End If

            lvTimeLine.Columns(0).Width = AppConf("PREF/USER_COLW")
            lvTimeLine.Columns(1).Width = AppConf("PREF/TEXT_COLW")
            lvTimeLine.Columns(2).Width = AppConf("PREF/ID_COLW")

            setUI()
            MsgBox("これは投稿確認用の画面です。" & _
                   "いもうとぅいっとのGUIではありません")

        Catch ex As Exception
            Call initLogger(True)
            Call log("UIの初期化に失敗しました。処理を終了します", "")
            Call log(ex.Message, "")
            Call log(ex.StackTrace, "")
            End
        End Try
        
    End Sub

    Private Sub frmTimeLine_Resize(sender As System.Object, e As System.EventArgs) Handles MyBase.Resize
        If CancelSetUI Then Exit Sub

        setUI()
    End Sub

    ''' <summary>
    ''' The list view gets whatever height the visible lower controls leave. The other controls are
    ''' then placed downward with DrawCursor. Example: ClientSize height 400, preview and post
    ''' shown, reply hidden gives list height 254, preview top 257, and lblReply and txtPost both at
    ''' top 330.
    ''' </summary>
    Private Sub setUI()
        Dim FormWidth As Integer = ClientSize.Width
        Dim FormHeight As Integer = ClientSize.Height
        Dim DrawCursor As Integer = 0 '現在描画中の座標(y軸のみ)

        Dim HeightOfLvTimeLine As Integer = 0 ' lvTimeLineの高さ

        txtPost.Height = 70
        txtPreview.Height = 70
        lblReply.Height = 12

        'まず幅の変更を行う
        lvTimeLine.Width = FormWidth

        'LvTimeLineの高さを優先して決める
        If txtPreview.Visible And _
                txtPost.Visible And _
                lblReply.Visible Then
            ' All three lower controls shown: 400 - 73 - 85 leaves 242 for the list.
            HeightOfLvTimeLine = FormHeight - FORMEXTEND_ONE - FORMEXTEND_REPLY

        ElseIf txtPreview.Visible And _
                    txtPost.Visible And _
                    Not lblReply.Visible Then
            HeightOfLvTimeLine = FormHeight - FORMEXTEND_BOTH

        ElseIf (txtPreview.Visible And Not txtPost.Visible) Or _
                    (Not txtPreview.Visible And txtPost.Visible And Not lblReply.Visible) Then
            ' Preview shown with post hidden, whatever lblReply is; or post alone with no reply
            ' label.
            HeightOfLvTimeLine = FormHeight - FORMEXTEND_ONE

        ElseIf Not txtPreview.Visible And _
                    txtPost.Visible And _
                    lblReply.Visible Then
            '(txtPost/lblReplyのみ表示)
            HeightOfLvTimeLine = FormHeight - FORMEXTEND_REPLY

        Else
            ' Reached when neither preview nor post is visible.
            HeightOfLvTimeLine = FormHeight

        End If

        lvTimeLine.Height = HeightOfLvTimeLine
        '描画カーソルの位置を更新
        DrawCursor = lvTimeLine.Height + CONTROL_MARGIN

        'txtPreview
        txtPreview.Top = DrawCursor
        txtPreview.Width = FormWidth
        lblReply.Width = FormWidth
        '表示している場合描画カーソル移動
        If txtPreview.Visible Then DrawCursor = DrawCursor + txtPreview.Height + CONTROL_MARGIN

        'lblReply
        'txtPostとlblReplyを連結する.
        lblReply.Top = DrawCursor

        'txtPost
        txtPost.Width = FormWidth
        '表示している場合描画カーソル移動
        If lblReply.Visible Then DrawCursor = DrawCursor + lblReply.Height
        'txtPostとlblReplyを連結する.
        txtPost.Top = DrawCursor

        ' The title shows remaining characters out of 140; e.g. 12 typed gives "128".
        Me.Text = 140 - txtPost.Text.Length
    End Sub

    ''' <summary>
    ''' The guard keeps a repeated call from shrinking the form twice. CancelSetUI stops the Resize
    ''' handler from laying out mid-change, so the caller must run setUI afterwards.
    ''' </summary>
    Private Sub hidePreview()
        If txtPreview.Visible = False Then Exit Sub

        txtPreview.Visible = False
        CancelSetUI = True
        Me.Height = Me.Height - FORMEXTEND_ONE
        CancelSetUI = False
        Exit Sub

    End Sub

    Private Sub showPreview()
        If txtPreview.Visible Then Exit Sub

        txtPreview.Visible = True
        CancelSetUI = True
        Me.Height = Me.Height + FORMEXTEND_ONE
        CancelSetUI = False
        Exit Sub

    End Sub

    Private Sub hidePost()
        If txtPost.Visible = False Then Exit Sub

        ' Clearing non-empty text raises txtPost_TextChanged, which also hides the reply label
        ' before the box disappears.
        txtPost.Text = ""
        txtPost.Visible = False
        CancelSetUI = True
        Me.Height = Me.Height - FORMEXTEND_ONE
        CancelSetUI = False
        Exit Sub

    End Sub

    Private Sub showPost()
        If txtPost.Visible Then Exit Sub

        txtPost.Visible = True
        CancelSetUI = True
        Me.Height = Me.Height + FORMEXTEND_ONE
        CancelSetUI = False
        Exit Sub

    End Sub

    ''' <summary>
    ''' Resetting ReplyId to 0 makes the next Enter post instead of reply. 12 matches the lblReply
    ''' height used in setUI.
    ''' </summary>
    Private Sub hideReply()
        If lblReply.Visible = False Then Exit Sub

        ReplyId = 0
        lblReply.Text = ""
        lblReply.Visible = False
        CancelSetUI = True
        Me.Height = Me.Height - 12
        CancelSetUI = False
        Exit Sub

    End Sub

    Private Sub showReply()
        If lblReply.Visible Then Exit Sub

        lblReply.Visible = True
        CancelSetUI = True
        Me.Height = Me.Height + 12
        CancelSetUI = False
        Exit Sub

    End Sub

    Private Sub 返信ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 返信ToolStripMenuItem.Click
        If lvTimeLine.SelectedItems.Count = 0 Then Exit Sub

        ' The id column string is converted implicitly to Long.
        ReplyId = lvTimeLine.SelectedItems.Item(0).SubItems(2).Text
        lblReply.Text = "@" & lvTimeLine.SelectedItems.Item(0).SubItems(0).Text & _
            " " & lvTimeLine.SelectedItems.Item(0).SubItems(1).Text
        txtPost.Text = "@" & lvTimeLine.SelectedItems.Item(0).SubItems(0).Text & " "

        showReply()
        showPost()
        setUI()

        txtPost.Focus()
        ' Puts the caret after the prefilled mention.
        txtPost.Select(txtPost.Text.Length, 0)

    End Sub

    ''' <summary>
    ''' Favourites the selected entry by its id column, showing progress in the title and then
    ''' restoring the character counter.
    ''' </summary>
    Private Sub ToolStripMenuItem2_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItem2.Click
        Dim FavId As Long

        If lvTimeLine.SelectedItems.Count = 0 Then Exit Sub
        Me.Text = "★に登録中..."

        FavId = lvTimeLine.SelectedItems.Item(0).SubItems(2).Text
        Call favById(FavId)

        Me.Text = 140 - txtPost.Text.Length
    End Sub

    Private Sub RTToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RTToolStripMenuItem.Click
        Dim RtId As Long

        If lvTimeLine.SelectedItems.Count = 0 Then Exit Sub
        Me.Text = "RT中..."
        RtId = lvTimeLine.SelectedItems.Item(0).SubItems(2).Text
        Call retweetById(RtId)

        Me.Text = 140 - txtPost.Text.Length
    End Sub

    Private Sub 更新ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 更新ToolStripMenuItem.Click
        ' Re-fetches and replaces the whole list through setTimeLine.
        setTimeLine(getHomeTimeline(20, -1))
    End Sub

    Private Sub プレビュー表示切替ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles プレビュー表示切替ToolStripMenuItem.Click
        If txtPreview.Visible Then
            hidePreview()
        Else
            showPreview()
        End If

        setUI()
    End Sub

    Private Sub 投稿表示切替ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 投稿表示切替ToolStripMenuItem.Click
        If txtPost.Visible Then
            hidePost()
        Else
            showPost()
        End If

        setUI()
    End Sub

    ''' <summary>
    ''' Enter without Ctrl sends the text only when it is 1 to 140 characters long, and ReplyId
    ''' chooses between post and reply. Any plain Enter sets ReturnPressed so KeyPress swallows its
    ''' character. Ctrl+Enter leaves ReturnPressed False and is not suppressed. Escape leaves reply
    ''' mode and hides the post box.
    ''' </summary>
    Private Sub txtPost_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtPost.KeyDown
        ReturnPressed = False
        If e.KeyCode = Keys.Enter Then
            If e.Control = False Then
                If txtPost.Text.Length > 0 And _
                        txtPost.Text.Length <= 140 Then
                    If ReplyId = 0 Then
                        Me.Text = "POST中..."
                        Call postTweet(txtPost.Text)

                    Else
                        Me.Text = "返信中..."
                        Call replyById(ReplyId, txtPost.Text, False)
                        ' Leaves reply mode after replying so the following message is an ordinary
                        ' post.
                        hideReply()
                        setUI()

                    End If
                    ' Emptying the box also fires TextChanged, which clears any reply state.
                    txtPost.Text = ""
                    Me.Text = 140 - txtPost.Text.Length
                End If
                ReturnPressed = True
                e.Handled = True
            End If
        ElseIf e.KeyCode = Keys.Escape Then
            hideReply()
            hidePost()
            setUI()

            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' KeyDown resets ReturnPressed on every key, so only the character from a plain Enter handled
    ''' there is discarded.
    ''' </summary>
    Private Sub txtPost_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtPost.KeyPress
        If ReturnPressed Then
            e.Handled = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Deleting all text cancels a pending reply, so ReplyId goes back to 0.
    ''' </summary>
    Private Sub txtPost_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtPost.TextChanged
        Me.Text = 140 - txtPost.Text.Length
        If txtPost.Text = "" Then
            hideReply()
            setUI()
        End If
    End Sub

    Private Sub lvTimeLine_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lvTimeLine.SelectedIndexChanged
        Dim SubItems As ListViewItem.ListViewSubItemCollection

        If lvTimeLine.SelectedItems.Count = 0 Then Exit Sub
        SubItems = lvTimeLine.SelectedItems.Item(0).SubItems
        ' Example: user "alice", id "123" gives "@alice [123]" on the first line and the text
        ' below. Bare LF is turned into CRLF so line breaks show in the text box.
        txtPreview.Text = "@" & SubItems(0).Text & " [" & SubItems(2).Text & "]" & vbNewLine & _
        Replace(SubItems(1).Text, vbLf, vbNewLine)

    End Sub

End Class
