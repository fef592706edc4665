''' <summary>ジョブが頼る決まりごと</summary>
Public Class Rules
    Inherits AppTests

    ''' <summary>
    ''' Runs once before these tests; in-process calls read the config through AppPath(), beside the
    ''' loaded imoutwit.exe.
    ''' </summary>
    Shared Sub New()
        ' プロセス内で AppMain を使う: 設定ファイルは読み込まれた imoutwit.exe の横
        File.Copy(Shipped, AppPath() & "imoutwit.txt", True)
    End Sub

    <Fact> Sub ConfigRoundTripWithCrypter()
        ' 同梱の設定はトークンが空なので復号できず、初回は認証へ
        Assert.False(loadConfig())
        Assert.Equal("430", AppConf("PREF/FORM_HEIGHT"))
        AppConf("PREF/TOKEN_KEY") = "key"
        AppConf("PREF/TOKEN_SECRET") = "secret"
        Assert.True(saveConfig())
        Dim Saved As String = File.ReadAllText(AppPath() & "imoutwit.txt", SJIS)
        ' The saved file starts with a header and the encrypted key, not the plain text.
        Assert.StartsWith("#認証情報（暗号化済み）" & vbCrLf & "PREF/TOKEN_KEY" & vbTab & Enc("key") & vbCrLf, Saved)
        AppConf.Clear()
        Assert.True(loadConfig())
        ' Reloading decrypts both values and keeps the other shipped settings.
        Assert.Equal({"key", "secret", "300", "140"}, {AppConf("PREF/TOKEN_KEY"), AppConf("PREF/TOKEN_SECRET"), AppConf("PREF/FORM_WIDTH"), AppConf("PREF/ID_COLW")})
    End Sub

    <Fact> Sub BadCountOrIdFallsBack()
        ' 件数20, 開始IDなし
        Dim Out As String = Imoutwit(NewApp(25), "/h", "many", "x")
        ' "many" and "x" are not numbers, so the default 20 applies; the output ends with a
        ' newline, so Split gives one extra empty element, hence minus 1.
        Assert.Equal(20, Split(Out, vbNewLine).Length - 1)
        Assert.StartsWith("25" & vbTab, Out)
    End Sub

    <Fact> Sub Limits140()
        Dim Dir As String = NewApp(1)
        Imoutwit(Dir, New String("y"c, 141))
        Imoutwit(Dir, "")
        ' "@u1 " + 本文 + " " で141文字
        Imoutwit(Dir, "/re", "1", New String("y"c, 136))
        Assert.Single(Store(Dir, "statuses.txt"))
    End Sub

    <Fact> Sub SetTimeLineFieldOrder()
        ' getHomeTimeline の行が 名前 | 本文 | ID の行になり、4項目に満たない行は飛ばす
        Dim Dir As String = NewApp(2)
        ' In-process calls don't go through Start, so the store folder is set here.
        Environment.SetEnvironmentVariable("TWITTERVB2_STORE", Path.Combine(Dir, "st"))
        AppConf = New Hashtable From {{"PREF/TOKEN_KEY", "tok"}, {"PREF/TOKEN_SECRET", "sec"}}
        authenticate(True)
        Dim f As New frmTimeLine()
        ' The added "a<TAB>b<TAB>c" line has three fields and is skipped, leaving only status 2.
        f.setTimeLine(getHomeTimeline(1) & "a" & vbTab & "b" & vbTab & "c")
        Assert.Equal({"u2", "hello 2", "2"}, f.lvTimeLine.Items.Cast(Of ListViewItem)().Single().SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))
    End Sub

    <Fact> Sub FailedSearchIsEmpty()
        ' 発行していないトークンでは検索に失敗し、結果は空
        Environment.SetEnvironmentVariable("TWITTERVB2_STORE", Path.Combine(NewApp(2), "st"))
        ' "old" is not in tokens.txt, so each stub call throws.
        AppConf = New Hashtable From {{"PREF/TOKEN_KEY", "old"}, {"PREF/TOKEN_SECRET", "sec"}}
        authenticate(True)
        Assert.Equal("", getSearchTimeLine("hello"))
    End Sub
End Class
