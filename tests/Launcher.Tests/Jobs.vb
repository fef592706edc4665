''' <summary>ランチャーの仕事ひとつにテストひとつ。プログラムと同じつなぎ方で動かします。</summary>
Public Class Jobs

    <Fact>
    Sub モデルモードで起動()
        Run(Sub()
            ' LEFT 120 and TOP 80 are appended after the defaults, so they win.
            Start("PREF/LEFT\t120\nPREF/TOP\t80")
            Assert.True(F.Visible And Input.Visible And Output.Visible And F.NotifyIcon1.Visible)
            Assert.Equal(New Point(120, 80), F.Location)
            ' Balloon positions are the character position plus the model's CONF offsets; the text
            ' box position is relative to its balloon, so it uses only the INPUT offsets.
            Assert.Equal(New Point(120 + Conf("CONF/UBAL_LEFT"), 80 + Conf("CONF/UBAL_TOP")), Input.Location)
            Assert.Equal(New Point(120 + Conf("CONF/MBAL_LEFT"), 80 + Conf("CONF/MBAL_TOP")), Output.Location)
            Assert.Equal(New Point(Conf("CONF/INPUT_LEFT"), Conf("CONF/INPUT_TOP")), Input.txtCommand.Location)
            ' StyleTimer で main.png に戻り、MabatakiTimer でまばたき
            Tag()
            ' A short StyleTimer interval lets the return to main.png happen well inside the
            ' 10-second wait.
            F.StyleTimer.Interval = 20
            Assert.True(Until(Function() F.MabatakiTimer.Enabled And Shown() = "main.png"))
            ' With the counter set directly, the test then expects the closed-eye image followed
            ' by main.png again.
            F.MabatakiCounter = 75
            Assert.True(Until(Function() Shown() = "eyes_closed.png"))
            Assert.True(Until(Function() Shown() = "main.png"))
            ' HIDDEN_MODE 1：コマンドのあとは全部隠れる／2：少し待って吹き出しだけ隠れる
            Start("PREF/HIDDEN_MODE\t1")
            Say("ありがとう")
            Assert.False(F.Visible Or Input.Visible Or Output.Visible)
            Start("PREF/HIDDEN_MODE\t2\nPREF/HIDDEN_DELAY\t200")
            Say("ありがとう")
            Assert.True(F.Visible)
            Assert.False(Input.Visible Or Output.Visible)
        End Sub)
    End Sub

    <Fact>
    Sub シンプルモードで起動()
        Run(Sub()
            ' The third argument registers 書く with the @-prefixed memo.sh and no work folder, so
            ' memo.txt lands in Work.
            Start("PREF/STYLE\t1", "書く\t@memo.sh")
            Assert.True(SimpleMode And F.Visible And F.txtCommand.Visible)
            Assert.False(Input.Visible Or Output.Visible)
            Assert.Equal(New Point(Conf("CONF/INPUT_LEFT", "model_simple"), Conf("CONF/INPUT_TOP", "model_simple")), F.txtCommand.Location)
            Assert.Equal(Images("main.png").Size, F.Size)
            ' The text after the first "|" is passed as the argument, and the box is expected to
            ' be empty afterwards.
            Type(F.txtCommand, "書く|シンプル")
            Assert.Equal("シンプル", Memo())
            Assert.Equal("", F.txtCommand.Text)
            ' コマンド欄へのドロップで設定画面
            Invoke(F, "txtCommand_DragDrop", F.txtCommand, Drop(0, 0, "/bin/ls"))
            Assert.True(Config.Visible)
            Assert.Equal({"/bin/ls", "あたらしいコマンド"}, {Config.txtExecutionPath.Text, Config.txtCommand.Text})
        End Sub)
    End Sub

    <Fact>
    Sub 登録コマンド()
        Run(Sub()
            ' The first entry's path carries "-a <EXECARG>", so "書く|b c" gives "-a b c". Its third
            ' column makes Work the work folder; the second entry points at a path that cannot
            ' run.
            Start(, "書く\t@memo.sh|-a <EXECARG>\t" & Work & "\n壊れ\t/nonexistent/x")
            Say("書く|b c")
            Assert.Equal("-a b c", Memo())
            Assert.Equal(Reply("CMD/コマンド実行").Replace("<ARG1>", "書く"), Said())
            Say("壊れ")
            Assert.Single(Dialogs)
            ' After the failure, the input box is refilled with the text prefixed by "?".
            Assert.Equal("?壊れ", Input.txtCommand.Text)
        End Sub)
    End Sub

    <Fact>
    Sub 検索()
        Run(Sub()
            Start()
            ' Spaces become "+" and "&" becomes "%26". The full-width ？ in the second case also
            ' starts a search, and the non-ASCII query comes out as lowercase UTF-8 percent
            ' escapes.
            Dim url As String = Trim(AppConf("PREF/GOOGLE_URL"))
            Assert.Equal(url & "a+b%26c" & vbLf, Printed(Sub() Say("?a b&c")))
            Assert.Equal(Reply("CMD/SEARCH").Replace("<ARG1>", "a b&c"), Said())
            Assert.Equal(url & "%e3%81%ad%e3%81%93" & vbLf, Printed(Sub() Say("？ねこ")))
        End Sub)
    End Sub

    <Fact>
    Sub URL()
        Run(Sub()
            Start()
            ' The URL with a space is expected to come out unchanged.
            For Each url As String In {"https://example.com/?q=1", "http://example.com/a b"}
                Assert.Equal(url & vbLf, Printed(Sub() Say(url)))
                Assert.Equal(Reply("CMD/URL").Replace("<ARG1>", url), Said())
            Next
        End Sub)
    End Sub

    <Fact>
    Sub 会話()
        Run(Sub()
            ' The model line is added before Start so it is loaded; its columns are key, image,
            ' then message.
            Add("model/model.txt", "ねえ\teyes_closed.png\tなあに")
            Start()
            Tag()
            Say("ねえ")
            Assert.Equal("なあに", Said())
            Assert.Equal("eyes_closed.png", Shown())
        End Sub)
    End Sub

    <Fact>
    Sub そのほかはシェルで()
        Run(Sub()
            Start()
            ' An unregistered word goes to the shell: "true" succeeds silently, while an unknown
            ' program raises exactly one dialog.
            Say("true")
            Assert.Equal(Reply("CMD/コマンド実行").Replace("<ARG1>", "true"), Said())
            Assert.Empty(Dialogs)
            Say("no-such-program")
            ' Only the part of the error reply before its first "<" placeholder is compared.
            Assert.Contains(Reply("CMD/エラー").Split("<"c)(0), Dialogs.Single())
            Assert.Equal("?no-such-program", Input.txtCommand.Text)
        End Sub)
    End Sub

    <Fact>
    Sub 予約コマンド()
        Run(Sub()
            Start()
            ' Cmd looks up the names the stock command.txt gives to the reserved paths.
            Say(Cmd("$TTPC_HIDE"))
            Assert.False(F.Visible Or Input.Visible Or Output.Visible)
            Say(Cmd("$TTPC_EDIT"))
            Assert.True(Config.Visible)
            ' いもうとメーカーが終わると読み直して「モデル保存」の応答
            Say(Cmd("$TTPC_MODEL"))
            ' The reply comes after the maker finishes, so it is polled rather than checked at
            ' once.
            Assert.True(Until(Function() Said() = Reply("CMD/モデル保存") And Output.Visible))
            ' 表示切替は位置を保ったまま行き来する
            F.Location = New Point(150, 60)
            Say(Cmd("$TTPC_CHANGE"))
            Assert.True(SimpleMode And F.txtCommand.Visible)
            Assert.Equal(New Point(150, 60), F.Location)
            Type(F.txtCommand, Cmd("$TTPC_MODEL"))
            ' Exact equality also proves no earlier step in this test raised a dialog.
            Assert.Equal({"この機能はシンプルモードでは利用できません"}, Dialogs)
            Type(F.txtCommand, Cmd("$TTPC_CHANGE"))
            Assert.False(SimpleMode)
            Assert.Equal(New Point(150, 60), F.Location)
            Assert.True(Input.Visible)
        End Sub)
    End Sub

    ''' <summary>終了は End でプロセスごと終わるので、出力フォルダの写しで exe を動かし xdotool で操作（ドラッグで移動も）</summary>
    <Fact>
    Sub 終了で形と位置を保存()
        Run(Sub()
            Dim app As String = Work & "app/"
            ' The copied folder is what the real process runs from. app does not exist yet, so cp
            ' creates it with the contents of Dir.
            Process.Start("cp", "-r " & Dir & " " & app).WaitForExit()
            ' A lone LF after each value relies on the copied file already ending with a line
            ' break.
            IO.File.AppendAllText(app & "setting.txt", String.Format("PREF/STYLE{0}0{1}PREF/LEFT{0}100{1}PREF/TOP{0}100{1}", vbTab, vbLf))
            IO.File.AppendAllText(app & "command.txt", String.Format("bye{0}$TTPC_EXIT{1}chg{0}$TTPC_CHANGE{1}", vbTab, vbLf))
            ' 自分だけの Xvfb で
            Dim x As Process = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim display As String = ":" & x.StandardOutput.ReadLine()
            Dim start = Function(file As String, args As String)
                Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = app}
                info.EnvironmentVariables("DISPLAY") = display
                Return Process.Start(info)
            End Function
            ' Each xdotool call is given at most 20 seconds.
            Dim xdo = Sub(args As String) start("xdotool", args).WaitForExit(20000)
            Try
                Dim p As Process = start("mono", "ImoutoLauncher.exe")
                ' --sync blocks until a window named IMOUTOMAIN exists; the sleep gives it time to
                ' finish laying out.
                xdo("search --sync --name IMOUTOMAIN")
                Threading.Thread.Sleep(1500)
                ' キャラクターを (30, 20) ずらし、吹き出しの入力欄で表示切替、シンプルの窓で終了
                xdo("mousemove 150 150 mousedown 1 mousemove 165 160 mousemove 180 170 mouseup 1")
                Threading.Thread.Sleep(500)
                ' 135 and 125 are the moved position (130,120) plus 5, which lands inside the
                ' balloon's text box; typing chg there switches to simple mode.
                xdo(String.Format("mousemove {0} {1} click 1 type chg", 135 + Conf("CONF/UBAL_LEFT") + Conf("CONF/INPUT_LEFT"), 125 + Conf("CONF/UBAL_TOP") + Conf("CONF/INPUT_TOP")))
                xdo("key Return")
                Threading.Thread.Sleep(1500)
                xdo(String.Format("mousemove {0} {1} click 1 type bye", 135 + Conf("CONF/INPUT_LEFT", "model_simple"), 125 + Conf("CONF/INPUT_TOP", "model_simple")))
                xdo("key Return")
                ' If the process does not end within 10 seconds it is killed, and the unchanged
                ' settings then fail the assertion.
                If Not p.WaitForExit(10000) Then p.Kill()
            Finally
                ' Xvfb is killed even when a step above throws.
                Process.Start("kill", CStr(x.Id)).WaitForExit()
            End Try
            Dim saved As String() = IO.File.ReadAllLines(app & "setting.txt")
            ' STYLE 1 comes from the switch, and LEFT 130 and TOP 120 from the drag. Single also
            ' requires the save to have replaced each key's line rather than appended another.
            Assert.Equal({"1", "130", "120"}, {"STYLE", "LEFT", "TOP"}.Select(Function(k) saved.Single(Function(l) l.StartsWith("PREF/" & k & vbTab)).Split(CChar(vbTab))(1)))
        End Sub)
    End Sub

    <Fact>
    Sub 設定画面()
        Run(Sub()
            Start()
            Dim n As Integer = CommandList.Count
            ' With two files dropped and nothing selected yet, only adding is possible.
            Invoke(Input, "txtCommand_DragDrop", Input.txtCommand, Drop(0, 0, "/bin/ls", "/bin/cat"))
            Assert.True(Config.Visible And Not Config.cmdEdit.Enabled And Not Config.cmdHR.Enabled And Not Config.cmdDelete.Enabled)
            Assert.Equal("あたらしいコマンド", Config.txtCommand.Text)
            ' 追加、名前の変更、その下に区切り線、先頭を削除して保存
            Config.cmdAdd.PerformClick()
            Config.txtCommand.Text = "ls2"
            Config.cmdEdit.PerformClick()
            Config.cmdHR.PerformClick()
            Config.lstCommand.SelectedIndex = 0
            Config.cmdDelete.PerformClick()
            Config.cmdSave.PerformClick()
            Dim saved() As String = IO.File.ReadAllLines(Dir & "command.txt")
            ' Two entries are added and one is deleted, so n + 1 lines remain, and the last two
            ' are the renamed command and the separator with empty trailing columns.
            Assert.Equal(n + 1, saved.Length)
            Assert.Equal({"ls2" & vbTab & "/bin/ls" & vbTab & vbTab, "[区切り線]" & vbTab & vbTab & vbTab}, saved.Skip(n - 1))
            Assert.Equal(Reply("CMD/設定保存"), Said())
            ' The in-memory list is updated along with the file.
            Assert.Equal("ls2", CommandList(n - 1).Command)
        End Sub)
    End Sub

    <Fact>
    Sub 右クリックメニュー()
        Run(Sub()
            ' The three entries exercise an @ command with an argument and work folder, a URL, and
            ' a folder path, the last two for their icons.
            Start(, "押す\t@memo.sh|menu\t" & Work & "\nweb\thttps://example.com/\nフォルダ\t/tmp")
            Dim menu As ContextMenuStrip = F.ContextMenuStrip1
            Assert.Same(menu, F.ContextMenuStrip)
            Assert.Same(menu, F.NotifyIcon1.ContextMenuStrip)
            Dim items = menu.Items.Cast(Of ToolStripItem)()
            ' Menu items follow CommandList minus DontShow "Yes" entries, in order, with
            ' separators shown as "-".
            Dim expected = CommandList.Where(Function(c) c.DontShow <> "Yes").Select(Function(c) If(c.Command = "[区切り線]", "-", c.Command))
            Assert.Equal(expected, items.Take(expected.Count).Select(Function(i) If(TypeOf i Is ToolStripSeparator, "-", i.Text)))
            For Each kind As String() In {({"$TTPC_EXIT", "QuitIcon"}), ({"$TTPC_HIDE", "HideIcon"}), ({"$TTPC_EDIT", "EditIcon"}), ({"$TTPC_MODEL", "MakerIcon"}), ({"$TTPC_CHANGE", "ChangeIcon"}), ({"https://example.com/", "InternetIcon"}), ({"/tmp", "FolderIcon"})}
                ' Icons are compared by reference against the form's own image fields.
                Assert.Same(Value(F, kind(1)), items.First(Function(i) i.Text = Cmd(kind(0))).Image)
            Next
            items.First(Function(i) i.Text = "押す").PerformClick()
            Assert.Equal("menu", Memo())
            ' スタートメニュー（Mono では Programs フォルダが空なので、作ったフォルダで）
            IO.Directory.CreateDirectory(Work & "s/ゲーム")
            IO.File.Copy(Dir & "extention/memo.sh", Work & "s/ゲーム/a.sh")
            ' The private usp field is pointed at the made folder, and init rebuilds the menu with
            ' a start entry first.
            GetType(frmMain).GetField("usp", ANY).SetValue(F, Work & "s")
            AppConf("PREF/STARTBUTTON") = "0"
            F.init()
            Dim game = CType(CType(menu.Items(0), ToolStripMenuItem).DropDownItems(0), ToolStripMenuItem)
            ' The submenu is named after the folder, and the item after the file without its
            ' extension.
            Assert.Equal({"スタート", "ゲーム", "a"}, {menu.Items(0).Text, game.Text, game.DropDownItems(0).Text})
            game.DropDownItems(0).PerformClick()
            Assert.Equal("", Memo())
        End Sub)
    End Sub

    <Fact>
    Sub ホットキーとトレイ()
        Run(Sub()
            Start()
            Tag()
            ' The hotkey lParam carries the key in the high 16 bits and the modifiers in the low
            ' bits; adding 1 changes the modifiers, so that message must be ignored.
            Dim hotkey As New IntPtr(CInt(AppConf("PREF/HOTKEY_KEY")) << 16 Or CInt(AppConf("PREF/HOTKEY_MOD")))
            Dim tray = Sub() Invoke(F, "NotifyIcon1_MouseUp", F.NotifyIcon1, Mouse(0, 0))
            ' 出ていれば CMD/FOCUS の応答つき、入力欄にフォーカスがあればもう一度で隠れる（TOGGLE 1）
            Dim toggled = Sub(action As Action)
                action()
                Assert.True(F.Visible And Input.Visible And Output.Visible)
                Assert.Equal(Lines("CMD/FOCUS").First(Function(l) l(2) = Said())(1), Shown())
                Assert.True(Until(Function() Input.txtCommand.Focused))
                action()
                Assert.False(Input.Visible Or Output.Visible)
            End Sub
            Say(Cmd("$TTPC_HIDE"))
            Send(frmMain.WM_HOTKEY, hotkey + 1)
            Assert.False(Input.Visible)
            toggled(Sub() Send(frmMain.WM_HOTKEY, hotkey))
            toggled(tray)
            ' Showing the window by tray and then closing it with Escape must leave the toggle
            ' working as before.
            tray()
            Say("x", Keys.Escape)
            toggled(tray)
            Start("PREF/STYLE\t1")
            ' In simple mode Escape hides the character, and the tray icon then shows and hides
            ' it.
            Type(F.txtCommand, "x", Keys.Escape)
            tray()
            Assert.True(F.Visible)
            Assert.True(Until(Function() F.txtCommand.Focused))
            tray()
            Assert.False(F.Visible)
        End Sub)
    End Sub

    <Fact>
    Sub ほかのプログラムからのメッセージ()
        Run(Sub()
            Start()
            Dim copyData = Sub(text As String)
                ' cbData counts one extra character for the terminator; the structure is
                ' marshalled to unmanaged memory and its pointer sent as lParam.
                Dim cds As New frmMain.COPYDATASTRUCT With {.cbData = text.Length + 1, .lpData = text}
                Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
                Marshal.StructureToPtr(cds, ptr, False)
                Send(frmMain.WM_COPYDATA, ptr)
            End Sub
            Say(Cmd("$TTPC_HIDE"))
            ' A message received while hidden brings back the character and the output balloon
            ' with the reply.
            copyData("ありがとう")
            Assert.Equal(Reply("ありがとう"), Said())
            Assert.True(F.Visible And Output.Visible)
            Say(Cmd("$TTPC_HIDE"))
            copyData("$TTPC_FOCUS")
            Assert.Contains(Said(), Lines("CMD/FOCUS").Select(Function(l) l(2)))
            Assert.True(Input.Visible)
            Start("PREF/STYLE\t1", "書く\t@memo.sh")
            ' In simple mode a received command runs, but no output balloon appears.
            copyData("書く|simple")
            Assert.Equal("simple", Memo())
            Assert.False(Output.Visible)
        End Sub)
    End Sub

    <Fact>
    Sub ダブルクリック()
        Run(Sub()
            ' The area spans (1000,1000) to (1100,1100) in form coordinates, so a double click at
            ' (1050,1050) falls inside it and runs ありがとう.
            Add("model/model.txt", "AREA/t\tありがとう\t1000,1000\t1100,1100")
            Start()
            DoubleClick(1050, 1050)
            Assert.Equal(Reply("ありがとう"), Said())
            ' 範囲の外は DCLICK_ACTION、それもなければ $TTPC_EDIT のコマンド
            AppConf("PREF/DCLICK_ACTION") = "?dc"
            ' The ?dc action searches, and Printed just swallows the URL it prints.
            Printed(Sub() DoubleClick(5000, 5000))
            Assert.Equal(Reply("CMD/SEARCH").Replace("<ARG1>", "dc"), Said())
            AppConf("PREF/DCLICK_ACTION") = ""
            Assert.False(Config.Visible)
            DoubleClick(5000, 5000)
            Assert.True(Config.Visible)
        End Sub)
    End Sub

    <Fact>
    Sub キャラクターへのドロップ()
        Run(Sub()
            Add("model/model.txt", "AREA/d\t書く|\t1000,1000\t1100,1100\nAREA/e\tありがとう\t2000,2000\t2100,2100")
            Start(, "書く\t@memo.sh\t" & Work)
            ' 「|」で終わらない範囲へのドロップはなにもしない
            Invoke(F, "frmMain_DragDrop", F, Drop(F.Left + 2050, F.Top + 2050, "/tmp/x"))
            Assert.Empty(Dialogs)
            Invoke(F, "frmMain_DragDrop", F, Drop(F.Left + 1050, F.Top + 1050, "/tmp/a  b", "/tmp/c"))
            ' Paths are joined with one space, and the double space inside the first path is kept.
            Assert.Equal("/tmp/a  b /tmp/c", Memo())
        End Sub)
    End Sub

    <Fact>
    Sub ドラッグで移動()
        Run(Sub()
            Start()
            Dim at As Point = F.Location
            ' The pointer moves from (10,10) to (40,30), so the character and both balloons shift
            ' by (30,20).
            Invoke(F, "frmMain_MouseDown", F, Mouse(10, 10))
            Invoke(F, "frmMain_MouseMove", F, Mouse(40, 30))
            at.Offset(30, 20)
            Assert.Equal(at, F.Location)
            Assert.Equal(New Point(at.X + Conf("CONF/UBAL_LEFT"), at.Y + Conf("CONF/UBAL_TOP")), Input.Location)
            Assert.Equal(New Point(at.X + Conf("CONF/MBAL_LEFT"), at.Y + Conf("CONF/MBAL_TOP")), Output.Location)
        End Sub)
    End Sub

    <Fact>
    Sub キー操作と補完()
        Run(Sub()
            Start()
            ' The completion list is the command names in order, minus separators.
            Assert.Equal(CommandList.Select(Function(c) c.Command).Where(Function(c) c <> "[区切り線]"), Input.txtCommand.AutoCompleteCustomSource.Cast(Of String)())
            Say("")
            Assert.Empty(Dialogs)
            ' Esc：ESCAPE_ACTION 2 はそのまま、1 は吹き出しを、ほかはキャラクターも隠す
            For Each c As String() In {({"2", "111"}), ({"1", "100"}), ({"0", "000"})}
                AppConf("PREF/ESCAPE_ACTION") = c(0)
                F.Show() : Input.Show() : Output.Show()
                Say("x", Keys.Escape)
                ' The visibility of F, Input and Output is written as three digits; for example
                ' "100" means only the character stays.
                Assert.Equal(c(1), String.Concat({F, Input, Output}.Select(Function(w) If(w.Visible, "1", "0"))))
                Assert.Equal("", Input.txtCommand.Text)
            Next
            Start("PREF/STYLE\t1")
            Type(F.txtCommand, "x", Keys.Escape)
            Assert.False(F.Visible)
        End Sub)
    End Sub

    <Fact>
    Sub デバッグログ()
        Run(Sub()
            Start("PREF/DEBUG_MODE\t1")
            Say("ありがとう")
            ' Debug mode writes to debug.txt in Dir, not in Work.
            Assert.Contains("CommandExecuter.execute", IO.File.ReadAllText(Dir & "debug.txt"))
            Start("PREF/DEBUG_MODE\t0")
            ' The file from the previous launch is removed so the check below only sees this
            ' launch.
            IO.File.Delete(Dir & "debug.txt")
            Say("ありがとう")
            Assert.False(IO.File.Exists(Dir & "debug.txt"))
        End Sub)
    End Sub
End Class
