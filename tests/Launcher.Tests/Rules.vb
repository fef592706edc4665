''' <summary>仕事を支える決まりごと</summary>
Public Class Rules

    ''' <summary>登録コマンドを「名前=パス」だけにします（作業フォルダは Work の w/）</summary>
    Private Shared Sub Register(ParamArray entries() As String)
        ' Replaces the whole command list. Each entry is split at "=", and its first two parts
        ' become the name and path; the work folder Work/w/ is where memo.txt is read from
        ' afterwards.
        IO.Directory.CreateDirectory(Work & "w/")
        CommandList = entries.Select(Function(e) New CommandInfo With {.Command = e.Split("="c)(0), .ExecutionPath = e.Split("="c)(1), .WorkDirectory = Work & "w/"}).ToList()
    End Sub

    <Fact>
    Sub 縦棒の分割とEXECARGとアットマーク()
        Run(Sub()
            ' Only the configuration is loaded here; this test never calls Start.
            ConfigManager.init(False)
            Register("A=@memo.sh|<EXECARG>|<EXECARG>", "B=@memo.sh|-a", "C=@memo.sh|[<EXECARG>][<EXECARG_ESC>]", "D=@memo.sh", "E=@memo.sh|-q <EXECARG_ESC>")
            ' 入力もパスも最初の「|」だけで分け、<EXECARG> はすべて（<EXECARG_ESC> は URL エンコードして）置き換え、なければ後ろに足す
            For Each c As String() In {({"A|x|y", "x|y|x|y"}), ({"B|z", "-a z"}), ({"C", "[][]"}), ({"D|q r", "q r"}), ({"E|a b", "-q a+b"})}
                CommandExecuter.execute(c(0))
                Assert.Equal(c(1), Memo(Work & "w/"))
            Next
            ' 登録のないものも先頭の @ だけを extention に展開してシェルで
            Dim reply As ModelData = CommandExecuter.execute("@memo.sh|u v")
            Assert.Equal("u v", Memo())
            Assert.Equal("CMD/コマンド実行", reply.Action)
            ' The expanded path in the reply joins Dir and extention with backslashes.
            Assert.Contains(Dir.TrimEnd("/"c) & "\extention\memo.sh", reply.Message)
            IO.File.Copy(Dir & "extention/memo.sh", Work & "a@b.sh")
            ' An @ that is not the first character is left as it is.
            CommandExecuter.execute(Work & "a@b.sh|at")
            Assert.Equal("at", Memo())
        End Sub)
    End Sub

    <Fact>
    Sub 予約パスは応答だけ()
        Run(Sub()
            ' Removing every CMD/モデル line forces the fallback reply checked below.
            IO.File.WriteAllLines(Dir & "model/model.txt", IO.File.ReadAllLines(Dir & "model/model.txt").Where(Function(l) Not l.StartsWith("CMD/モデル" & vbTab)))
            ConfigManager.init(False)
            For Each c As String() In {({"$TTPC_EXIT", "CMD/終了"}), ({"$TTPC_HIDE", "CMD/非表示"}), ({"$TTPC_EDIT", "CMD/設定"}), ({"$TTPC_CHANGE", "CMD/表示変更"}), ({"$TTPC_MODEL", "CMD/モデル"})}
                Register("r=" & c(0))
                ' Each Register replaces the list, so "r" always names the current reserved path,
                ' and the last loop leaves it at $TTPC_MODEL.
                Assert.Equal(c(1), CommandExecuter.execute("r|x").Action)
            Next
            ' 最後の $TTPC_MODEL は、モデルに CMD/モデル がなくても表示できる応答
            Dim reply As ModelData = CommandExecuter.execute("r")
            Assert.Equal({"CMD/モデル", "main.png", "「CMD/モデル」に対応する応答メッセージが未登録です"}, {reply.Action, reply.Image, reply.Message})
        End Sub)
    End Sub

    <Fact>
    Sub 応答の選び方とARG()
        Run(Sub()
            Add("model/model.txt", "テスト\tsmile.png\t<ARG1>と<ARG2>と<ARG1>\nCMD/画像なし\t\tことば\nみじかい\tmain.png")
            ConfigManager.init(False)
            ' 同じキーの行のどれもが選ばれる
            Dim seen As New HashSet(Of String)
            ' The line is chosen at random, so 300 draws are taken and compared as sorted sets,
            ' which ignores order and duplicate messages.
            For i As Integer = 1 To 300
                seen.Add(getModelData("CMD/FOCUS").Message)
            Next
            Assert.Equal(Lines("CMD/FOCUS").Select(Function(l) l(2)).Distinct().OrderBy(Function(m) m), seen.OrderBy(Function(m) m))
            ' Every <ARG1> is replaced, so "<ARG1>と<ARG2>と<ARG1>" with a and b gives "aとbとa".
            Dim r As ModelData = getModelData("テスト", "a", "b")
            Assert.Equal({"テスト", "smile.png", "aとbとa"}, {r.Action, r.Image, r.Message})
            r = getModelData("ないキー")
            ' An unknown key yields three empty strings rather than Nothing.
            Assert.Equal({"", "", ""}, {r.Action, r.Image, r.Message})
            ' 登録コマンドは CMD/<コマンド>（<ARG1> コマンド、<ARG2> 引数）、絵か文がなければ CMD/コマンド実行
            Register("メモ=@memo.sh|<EXECARG>", "画像なし=true")
            Assert.Equal(Reply("CMD/メモ").Replace("<ARG1>", "メモ").Replace("<ARG2>", "z"), CommandExecuter.execute("メモ|z").Message)
            ' CMD/画像なし has an empty image column, so the generic CMD/コマンド実行 reply is used.
            Assert.Equal("CMD/コマンド実行", CommandExecuter.execute("画像なし").Action)
            ' 文のない行は会話にならない
            Assert.Equal("CMD/エラー", CommandExecuter.execute("みじかい").Action)
        End Sub)
    End Sub

    <Fact>
    Sub 設定の保存と読み込み()
        Run(Sub()
            ConfigManager.init(False)
            ' An Integer, and a string with a space and a backslash, must survive a save and
            ' reload unchanged; the empty DCLICK_ACTION must keep its key.
            AppConf("PREF/LEFT") = -12
            AppConf("PREF/あたらしい") = "a b\c"
            Dim dump = Function() AppConf.Keys.Cast(Of String)().OrderBy(Function(k) k).Select(Function(k) k & "=" & CStr(AppConf(k))).ToList()
            Dim before = dump()
            Assert.Contains("PREF/DCLICK_ACTION=", before)
            saveAppConfig()
            ConfigManager.init(False)
            Assert.Equal(before, dump())
        End Sub)
    End Sub

    <Fact>
    Sub 表示形態は初回だけ設定から()
        Run(Sub()
            Add("setting.txt", "PREF/STYLE\t1")
            ConfigManager.init(False)
            Assert.True(SimpleMode)
            Assert.Equal(Conf("CONF/UBAL_TOP", "model_simple"), CInt(ModelConf("CONF/UBAL_TOP")))
            Add("setting.txt", "PREF/STYLE\t0")
            ' Without True, the later STYLE 0 line is ignored and simple mode remains.
            ConfigManager.init(False)
            Assert.True(SimpleMode)
            ' Each init(True) here flips the style, and ModelConf follows the matching model
            ' folder.
            ConfigManager.init(True)
            Assert.False(SimpleMode)
            Assert.Equal(Conf("CONF/UBAL_TOP"), CInt(ModelConf("CONF/UBAL_TOP")))
            ConfigManager.init(True)
            Assert.True(SimpleMode)
        End Sub)
    End Sub

    <Fact>
    Sub クリック範囲の当たり判定()
        Run(Sub()
            ' AREA/r lists its corners reversed. AREA/p is the triangle (2000,2000), (2100,2000),
            ' (2000,2100). AREA/b ends with "|".
            Add("model/model.txt", "AREA/r\tt1\t1100,1100\t1000,1000\nAREA/p\tt2\t2000,2000\t2100,2000\t2000,2100\nAREA/b\tt1|\t3000,3000\t3100,3100\nt1\tmain.png\tT1\nt2\tmain.png\tT2\ndc\tmain.png\tDC")
            Start("PREF/DCLICK_ACTION\tdc")
            ' 2 点は向きによらず四角、3 点からは多角形、「|」で終わる範囲はダブルクリックでは使わない
            For Each c As Object() In {({1010, 1090, "T1"}), ({1200, 1050, "DC"}), ({2010, 2080, "T2"}), ({2080, 2080, "DC"}), ({3050, 3050, "DC"})}
                DoubleClick(CInt(c(0)), CInt(c(1)))
                Assert.Equal(c(2), Said())
            Next
        End Sub)
    End Sub
End Class
