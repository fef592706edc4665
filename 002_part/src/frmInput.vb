Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class frmInput

    ''' <summary>
    ''' Prefix joined with each method name in the startOf and endOf log calls, so every entry from
    ''' this form reads "frmInput." plus the method name.
    ''' </summary>
    Const THIS As String = "frmInput."

    Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        Call Util.startOf(THIS & "New")
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Call Util.endOf(THIS & "New")
    End Sub

    ''' <summary>
    ''' Clearing the list first means a second call to init replaces the suggestions with the
    ''' current CommandList instead of adding duplicates.
    ''' </summary>
    Public Sub init()
        Call Util.startOf(THIS & "init")

        Dim cmdInfo As ConfigManager.CommandInfo

        ' オートコンプリートリストの作成
        txtCommand.AutoCompleteCustomSource.Clear()
        For Each cmdInfo In ConfigManager.CommandList
            ' Separator entries are not commands, so they are never suggested.
            If Not (cmdInfo.Command = "[区切り線]") Then
                txtCommand.AutoCompleteCustomSource.Add(cmdInfo.Command)
            End If
        Next

        Call Util.endOf(THIS & "init")
    End Sub

    ''' <summary>
    ''' Only Enter and Escape are handled; every other key falls through to normal text editing.
    ''' </summary>
    Private Sub txtCommand_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtCommand.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                Call Util.log("エンターキーを受け付けました", "")
                ' An empty box does nothing, but text made only of spaces is still passed on.
                If Not (txtCommand.Text = "") Then
                    Call invokeCommandExecuter(txtCommand.Text)
                End If
            Case Keys.Escape
                Call Util.log("エスケープキーを受け付けました", "")
                txtCommand.Text = ""

                ' "1" hides the input and output boxes; "2" leaves everything shown; any other
                ' value also hides AppInitializer.f.
                If ConfigManager.AppConf("PREF/ESCAPE_ACTION") = "1" Then
                    frmOutput.txtMessage.Text = ""
                    frmOutput.Hide()
                    Me.Hide()
                ElseIf ConfigManager.AppConf("PREF/ESCAPE_ACTION") = "2" Then
                    'みえる
                Else
                    frmOutput.txtMessage.Text = ""
                    frmOutput.Hide()
                    Me.Hide()
                    AppInitializer.f.Hide()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' コマンドを実行し、応答を吹き出しとキャラクターに反映します（モデルモード用）
    ''' </summary>
    ''' <param name="cmd">入力されたコマンド</param>
    Public Sub invokeCommandExecuter(ByVal cmd As String)
        ' Runs in two stages around the reply. The first Select handles actions that end the call
        ' before any reply is shown; the second handles actions that run after the message and
        ' image are displayed.
        Call Util.startOf(THIS & "invokeCommandExecuter")
        Dim conf As ConfigManager.ModelData
        Dim f As frmMain = AppInitializer.f
        conf = CommandExecuter.execute(cmd)
        Select Case conf.Action
            Case "CMD/表示変更"
                ' The main window's position and size are stored in AppInitializer just before
                ' reStart is called with the display-change flags.
                AppInitializer.fLocBefore = f.Location
                AppInitializer.fSizeBefore = f.Size
                AppInitializer.reStart(True, True, "")
                Exit Sub
            Case "CMD/エラー"
                MessageBox.Show(conf.Message)
                ' The failed command comes back prefixed with "?" and fully selected, so typing
                ' replaces it. For example, "foo" becomes "?foo".
                txtCommand.Text = "?" + cmd
                Me.Activate()
                txtCommand.Focus()
                txtCommand.SelectAll()
                Exit Sub
            Case "CMD/非表示"
                txtCommand.Text = ""
                frmOutput.Hide()
                Me.Hide()
                f.Hide()
                Exit Sub
        End Select

        '' 応答を吹き出しとキャラクターに反映（StyleTimerでmain.pngに戻る）
        txtCommand.Text = ""
        frmOutput.txtMessage.Text = conf.Message
        frmOutput.Show()
        ' An empty Image leaves the current background. A non-empty one is looked up in
        ' ConfigManager.Images by that key.
        If conf.Image <> "" Then
            f.setBackground(ConfigManager.Images(conf.Image))
            ' Blinking is paused while the reply image is shown.
            f.MabatakiTimer.Enabled = False
            ' Turning StyleTimer off and then on restarts its countdown, so the reply image gets a
            ' full interval even if the timer was already running.
            f.StyleTimer.Enabled = False
            f.StyleTimer.Enabled = True
        End If

        ' Terminate and the settings form come only after the reply text and image have been
        ' applied.
        Select Case conf.Action
            Case "CMD/終了"
                AppInitializer.terminate()
            Case "CMD/設定"
                frmConfig.Show()
            Case "CMD/モデル"
                '' いもうとメーカーの終了をフォームのスレッドで受けて再読み込みする
                f.IMProc = New Process()
                f.IMProc.StartInfo.FileName = Util.AppPath() & "ImoutoMaker.exe"
                f.IMProc.EnableRaisingEvents = True
                f.IMProc.SynchronizingObject = f
                AddHandler f.IMProc.Exited, AddressOf f.IMProc_OnExit
                f.IMProc.Start()
                Exit Sub
        End Select

        ' With "1", all three windows hide right after the reply. With "2", only the input and
        ' output boxes hide, after a delay. Any other value leaves everything shown.
        If ConfigManager.AppConf("PREF/HIDDEN_MODE") = "1" Then
            frmOutput.Hide()
            Me.Hide()
            f.Hide()
        ElseIf ConfigManager.AppConf("PREF/HIDDEN_MODE") = "2" Then
            ' The flag is cleared before the wait. If something sets it to True during Util.wait,
            ' the delayed hide is skipped.
            f.HideCanceled = False
            Util.wait(Int(ConfigManager.AppConf("PREF/HIDDEN_DELAY")))
            If f.HideCanceled = False Then
                frmOutput.Hide()
                Me.Hide()
            End If
        End If
        Call Util.endOf(THIS & "invokeCommandExecuter")
    End Sub

    Private Sub txtCommand_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtCommand.DragEnter
        Call Util.startOf(THIS & "txtCommand_DragEnter")
        'ドラッグされているデータがファイルの時は、
        '戻り値をCopyとする
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Other data keeps the None effect, so DragDrop is never raised for it.
            e.Effect = DragDropEffects.Copy
        End If
        Call Util.endOf(THIS & "txtCommand_DragEnter")
    End Sub

    Private Sub txtCommand_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtCommand.DragDrop
        Call Util.startOf(THIS & "txtCommand_DragDrop")

        'ドラッグ＆ドロップされたファイルが複数でも、最初のファイルに接続
        frmConfig.Show()
        ' Only the first dropped path is used and any others are ignored.
        frmConfig.txtExecutionPath.Text = e.Data.GetData(DataFormats.FileDrop)(0)
        ' The edit, separator and delete buttons are turned off while a new entry is being made.
        frmConfig.cmdEdit.Enabled = false
        frmConfig.cmdHR.Enabled = False
        frmConfig.cmdDelete.Enabled = False
        frmConfig.txtCommand.Text="あたらしいコマンド"
        ' Selecting the placeholder name and giving it focus lets the user type the new command
        ' name straight over it.
        frmConfig.txtCommand.SelectAll()
        frmConfig.txtCommand.Focus()
        Call Util.endOf(THIS & "txtCommand_DragDrop")
    End Sub

    Private Sub frmInput_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Util.startOf(THIS & "frmInput_Load")
        ' Load runs once, so later moves of the main window are not followed.
        Me.Left = ConfigManager.frmMainLeft + ConfigManager.ModelConf("CONF/UBAL_LEFT")
        Me.Top = ConfigManager.frmMainTop + ConfigManager.ModelConf("CONF/UBAL_TOP")
        Call Util.endOf(THIS & "frmInput_Load")

    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            ' These parameters are read when the window handle is created, so the extra style
            ' takes effect from the first display.
            Dim cp As CreateParams = MyBase.CreateParams
            ' &H80 is WS_EX_TOOLWINDOW, which also keeps the borderless box out of Alt+Tab.
            cp.ExStyle = cp.ExStyle Or &H80 'タスクバーに表示しない
            Return cp
        End Get
    End Property
End Class
