Imports System.Runtime.InteropServices
Public Class frmMain
    ''' <summary>
    ''' Each entry pairs a hit region in form client coordinates with a command string. Entries
    ''' whose command ends with "|" react only to file drops, and all other entries react only to
    ''' double-clicks.
    ''' </summary>
    Private Structure DoubleClickAction
        Public Area As Region
        Public ExecuteCommand As String
    End Structure

    Private Const THIS As String = "frmMain."
    ''' <summary>
    ''' Window style bits are used by CreateParams, and the blend values by setBackground. The
    ''' layered bit is what lets UpdateLayeredWindow draw the form with per-pixel alpha.
    ''' </summary>
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_BORDER As Integer = &H800000
    Private Const WS_THICKFRAME As Integer = &H40000
    Private Const AC_SRC_OVER As Byte = &H0
    Private Const AC_SRC_ALPHA As Byte = &H1
    Private Const ULW_ALPHA As Integer = &H2

    ''' <summary>
    ''' doHotkeyAction sets this to True whenever it shows the balloons. IMProc_OnExit reads it on
    ''' AppInitializer.f after its delay and skips hiding the balloons when it is True.
    ''' </summary>
    Public HideCanceled As Boolean
    ''' <summary>
    ''' Tick count for MabatakiTimer; it is reset to 0 each time the eyes_closed image is shown.
    ''' </summary>
    Public MabatakiCounter As Integer = 0
    Public IMProc As System.Diagnostics.Process
    ''' <summary>
    ''' mousePoint is the cursor offset inside the form at a left-button press and drives dragging
    ''' in MouseMove. mousePoint2 is the form location at that press; Click compares against it to
    ''' tell a click from a drag. dcPoint is the last double-click position, read later by
    ''' AsyncTimer_Tick.
    ''' </summary>
    Private mousePoint As Point, mousePoint2 As Point, dcPoint As Point
    ''' <summary>
    ''' True when PREF/HIDDEN_MODE is "1" at construction time. initUI and initModelUI branch on it,
    ''' so it must be set before init and initUI run.
    ''' </summary>
    Private FormHidden As Boolean
    ''' <summary>
    ''' addClickableArea grows this by one element per area. It stays Nothing when no area was
    ''' built, and the double-click and drop handlers check for that before looping.
    ''' </summary>
    Private ClickArea() As DoubleClickAction
    ''' <summary>
    ''' Last size drawn by setBackground or initSimpleUI. getLocation compares it with the cached
    ''' previous size to keep the anchored corner fixed.
    ''' </summary>
    Private FormBackgroundSize As Size
    ''' <summary>
    ''' Common and per-user Start menu Programs folders. addChildren maps a user path to its common
    ''' twin by replacing the usp prefix with csp.
    ''' </summary>
    Private csp As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms)
    Private usp As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Programs)
    Private FolderIcon As Bitmap = My.Resources.foldericon
    Private AppIcon As Bitmap = My.Resources.appicon
    Private InternetIcon As Bitmap = My.Resources.webicon
    Private MakerIcon As Bitmap = My.Resources.makericon
    Private HideIcon As Bitmap = My.Resources.hideicon
    Private DenIcon As Bitmap = My.Resources.denicon
    Private QuitIcon As Bitmap = My.Resources.quiticon
    Private EditIcon As Bitmap = My.Resources.editicon
    Private ChangeIcon As Bitmap = My.Resources.changeicon

    ''' <summary>
    ''' FormHidden is computed first because initModelUI branches on it. init then builds the menu
    ''' and registers the hotkey, autocomplete is filled only in SimpleMode, and the UI is laid out
    ''' with the optional MessageKey. In SimpleMode doHotkey is ignored and the text box gets focus
    ''' instead.
    ''' </summary>
    Public Sub New(Optional ByVal doHotkey As Boolean = False, Optional ByVal MessageKey As String = "")
        Util.startOf("frmMain.New")
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        If ConfigManager.AppConf.Item("PREF/HIDDEN_MODE") = "1" Then
            FormHidden = True
        Else
            FormHidden = False
        End If
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        init()
        If ConfigManager.SimpleMode Then
            loadCommands()
        End If
        initUI(MessageKey)
        If ConfigManager.SimpleMode Then
            txtCommand.Focus()
        ElseIf doHotkey Then
            doHotkeyAction()
        End If
        ' In HIDDEN_MODE "2" a single click starts ClickTimer. Waiting the system double-click
        ' time gives a double-click the chance to happen before the single-click action fires.
        ClickTimer.Interval = SystemInformation.DoubleClickTime
        Util.endOf("frmMain.New")
        ' These handlers are attached only after setup has finished, so mouse events raised during
        ' construction are not dispatched to them.
        AddHandler Me.MouseDoubleClick, AddressOf frmMain_MouseDoubleClick
        AddHandler Me.MouseDown, AddressOf frmMain_MouseDown
    End Sub

    'コンテキストメニューのクリア
    '表示を生成
    Public Sub init(Optional ByVal ReloadMode As Boolean = False)
        ' Clears the context menu before rebuilding it, so calling init again does not duplicate
        ' items. The Start menu goes at the top when PREF/STARTBUTTON is "0" and at the bottom
        ' when it is "1", and is omitted for any other value. Every CommandList entry not marked
        ' DontShow "Yes" is added, then the hotkey is registered.
        Util.startOf("frmMain.init")
        ContextMenuStrip1.Items.Clear()
        'スタートメニュー
        Dim StartMenuItem As New ToolStripMenuItem("スタート")
        StartMenuItem.Image = DenIcon
        If ConfigManager.AppConf.Item("PREF/STARTBUTTON") = "0" Then
            Util.log("スタートメニューをコンテキストメニュー最上部に表示します", "")
            ' Any exception while scanning the Start menu folders or reading their icons is
            ' logged, and the Start item is left out. The custom commands are still added after
            ' it.
            Try
                addChildren(StartMenuItem, usp)
                ContextMenuStrip1.Items.Add(StartMenuItem)
                ContextMenuStrip1.Items.Add("-")
            Catch e As Exception
                Util.log("スタートメニューの追加に失敗しました", "")
                Util.log(e.Message, "")
                Util.log(e.StackTrace, "")
            End Try
        End If

        'カスタムメニュー
        Util.log("コマンドをコンテキストメニューに追加します", "")
        For Each conf As ConfigManager.CommandInfo In ConfigManager.CommandList
            If conf.DontShow <> "Yes" Then
                ' The separator marker becomes a "-" item, which the ToolStrip item collection
                ' turns into a separator line.
                If conf.Command = "[区切り線]" Then
                    ContextMenuStrip1.Items.Add("-")
                Else
                    Dim m As ToolStripMenuItem = New ToolStripMenuItem(conf.Command)
                    ' Built-in $TTPC_ commands and URLs get fixed icons, tested by prefix in this
                    ' order. Anything else is treated as a file or folder path and gets its shell
                    ' icon.
                    If conf.ExecutionPath.StartsWith("$TTPC_MODEL") Then
                        m.Image = MakerIcon
                    ElseIf conf.ExecutionPath.StartsWith("$TTPC_HIDE") Then
                        m.Image = HideIcon
                    ElseIf conf.ExecutionPath.StartsWith("$TTPC_EXIT") Then
                        m.Image = QuitIcon
                    ElseIf conf.ExecutionPath.StartsWith("$TTPC_CHANGE") Then
                        m.Image = ChangeIcon
                    ElseIf conf.ExecutionPath.StartsWith("$TTPC_EDIT") Then
                        m.Image = EditIcon
                    ElseIf conf.ExecutionPath.StartsWith("http://") Or conf.ExecutionPath.StartsWith("https://") Then
                        m.Image = InternetIcon
                    Else

                        ' Only the trimmed part before the first "|" is the path, e.g.
                        ' "C:\tool.exe | -x" gives "C:\tool.exe". An "@" prefix makes the path
                        ' relative to the extention folder under the app path.
                        Dim userExecPath As String = Trim(Split(conf.ExecutionPath, "|")(0))
                        If userExecPath.StartsWith("@") Then
                            userExecPath = Util.getFullPath(Mid(userExecPath, 2), Util.AppPath() + "extention\")
                        End If
                        If System.IO.Directory.Exists(userExecPath) Then
                            m.Image = FolderIcon
                        Else
                            ' A path not found as given is retried through Util.getFullPath with
                            ' an empty base. If it is still missing, the item is added without an
                            ' image.
                            If Not System.IO.File.Exists(userExecPath) Then
                                userExecPath = Util.getFullPath(userExecPath, "")
                            End If
                            If System.IO.File.Exists(userExecPath) Then
                                Try
                                    m.Image = System.Drawing.Icon.ExtractAssociatedIcon(userExecPath).ToBitmap()
                                Catch e As Exception
                                    Util.log("アイコンの設定に失敗しました：" + userExecPath, "")
                                End Try
                            End If
                        End If
                    End If
                    ' The click handler receives the item text, which is the command name, and
                    ' MenuItemClicked executes it again through the command executer.
                    AddHandler m.Click, AddressOf MenuItemClicked
                    ContextMenuStrip1.Items.Add(m)
                End If
            End If
        Next
        If ConfigManager.AppConf.Item("PREF/STARTBUTTON") = "1" Then
            Util.log("スタートメニューをコンテキストメニュー最下部に表示します", "")
            Try
                ContextMenuStrip1.Items.Add("-")
                addChildren(StartMenuItem, usp)
                ContextMenuStrip1.Items.Add(StartMenuItem)
            Catch e As Exception
                Util.log("スタートメニューの追加に失敗しました", "")
                Util.log(e.Message, "")
                Util.log(e.StackTrace, "")
            End Try
        End If
        ' The global hotkey is registered on every init. A zero return means RegisterHotKey
        ' failed; only a message is shown and startup continues.
        If Register() = 0 Then
            MessageBox.Show("ホットキーが既に登録済みです", "ホットキー登録済み", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End If
        Util.endOf("frmMain.init")
    End Sub

    ''' <summary>
    ''' Simple mode shows the skin as a normal BackgroundImage with a visible text box and no drop
    ''' target. Model mode uses the layered window and accepts file drops for the drop areas.
    ''' </summary>
    Private Sub initUI(Optional ByVal MessageKey As String = "")
        Util.startOf("frmMain.initUI")
        If ConfigManager.SimpleMode Then
            initSimpleUI()
            Me.AllowDrop = False
        Else
            initModelUI(MessageKey)
            Me.AllowDrop = True
        End If
        If FormHidden Then
            Me.Hide()
        Else
            Me.Visible = True
        End If
        Util.endOf("frmMain.initUI")
    End Sub

    ''' <summary>
    ''' Places the form so that the corner chosen by PREF/ANCHOR stays where it was before a
    ''' restart. A cached position and size from AppInitializer count only when both are non-empty,
    ''' and they win over PREF/LEFT and PREF/TOP. With neither, the point stays (0,0). Any
    ''' exception, such as a non-numeric config value, returns Nothing.
    ''' </summary>
    Private Function getLocation() As Point
        Util.startOf("frmMain.getLocation")
        Dim locLeft, locTop As Integer
        Try
            If AppInitializer.fLocBefore <> Nothing And AppInitializer.fSizeBefore <> Nothing Then
                ' FormBackgroundSize must already hold the new skin size. Example with anchor "3":
                ' old location (500,400), old size 200x300 and new size 250x350 give (450,350), so
                ' the bottom-right corner stays at (700,700). "1" keeps the bottom edge, "2" keeps
                ' the right edge, and "0" and any other value keep the top-left.
                Select Case ConfigManager.AppConf.Item("PREF/ANCHOR")
                    Case "0"
                        locLeft = AppInitializer.fLocBefore.X
                        locTop = AppInitializer.fLocBefore.Y

                    Case "1"
                        locLeft = AppInitializer.fLocBefore.X
                        locTop = AppInitializer.fLocBefore.Y - (FormBackgroundSize.Height - AppInitializer.fSizeBefore.Height)

                    Case "2"
                        locLeft = AppInitializer.fLocBefore.X - (FormBackgroundSize.Width - AppInitializer.fSizeBefore.Width)
                        locTop = AppInitializer.fLocBefore.Y

                    Case "3"
                        locLeft = AppInitializer.fLocBefore.X - (FormBackgroundSize.Width - AppInitializer.fSizeBefore.Width)
                        locTop = AppInitializer.fLocBefore.Y - (FormBackgroundSize.Height - AppInitializer.fSizeBefore.Height)

                    Case Else
                        locLeft = AppInitializer.fLocBefore.X
                        locTop = AppInitializer.fLocBefore.Y

                End Select
                Util.log("キャッシュの位置を適用します（SimpleMode=" + CStr(ConfigManager.SimpleMode) + "）", "")
            ElseIf ConfigManager.AppConf.Item("PREF/CONFIG_VER") <> "" Then
                ' The config values are strings converted implicitly to Integer. A non-numeric
                ' value throws and lands in the Catch below.
                locLeft = ConfigManager.AppConf.Item("PREF/LEFT")
                locTop = ConfigManager.AppConf.Item("PREF/TOP")
                Util.log("設定ファイルの位置を適用します（SimpleMode=" + CStr(ConfigManager.SimpleMode) + "）", "")
            Else
                Util.log(".NETバージョンの以前の設定ファイルです。位置を適用します", "")
            End If
            Util.log("位置=(" + CStr(locLeft) + "," + CStr(locTop) + ")", "")
            getLocation = New Point(locLeft, locTop)
        Catch e As Exception
            Util.log("エラーが発生したため、位置を適用しません", "")
            Util.log(e.ToString(), "")
            getLocation = Nothing
        End Try
        Util.endOf("frmMain.getLocation")
    End Function

    Private Sub frmMain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        ' If the form location still equals mousePoint2 from the MouseDown, the form was not
        ' dragged. In HIDDEN_MODE "2", with both balloons hidden, such a click starts ClickTimer,
        ' which later calls doHotkeyAction.
        If ConfigManager.SimpleMode = False Then
            frmInput.Activate()
            frmInput.txtCommand.Focus()

            If Me.Left = mousePoint2.X And Me.Top = mousePoint2.Y Then
                If ConfigManager.AppConf.Item("PREF/HIDDEN_MODE") = "2" And frmInput.Visible = False And frmOutput.Visible = False Then
                    ClickTimer.Enabled = True
                End If
            End If
        End If
    End Sub

    Private Sub ClickTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClickTimer.Tick
        ' The timer disables itself before acting, so the action runs once per start.
        ClickTimer.Enabled = False
        doHotkeyAction()
    End Sub

    Private Sub AsyncTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AsyncTimer.Tick
        ' Also one-shot: the double-click handler only records dcPoint and starts this timer. The
        ' first area containing dcPoint that is not a drop-only ("|"-ending) entry wins. With no
        ' match, PREF/DCLICK_ACTION runs, or failing that the first command whose path is exactly
        ' $TTPC_EDIT.
        AsyncTimer.Enabled = False
        Dim Result As DoubleClickAction
        Dim conf As ConfigManager.CommandInfo
        Util.log("ダブルクリックされた座標：(" & CStr(dcPoint.X) & "," & CStr(dcPoint.Y) & ")", "")
        If ConfigManager.SimpleMode = False And ClickArea IsNot Nothing Then
            For Each Result In ClickArea
                If Result.Area.IsVisible(dcPoint) Then
                    If Result.ExecuteCommand.EndsWith("|") Then
                        Continue For
                    End If
                    Util.log("登録エリアに該当しました。コマンドを実行します：" + Result.ExecuteCommand, "")
                    frmInput.invokeCommandExecuter(Result.ExecuteCommand)
                    Exit Sub
                End If
            Next
        End If
        Util.log("デフォルトのダブルクリック処理を行います", "")

        ' In model mode commands go through frmInput so the result appears in the balloons; simple
        ' mode uses this form's own executer.
        If ConfigManager.AppConf.Item("PREF/DCLICK_ACTION") <> "" Then
            If ConfigManager.SimpleMode = False Then
                frmInput.invokeCommandExecuter(ConfigManager.AppConf.Item("PREF/DCLICK_ACTION"))
            Else
                invokeCommandExecuter(ConfigManager.AppConf.Item("PREF/DCLICK_ACTION"))
            End If
        Else
            For Each conf In ConfigManager.CommandList
                If conf.ExecutionPath = "$TTPC_EDIT" Then
                    If ConfigManager.SimpleMode = False Then
                        frmInput.invokeCommandExecuter(conf.Command)
                    Else
                        invokeCommandExecuter(conf.Command)
                    End If
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Util.startOf("frmMain.frmMain_FormClosing")
        ' Saves the current position so that getLocation can use it at the next start when no
        ' cached location exists. The tray icon is hidden so it does not linger after exit.
        ConfigManager.AppConf.Item("PREF/LEFT") = Me.Left
        ConfigManager.AppConf.Item("PREF/TOP") = Me.Top
        ConfigManager.saveAppConfig()
        NotifyIcon1.Visible = False
        Util.endOf("frmMain.frmMain_FormClosing")
    End Sub

    Private Sub frmMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The test is bitwise, so a press counts as a left press even while other buttons are
        ' down.
        If ((e.Button And MouseButtons.Left) = MouseButtons.Left) Then
            ' mousePointはドラッグ用、mousePoint2はクリックとドラッグの判別用
            mousePoint = New Point(e.X, e.Y)
            mousePoint2 = Me.Location
        End If
    End Sub

    Private Sub frmMain_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Stores the point and leaves the handling to AsyncTimer_Tick.
        dcPoint = New Point(e.X, e.Y)
        AsyncTimer.Enabled = True
    End Sub

    Private Sub frmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If ((e.Button And MouseButtons.Left) = MouseButtons.Left) Then
            ' Moves the form by how far the cursor has moved from the grab point. Because e.X and
            ' e.Y are relative to the moving form, the grab offset stays constant. E.g. grabbed at
            ' (10,10) with the cursor now at (15,12), the form moves 5 right and 2 down.
            Me.Left += e.X - mousePoint.X
            Me.Top += e.Y - mousePoint.Y
        End If
    End Sub

    Private Sub frmMain_Move(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Move
        ' Keeps both balloon forms at their configured offsets from this form and publishes the
        ' position to ConfigManager. Simple mode has no balloons, so nothing is moved.
        If ConfigManager.SimpleMode = False Then
            frmInput.Left = Me.Left + ConfigManager.ModelConf.Item("CONF/UBAL_LEFT")
            frmInput.Top = Me.Top + ConfigManager.ModelConf.Item("CONF/UBAL_TOP")
            frmOutput.Left = Me.Left + ConfigManager.ModelConf.Item("CONF/MBAL_LEFT")
            frmOutput.Top = Me.Top + ConfigManager.ModelConf.Item("CONF/MBAL_TOP")

            ConfigManager.frmMainLeft = Me.Left
            ConfigManager.frmMainTop = Me.Top
        End If
    End Sub

    Private Sub frmMain_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        Util.startOf("frmMain.frmMain_DragEnter")
        ' Only file drops are accepted; anything else keeps the default effect of None.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
        Util.endOf("frmMain.frmMain_DragEnter")
    End Sub

    Private Sub frmMain_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        ' The drop coordinates are screen coordinates. Subtracting the form location turns them
        ' into the form-relative points that the area regions use.
        Util.log("ドロップされた座標：(" & CStr(e.X - Me.Left) & "," & CStr(e.Y - Me.Top) & ")", "")
        Dim dropPoint As New Point(e.X - Me.Left, e.Y - Me.Top)
        Dim Result As DoubleClickAction
        Dim argstr As String 'ファイルパス
        ' Only drop areas (command ending "|") react, and the first matching one wins. The quoted
        ' paths are appended right after the "|", e.g. a.txt and b.txt give cmd|"a.txt" "b.txt"
        ' with a trailing space.
        If ConfigManager.SimpleMode = False And ClickArea IsNot Nothing Then
            For Each Result In ClickArea
                If Result.Area.IsVisible(dropPoint) Then
                    If Result.ExecuteCommand.EndsWith("|") Then
                        argstr = ""
                        For Each filePath As String In CType(e.Data.GetData(DataFormats.FileDrop), String())
                            argstr += """" + filePath + """ "
                        Next
                        Util.log("登録エリアに該当しました。コマンドを実行します：" + Result.ExecuteCommand + argstr, "")
                        frmInput.invokeCommandExecuter(Result.ExecuteCommand + argstr)
                        Exit Sub
                    End If
                    Continue For
                End If
            Next
        End If
    End Sub

    Private Sub MenuItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Util.startOf("frmMain.MenuItemClicked")
        Dim m As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        ' Model mode shows this form before executing so that the balloon reply has a visible
        ' character.
        If ConfigManager.SimpleMode = False Then
            Me.Show()
            frmInput.invokeCommandExecuter(m.Text)
        Else
            invokeCommandExecuter(m.Text)
        End If
        Util.endOf("frmMain.MenuItemClicked")
    End Sub

    Private Sub StartMenuItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Util.startOf("frmMain.StartMenuItemClicked")
        Dim m As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        If ConfigManager.SimpleMode = False Then
            Me.Show()
            ' Start menu items carry their full path in Tag, set by addChildren, and that path is
            ' executed as the command.
            frmInput.invokeCommandExecuter(m.Tag)
        Else
            invokeCommandExecuter(m.Tag)
        End If
        Util.endOf("frmMain.StartMenuItemClicked")
    End Sub

    Private Sub NotifyIcon1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseUp
        Util.startOf("frmMain.NotifyIcon1_MouseUp")
        ' A left click on the tray icon behaves like the hotkey.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            doHotkeyAction()
        End If
        Util.endOf("frmMain.NotifyIcon1_MouseUp")
    End Sub

    ''' <summary>
    ''' Recursively fills TargetItem with the visible entries of ParentPath, merged with the same
    ''' relative folder under the common Programs folder. Entries are sorted by file name through
    ''' the SortedList keys, and a name found in both folders keeps the user entry. Folders become
    ''' submenus, and an empty folder becomes a clickable leaf that runs the folder path.
    ''' </summary>
    Private Sub addChildren(ByRef TargetItem As ToolStripMenuItem, ByVal ParentPath As String)
        Dim children(), children_common() As String
        Dim SubItems(), SubItem As ToolStripMenuItem
        Dim childrenList As New SortedList(Of String, String)
        children = System.IO.Directory.GetFileSystemEntries(ParentPath, "*")
        Dim child, child_common, cCode As String
        Dim cnt As Integer
        For Each child In children
            ' Entries with the Hidden attribute are skipped, in both the user and the common
            ' folder.
            If (System.IO.File.GetAttributes(child) And System.IO.FileAttributes.Hidden) <> System.IO.FileAttributes.Hidden Then
                Util.log("ユーザメニューの追加：" + child, "")
                childrenList.Add(System.IO.Path.GetFileName(child), child)
            End If
        Next
        ' Only user-folder paths have a common twin to merge. When recursing into a folder that
        ' exists only under csp, no merge is attempted.
        If ParentPath.StartsWith(csp) = False Then
            If System.IO.Directory.Exists(Replace(ParentPath, usp, csp)) Then
                children_common = System.IO.Directory.GetFileSystemEntries(Replace(ParentPath, usp, csp), "*")
                For Each child_common In children_common
                    If (System.IO.File.GetAttributes(child_common) And System.IO.FileAttributes.Hidden) <> System.IO.FileAttributes.Hidden Then
                        ' On Error Resume Next swallows the exception SortedList.Add throws for a
                        ' name already added from the user folder, so such duplicates are dropped
                        ' silently.
                        On Error Resume Next
                        Util.log("ユーザメニューの追加：" + child_common, "")
                        childrenList.Add(System.IO.Path.GetFileName(child_common), child_common)
                        On Error GoTo 0
                    End If
                Next
            End If
        End If

        ' One slot per entry. With zero entries the upper bound is -1, giving an empty array, and
        ' AddRange adds nothing.
        ReDim SubItems(childrenList.Count - 1)
        cnt = 0
        For Each cCode In childrenList.Values
            SubItem = New ToolStripMenuItem(System.IO.Path.GetFileNameWithoutExtension(cCode))
            SubItem.Tag = cCode
            If System.IO.Directory.Exists(cCode) Then
                SubItem.Image = FolderIcon
                addChildren(SubItem, cCode)
                If SubItem.HasDropDownItems = False Then
                    AddHandler SubItem.Click, AddressOf StartMenuItemClicked
                End If
            Else
                ' Files get their associated shell icon; the Icon is disposed once it has been
                ' copied to a bitmap.
                Using ico As System.Drawing.Icon = System.Drawing.Icon.ExtractAssociatedIcon(cCode)
                    SubItem.Image = ico.ToBitmap()
                End Using
                AddHandler SubItem.Click, AddressOf StartMenuItemClicked
            End If
            SubItems(cnt) = SubItem
            cnt = cnt + 1
        Next

        TargetItem.DropDownItems.AddRange(SubItems)
    End Sub


    ' ホットキーの登録
    Public Function Register() As Integer
        Util.startOf(THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
        hotKeyId = 1
        ' The modifiers and the virtual key come from config as numbers. A non-numeric value makes
        ' CUInt throw.
        hotKeyModifiers = CUInt(ConfigManager.AppConf.Item("PREF/HOTKEY_MOD"))
        hotKeyKey = CUInt(ConfigManager.AppConf.Item("PREF/HOTKEY_KEY"))
        ' WM_HOTKEYのlParamは下位ワードが修飾キー、上位ワードが仮想キー
        hotKeyLParam = New IntPtr(CInt(hotKeyKey << 16 Or hotKeyModifiers))
        Register = RegisterHotKey(Me.Handle, hotKeyId, hotKeyModifiers, hotKeyKey)
    End Function

    ' ホットキーの登録解除
    Public Function Unregister() As Integer
        Util.startOf(THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' Uses the id stored by Register, so it only undoes a registration made on this window
        ' handle.
        Unregister = UnregisterHotKey(Me.Handle, hotKeyId)
    End Function


    ' ウインドウプロシージャ
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Hotkeys are matched by the lParam built in Register rather than by id. Every message,
        ' including these two, is still passed to MyBase.WndProc at the end.
        If m.Msg = WM_HOTKEY Then
            If m.LParam = hotKeyLParam Then
                Util.log("ホットキーを受け付けました", THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
                doHotkeyAction()
            End If
        ElseIf m.Msg = WM_COPYDATA Then
            ' WM_COPYDATA lets another process send a string: "$TTPC_FOCUS" acts like the hotkey,
            ' and anything else is executed as a command. The string is read from lpData as an
            ' ANSI null-terminated pointer, and cbData is not consulted.
            Dim ftStructIn As COPYDATASTRUCT = CType(m.GetLParam(GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
            Dim CopyDataString As String = ftStructIn.lpData
            Util.log("リスナがメッセージを受信しました：" & CopyDataString, "")
            If CopyDataString = "$TTPC_FOCUS" Then
                doHotkeyAction()
            Else
                If ConfigManager.SimpleMode = False Then
                    Me.Show()
                    frmInput.invokeCommandExecuter(CopyDataString)
                Else
                    ' In simple mode the command is routed through AppInitializer.f.
                    AppInitializer.f.invokeCommandExecuter(CopyDataString)
                End If
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    Public Sub doHotkeyAction()
        Util.startOf(THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' When PREF/TOGGLE is "1" and the input box is visible and focused, this clears the text
        ' and hides instead of showing. That does not happen while the text starts with "?" and
        ' has a selection, the state left after a failed command. In that case, and in every other
        ' case, the input is shown and focused.
        If ConfigManager.SimpleMode = False Then
            If ConfigManager.AppConf.Item("PREF/TOGGLE") = "1" And frmInput.Visible And frmInput.txtCommand.Focused = True And (frmInput.txtCommand.Text.StartsWith("?") And frmInput.txtCommand.SelectionLength > 0) = False Then
                Util.log("トグルで非表示処理します", "frmMain.doHotkeyAction")
                frmInput.txtCommand.Text = ""
                ' PREF/ESCAPE_ACTION "1" hides both balloons but leaves the character. "2" hides
                ' nothing and only clears the text. Any other value also hides AppInitializer.f.
                If ConfigManager.AppConf.Item("PREF/ESCAPE_ACTION") = "1" Then
                    frmOutput.txtMessage.Text = ""
                    frmOutput.Hide()
                    frmInput.Hide()
                ElseIf ConfigManager.AppConf.Item("PREF/ESCAPE_ACTION") = "2" Then
                Else
                    frmOutput.txtMessage.Text = ""
                    frmOutput.Hide()
                    frmInput.Hide()
                    AppInitializer.f.Hide()
                End If
                Exit Sub
            Else
                ' Marks the balloons as reopened, so a pending delayed hide in IMProc_OnExit is
                ' skipped. It then shows the CMD/FOCUS image and message. Blinking is stopped so
                ' it cannot overwrite that image, and StyleTimer later restores main.png and
                ' restarts it.
                HideCanceled = True
                Dim conf As ConfigManager.ModelData = ConfigManager.getModelData("CMD/FOCUS", "", "")
                Util.log("背景画像を変更します（" & conf.Image & "）", THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Me.setBackground(ConfigManager.Images(conf.Image))
                Util.log("背景画像を変更しました（" & conf.Image & "）", THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)


                StyleTimer.Enabled = True
                MabatakiTimer.Enabled = False
                frmOutput.Show()
                frmOutput.txtMessage.Text = ""
                frmOutput.txtMessage.Text = conf.Message
                Me.Show()
                frmInput.txtCommand.Text = ""
                frmInput.Show()
                frmInput.Activate()
                ' PREF/IME is applied as the integer value of the ImeMode enumeration.
                frmInput.txtCommand.ImeMode = Int(ConfigManager.AppConf.Item("PREF/IME"))
                frmInput.txtCommand.Focus()
            End If
        Else
            If ConfigManager.AppConf.Item("PREF/TOGGLE") = "1" And Me.Visible And txtCommand.Focused = True And (txtCommand.Text.StartsWith("?") And txtCommand.SelectionLength > 0) = False Then
                Util.log("トグルで非表示処理します", "frmMain.doHotkeyAction")
                txtCommand.Text = ""
                ' Same rule as the Escape key: an ESCAPE_ACTION of "2" keeps the form visible.
                If ConfigManager.AppConf.Item("PREF/ESCAPE_ACTION") <> "2" Then
                    Me.Hide()
                End If
                Exit Sub
            Else
                txtCommand.Text = ""
                Me.Show()
                Me.Activate()
                txtCommand.ImeMode = Int(ConfigManager.AppConf.Item("PREF/IME"))
                txtCommand.Focus()
            End If
        End If
        Util.endOf(THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub


    Private Sub initSimpleUI()
        Util.startOf("frmMain.initSimpleUI")
        ' The form is sized to main.png, and FormBackgroundSize is set before getLocation, which
        ' needs it for the anchor offset.
        Dim bmp As Bitmap = ConfigManager.Images.Item("main.png")
        Me.BackgroundImage = bmp
        Me.Width = bmp.Width
        Me.Height = bmp.Height
        FormBackgroundSize = Me.Size
        txtCommand.Left = ConfigManager.ModelConf.Item("CONF/INPUT_LEFT")
        txtCommand.Top = ConfigManager.ModelConf.Item("CONF/INPUT_TOP")
        txtCommand.Width = ConfigManager.ModelConf.Item("CONF/INPUT_WIDTH")
        txtCommand.Visible = True
        Dim locPoint As Point = getLocation()
        If locPoint <> Nothing Then
            Util.log("ロケーションを取得しました", "")
            Me.Location = locPoint
        Else
            Util.log("ロケーションの取得に失敗しました", "")
        End If
        ' Simple mode loads its icon from model_simple under the app path. The window title is the
        ' app name with a fixed prefix, and the tray text is the bare name.
        Me.Icon = New Icon(Util.AppPath() + "model_simple\icon.ico")
        Me.Text = "IMOUTOMAIN_" + ConfigManager.getAppName()
        NotifyIcon1.Icon = Me.Icon
        NotifyIcon1.Text = ConfigManager.getAppName()
        Util.endOf("frmMain.initSimpleUI")
    End Sub

    Private Sub txtCommand_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtCommand.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' Enter ignores empty input. Escape clears the box and hides the form unless
                ' PREF/ESCAPE_ACTION is "2".
                If txtCommand.Text <> "" Then
                    invokeCommandExecuter(txtCommand.Text)
                End If
            Case Keys.Escape
                txtCommand.Text = ""
                If ConfigManager.AppConf.Item("PREF/ESCAPE_ACTION") <> "2" Then
                    Me.Hide()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs the text through CommandExecuter.execute and reacts to the returned Action. The
    ''' restart, error and hide cases return early, so they skip the HIDDEN_MODE "1" auto-hide at
    ''' the end.
    ''' </summary>
    Public Sub invokeCommandExecuter(ByVal cmd As String)
        Util.startOf("frmMain.invokeCommandExecuter")
        Dim conf As ConfigManager.ModelData
        conf = CommandExecuter.execute(cmd)
        Select Case conf.Action
            Case "CMD/終了"
                AppInitializer.terminate()
            Case "CMD/設定"
                txtCommand.Text = ""
                frmConfig.Show()
            Case "CMD/モデル"
                txtCommand.Text = ""
                MsgBox("この機能はシンプルモードでは利用できません", MsgBoxStyle.Information)
            Case "CMD/表示変更"
                ' The current location and size are cached so that the restarted form can keep its
                ' anchored corner through getLocation.
                AppInitializer.fLocBefore = Me.Location
                AppInitializer.fSizeBefore = Me.Size
                AppInitializer.reStart(True, True, "")
                Exit Sub
            Case "CMD/エラー"
                MessageBox.Show(conf.Message)
                ' Leaves the failed command as "?"+cmd, fully selected. doHotkeyAction recognises
                ' this pattern and will not toggle the form away while it is shown.
                txtCommand.Text = "?" + cmd
                Me.Activate()
                txtCommand.Focus()
                txtCommand.SelectAll()
                Exit Sub
            Case "CMD/非表示"
                txtCommand.Text = ""
                Me.Hide()
                Exit Sub
            Case Else
                txtCommand.Text = ""
        End Select
        If ConfigManager.AppConf.Item("PREF/HIDDEN_MODE") = "1" Then
            Me.Hide()
        End If
        Util.endOf("frmMain.invokeCommandExecuter")
    End Sub

    'オートコンプリートのためのローダ
    Public Sub loadCommands()
        Util.startOf("frmMain.loadCommands")
        Dim conf As ConfigManager.CommandInfo
        ' Autocomplete gets every command name except the separator marker, including names hidden
        ' from the menu with DontShow.
        txtCommand.AutoCompleteCustomSource.Clear()
        For Each conf In ConfigManager.CommandList
            If conf.Command <> "[区切り線]" Then
                txtCommand.AutoCompleteCustomSource.Add(conf.Command)
            End If
        Next
        Util.endOf("frmMain.loadCommands")
    End Sub

    Private Sub txtCommand_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtCommand.DragEnter
        Util.startOf("frmMain.txtCommand_DragEnter")
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
        Util.endOf("frmMain.txtCommand_DragEnter")
    End Sub

    Private Sub txtCommand_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtCommand.DragDrop
        ' Dropping a file on the text box opens frmConfig prefilled with the first dropped path as
        ' a new command. cmdEdit, cmdHR and cmdDelete are disabled, and the placeholder name is
        ' selected so typing replaces it.
        Util.startOf("frmMain.txtCommand_DragDrop")
        frmConfig.Show()
        frmConfig.txtExecutionPath.Text = e.Data.GetData(DataFormats.FileDrop)(0)
        frmConfig.cmdEdit.Enabled = False
        frmConfig.cmdHR.Enabled = False
        frmConfig.cmdDelete.Enabled = False
        frmConfig.txtCommand.Text = "あたらしいコマンド"
        frmConfig.txtCommand.SelectAll()
        frmConfig.txtCommand.Focus()
        Util.endOf("frmMain.txtCommand_DragDrop")
    End Sub

    Private Sub initModelUI(Optional ByVal MessageKey As String = "")
        ' setBackground updates FormBackgroundSize, so every image step must come before
        ' getLocation. When visible, an optional MessageKey picks the image and balloon text. A
        ' key without an image falls back to main.png, with a notice naming the key. Click areas,
        ' balloon skins and positions, icon, title and font follow.
        Util.startOf("frmMain.initModelUI")
        Dim areaData() As String
        Dim conf As ConfigManager.ModelData
        Dim fontName As String
        Dim areaStr As String
        Dim locPoint As Point
        Dim outputBmp As Bitmap
        Dim LogTag As String = THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name
        txtCommand.Visible = False
        If FormHidden = False Then 'ミソ　表示されているとき
            Util.log("表示モードとして処理を行います", LogTag)
            ' StyleTimer later swaps back to main.png and starts blinking; until then blinking
            ' stays off.
            StyleTimer.Enabled = True
            MabatakiTimer.Enabled = False
            If MessageKey <> "" Then
                Util.log("メッセージキーの指定がありました：" + MessageKey, LogTag)
                conf = ConfigManager.getModelData(MessageKey, "", "")
                If conf.Image <> "" Then
                    Util.log("指定の画像を反映させます：" + conf.Image, LogTag)
                    Me.setBackground(ConfigManager.Images.Item(conf.Image))
                    frmOutput.txtMessage.Text = conf.Message

                Else
                    Util.log("画像が指定されていないため標準画像を反映させます", LogTag)
                    Me.setBackground(ConfigManager.Images.Item("main.png"))
                    frmOutput.txtMessage.Text = "「" + MessageKey + "」に対応する応答メッセージが未登録です"
                End If
            Else
                Util.log("メッセージキーの指定がないため標準画像を反映させます", LogTag)
                Me.setBackground(ConfigManager.Images.Item("main.png"))
            End If
        Else

            Util.log("非表示モードとして処理を行います（標準画像の反映のみ）", LogTag)
            Me.setBackground(ConfigManager.Images.Item("main.png"))
        End If
        locPoint = getLocation()
        If locPoint <> Nothing Then
            Util.log("ロケーションを取得しました", "")
            Me.Location = locPoint
        Else
            Util.log("ロケーションの取得に失敗しました", "")
        End If
        ' Each AreaConf value is tab separated: field 1 is the command and fields 2 onward are
        ' "x,y" points. For example "a", "cmd", "10,20", "30,50" builds a rectangle running cmd.
        For Each areaStr In ConfigManager.AreaConf.Values
            areaData = Split(areaStr, vbTab)
            addClickableArea(getPointsFromConfig(areaData), areaData(1))
        Next

        ConfigManager.frmMainLeft = Me.Left
        ConfigManager.frmMainTop = Me.Top

        outputBmp = ConfigManager.Images.Item("balloon_user.gif")
        frmInput.BackgroundImage = outputBmp
        frmInput.Width = outputBmp.Width
        frmInput.Height = outputBmp.Height
        ' The input and message box geometry comes from ModelConf strings converted implicitly to
        ' Integer.
        frmInput.txtCommand.Left = ConfigManager.ModelConf.Item("CONF/INPUT_LEFT")
        frmInput.txtCommand.Top = ConfigManager.ModelConf.Item("CONF/INPUT_TOP")
        frmInput.txtCommand.Width = ConfigManager.ModelConf.Item("CONF/INPUT_WIDTH")

        outputBmp = ConfigManager.Images.Item("balloon_model.gif")
        frmOutput.BackgroundImage = outputBmp
        frmOutput.Width = outputBmp.Width
        frmOutput.Height = outputBmp.Height
        frmOutput.txtMessage.Left = ConfigManager.ModelConf.Item("CONF/TXT_LEFT")
        frmOutput.txtMessage.Top = ConfigManager.ModelConf.Item("CONF/TXT_TOP")
        frmOutput.txtMessage.Width = ConfigManager.ModelConf.Item("CONF/TXT_WIDTH")
        frmOutput.txtMessage.Height = ConfigManager.ModelConf.Item("CONF/TXT_HEIGHT")

        ' HIDDEN_MODE "1" hides both balloons. With HIDDEN_MODE "2" and the CMD/設定保存 key, only the
        ' model balloon shows. Otherwise both balloons show.
        If FormHidden = True Then '完全非表示モード　吹き出しを消す
            Util.log("完全非表示モードのため吹き出しを非表示にします", "")
            frmInput.Hide()
            frmOutput.Hide()
        ElseIf MessageKey = "CMD/設定保存" And ConfigManager.AppConf.Item("PREF/HIDDEN_MODE") = "2" Then
            Util.log("吹き出し非表示モードのためモデルの吹き出しのみ表示します", "")
            frmOutput.Show()
        Else
            Util.log("表示モードのため吹き出しを表示します", "")
            frmInput.Show()
            frmOutput.Show()
        End If
        'アイコンの読み込み
        Util.log("アイコンを読み込みます", "")
        ' The icon comes from the folder named by PREF/MODEL under the app path; a missing file
        ' throws out of this method.
        Dim iconpath As String = Util.AppPath() & ConfigManager.AppConf.Item("PREF/MODEL") & "\icon.ico"
        Me.Icon = New Icon(iconpath)
        Me.NotifyIcon1.Icon = Me.Icon

        '表示にアプリ名を反映
        If Trim(ConfigManager.ModelConf.Item("CONF/APPNAME")) <> "" Then
            ' A blank APPNAME keeps the existing title and tray text.
            Me.Text = "IMOUTOMAIN_" + Trim(ConfigManager.ModelConf.Item("CONF/APPNAME"))
            NotifyIcon1.Text = Trim(ConfigManager.ModelConf.Item("CONF/APPNAME"))
        End If
        'フォントまわり
        fontName = ConfigManager.ModelConf.Item("CONF/FONTNAME")
        ' Only the font family comes from CONF/FONTNAME; the size is always 8.
        If ConfigManager.ModelConf.Item("CONF/FONTNAME") <> "" Then
            frmOutput.txtMessage.Font = New Font(fontName, 8)
        End If
        ' All three forms are made topmost, so the balloons stay above other windows along with
        ' the character.
        frmOutput.TopMost = True '最前面に置く
        Me.TopMost = True
        frmInput.TopMost = True
        Util.endOf("frmMain.initModelUI")
    End Sub

    ''' <summary>
    ''' Four bytes with Pack 1 match the Win32 BLENDFUNCTION layout passed to UpdateLayeredWindow.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure BLENDFUNCTION
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure


    ''' <summary>
    ''' Draws srcBitmap as the whole window with per-pixel alpha via UpdateLayeredWindow, which
    ''' takes effect only while WS_EX_LAYERED is set, i.e. outside SimpleMode. The window takes the
    ''' bitmap's size, and FormBackgroundSize records it for getLocation.
    ''' </summary>
    Public Sub setBackground(ByRef srcBitmap As Bitmap)
        Dim screenDC As IntPtr = GetDC(IntPtr.Zero)
        Dim memDC As IntPtr = CreateCompatibleDC(screenDC)
        Dim hBitmap As IntPtr = IntPtr.Zero
        Dim oldBitmap As IntPtr = IntPtr.Zero

        Try
            ' Color.FromArgb(0) is fully transparent black, passed as the background colour for
            ' the GDI bitmap. AC_SRC_ALPHA makes UpdateLayeredWindow use the bitmap's alpha, and
            ' constant alpha 255 adds no extra fade.
            hBitmap = srcBitmap.GetHbitmap(Color.FromArgb(0))
            oldBitmap = SelectObject(memDC, hBitmap)

            Dim blend As New BLENDFUNCTION()
            blend.BlendOp = AC_SRC_OVER
            blend.BlendFlags = 0
            blend.SourceConstantAlpha = 255
            blend.AlphaFormat = AC_SRC_ALPHA

            UpdateLayeredWindow(Me.Handle, screenDC, Me.Location, New Size(srcBitmap.Width, srcBitmap.Height), memDC, New Point(0, 0), 0, blend, ULW_ALPHA)
        Finally
            ' Runs whether or not the update succeeded. The screen DC is released, the original
            ' bitmap is selected back into memDC before the GDI bitmap is deleted, and the memory
            ' DC is deleted last.
            ReleaseDC(IntPtr.Zero, screenDC)
            If hBitmap <> IntPtr.Zero Then
                SelectObject(memDC, oldBitmap)
                DeleteObject(hBitmap)
            End If
            DeleteDC(memDC)
        End Try
        FormBackgroundSize = srcBitmap.Size
    End Sub

    'いもうとを待機状態にする
    Private Sub StyleTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles StyleTimer.Tick
        ' One-shot return to the idle image after a focus or message image, which then hands over
        ' to the blink timer.
        StyleTimer.Enabled = False
        MabatakiTimer.Enabled = True
        Util.log("背景画像を変更します（main.png）", THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Me.setBackground(ConfigManager.Images("main.png"))
        Util.log("背景画像を変更しました（main.png）", THIS + System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    '目パチ
    Private Sub MabatakiTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MabatakiTimer.Tick
        ' When the count reaches 80, shows eyes_closed.png and resets to 0. The next tick makes
        ' the count 1 and restores main.png, so the closed image lasts one tick in every 80.
        MabatakiCounter += 1
        If MabatakiCounter = 80 Then
            Me.setBackground(ConfigManager.Images("eyes_closed.png"))
            MabatakiCounter = 0
        ElseIf MabatakiCounter = 1 Then
            Me.setBackground(ConfigManager.Images("main.png"))
        End If
    End Sub


    ''' <summary>
    ''' Two points make an axis-aligned rectangle from opposite corners, three or more make a
    ''' polygon, and fewer add nothing. A Nothing point array throws on Length and is only logged,
    ''' so that config line adds no area.
    ''' </summary>
    Private Sub addClickableArea(ByVal pts() As Point, ByVal cmd As String)
        Dim gpath As System.Drawing.Drawing2D.GraphicsPath = Nothing
        Dim cnt As Integer
        Dim AnchorPos As Point
        Dim x, y As Integer

        Try
            If pts.Length = 2 Then
                ' Normalises the corners: e.g. (30,50) and (10,20) give top-left (10,20) and size
                ' 20x30.
                If (pts(0).X - pts(1).X) > 0 Then
                    x = pts(1).X
                Else
                    x = pts(0).X
                End If
                If (pts(0).Y - pts(1).Y) > 0 Then
                    y = pts(1).Y
                Else
                    y = pts(0).Y
                End If
                AnchorPos = New Point(x, y)
                gpath = New System.Drawing.Drawing2D.GraphicsPath
                gpath.AddRectangle(New Rectangle(AnchorPos, New Size(Math.Abs(pts(0).X - pts(1).X), Math.Abs(pts(0).Y - pts(1).Y))))
            ElseIf pts.Length > 2 Then

                gpath = New System.Drawing.Drawing2D.GraphicsPath
                gpath.AddPolygon(pts)
            End If
            If gpath IsNot Nothing Then
                If ClickArea Is Nothing Then
                    cnt = -1
                Else
                    cnt = ClickArea.Length - 1
                End If
                ' Grows the array by one and fills the new last slot; cnt is the old upper bound,
                ' or -1 when there was no array.
                ReDim Preserve ClickArea(cnt + 1)
                ClickArea(cnt + 1).Area = New Region(gpath)
                ClickArea(cnt + 1).ExecuteCommand = cmd
            End If

        Catch e As Exception
            Util.log("エリア生成エラー", "")
            Util.log(e.ToString(), "")
        End Try
    End Sub

    ''' <summary>
    ''' Parses the fields from index 2 on and skips fields without a comma; comma parts after the
    ''' first two are ignored. Returns Nothing if any field fails the Int conversion. It also
    ''' returns Nothing if no field had a comma, since p is then never allocated.
    ''' </summary>
    Private Function getPointsFromConfig(ByVal vals() As String) As Point()
        Util.startOf("frmMain.getPointsFromConfig")
        Dim cnt, i As Integer
        Dim pArray() As String
        Dim p() As Point
        For i = 2 To UBound(vals)
            If InStr(vals(i), ",") > 0 Then
                Util.log(vals(i) & vbTab, "")
                pArray = Split(vals(i), ",")
                ReDim Preserve p(cnt)
                Try
                    p(cnt).X = Int(pArray(0))
                    p(cnt).Y = Int(pArray(1))
                    Util.log("(" & CStr(p(cnt).X) & "," & CStr(p(cnt).Y) & ")", "")
                    cnt = cnt + 1
                Catch e As Exception
                    getPointsFromConfig = Nothing
                    Util.log("座標変換に失敗しました", "")
                    Exit Function
                End Try
            End If
        Next
        getPointsFromConfig = p
        Util.endOf("frmMain.getPointsFromConfig")
    End Function


    ''' <summary>
    ''' Reloads after the external process exits. Caching the size and location lets the restart
    ''' keep the anchored corner. The restart uses the CMD/モデル保存 message key, and then the
    ''' HIDDEN_MODE rules are applied.
    ''' </summary>
    Public Sub IMProc_OnExit(ByVal sender As Object, ByVal e As System.EventArgs)
        Util.startOf("frmMain.IMProc_OnExit")
        Util.log("いもうとメーカーの終了を受信しました。再読み込み処理を開始します", "frmMain.IMProc_OnExit")
        AppInitializer.fSizeBefore = AppInitializer.f.Size
        AppInitializer.fLocBefore = AppInitializer.f.Location()
        AppInitializer.reStart(False, False, "CMD/モデル保存")
        If ConfigManager.AppConf.Item("PREF/HIDDEN_MODE") <> "0" Then '表示モードじゃない→とりあえず非表示にする
            frmInput.Hide()
        End If
        Util.log("非表示処理を開始します", "frmMain.IMProc_OnExit")
        If ConfigManager.AppConf.Item("PREF/HIDDEN_MODE") = "2" Then
            Util.log("吹き出し非表示の待ち受けを開始します", "frmMain.IMProc_OnExit")
            ' Waits PREF/HIDDEN_DELAY, then hides both balloons. If doHotkeyAction ran in the
            ' meantime, it set HideCanceled and the balloons stay up.
            Util.wait(Int(ConfigManager.AppConf.Item("PREF/HIDDEN_DELAY")))
            If AppInitializer.f.HideCanceled = False Then
                Util.log("吹き出し非表示の処理を開始します", "frmMain.IMProc_OnExit")
                frmInput.Hide()
                frmOutput.Hide()
            Else
                Util.log("吹き出し非表示はキャンセルされました", "frmMain.IMProc_OnExit")
            End If
        End If
        Util.endOf("frmMain.IMProc_OnExit")
    End Sub

    ''' <summary>
    ''' Win32 payload of WM_COPYDATA; lpData is marshalled from an ANSI string pointer.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        <MarshalAs(UnmanagedType.LPStr)> Public lpData As String
    End Structure

    Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hDC As IntPtr) As IntPtr
    Public Declare Function DeleteDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean
    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean
    Private Declare Function SelectObject Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr

    Private Declare Function GetDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    ''' <summary>
    ''' crKey is passed as 0 and has no effect, because ULW_ALPHA is requested rather than colour
    ''' keying.
    ''' </summary>
    Private Declare Function UpdateLayeredWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal hdcDst As IntPtr, <[In]()> ByRef pptDst As Point, <[In]()> ByRef psize As Size, ByVal hdcSrc As IntPtr, <[In]()> ByRef pptSrc As Point, ByRef crKey As Integer, <[In]()> ByRef pblend As BLENDFUNCTION, ByVal dwFlags As Integer) As Boolean


    ''' <summary>
    ''' WndProc tests these message ids. The modifier flags can be combined in PREF/HOTKEY_MOD, e.g.
    ''' MOD_CONTROL Or MOD_SHIFT = 6.
    ''' </summary>
    Public Const WM_HOTKEY As Integer = &H312
    Public Const WM_COPYDATA As Integer = &H4A
    Public Const MOD_ALT As UInteger = &H1
    Public Const MOD_CONTROL As UInteger = &H2
    Public Const MOD_SHIFT As UInteger = &H4
    Public Const MOD_WIN As UInteger = &H8
    Public Const MOD_NOREPEAT As UInteger = &H4000

    ''' <summary>
    ''' Filled by Register; WndProc compares each incoming WM_HOTKEY lParam with hotKeyLParam.
    ''' </summary>
    Private hotKeyId As Integer
    Private hotKeyModifiers As UInteger
    Private hotKeyKey As UInteger
    Private hotKeyLParam As IntPtr

    Declare Auto Function RegisterHotKey Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As UInteger, ByVal vk As UInteger) As Integer
    Declare Auto Function UnregisterHotKey Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal id As Integer) As Integer

    ''' <summary>
    ''' Read when the window handle is created, so SimpleMode must already be set by then. Model
    ''' mode gets a layered window for setBackground, and both modes lose the border and sizing
    ''' frame.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            If ConfigManager.SimpleMode = False Then
                cp.ExStyle = cp.ExStyle Or WS_EX_LAYERED
            End If

            cp.Style = cp.Style And Not WS_BORDER And Not WS_THICKFRAME
            Return cp
        End Get
    End Property

End Class
