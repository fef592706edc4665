''' <summary>いもうとぅいっとの仕事ひとつにテストひとつ。imoutwit.exe をオプション付きで動かし、標準出力・クリップボード・ストアを見る</summary>
Public Class Jobs
    Inherits AppTests

    ''' <summary>/h の1行: ID, ローカル時刻, スクリーンネーム, 本文</summary>
    Private Function Line(ByVal i As Integer) As String
        ' Expected /h line for status i as NewApp writes it, with second i converted to local
        ' time, e.g. Line(3) is "3", that time, "u3" and "hello 3" joined by tabs.
        Return i & vbTab & New DateTime(2026, 12, 1, 0, 0, i, DateTimeKind.Utc).ToLocalTime().ToString() & vbTab & "u" & i & vbTab & "hello " & i & vbNewLine
    End Function

    <Fact> Sub SignIn()
        ' No statuses and no saved token, so the program starts in the sign-in dialog.
        Dim Dir As String = NewApp(0, False)
        Dim p As Process = Start(Dir, "mono", "imoutwit.exe")
        Dim Pin1 As String = p.StandardOutput.ReadLine()
        ' 空のPIN: もう一度ページを開く(はい) → 新しいPIN
        Win("^Twitter", "key Return")
        Win("^imoutwit$", "key Return")
        Assert.NotEqual(Pin1, p.StandardOutput.ReadLine())
        ' 古いPINは通らない
        Win("^Twitter", "mousemove --window WIN 150 80 click 1 type " & Pin1.Substring(5))
        Win("^Twitter", "key Return")
        Win("^imoutwit$", "key Return")
        Finish(p)
        ' A failed sign-in leaves the saved token key empty.
        Assert.Contains("PREF/TOKEN_KEY" & vbTab & vbCrLf, Conf(Dir))
        ' Esc で終わる
        p = Start(Dir, "mono", "imoutwit.exe")
        Win("^Twitter", "key Escape")
        Finish(p)
        Assert.Equal(0, p.ExitCode)
        ' 正しいPIN: トークンが暗号化されて保存され、次からは認証済み
        p = Start(Dir, "mono", "imoutwit.exe")
        Win("^Twitter", "mousemove --window WIN 150 80 click 1 type " & p.StandardOutput.ReadLine().Substring(5))
        Win("^Twitter", "key Return")
        Win("^imoutwit$", "key Return")
        Finish(p)
        ' Splits the config at CRLF, finds the TOKEN_KEY line and takes its encrypted second
        ' field.
        Dim Saved As String = Conf(Dir).Split({vbCrLf}, 0).First(Function(l) l.StartsWith("PREF/TOKEN_KEY")).Split(CChar(vbTab))(1)
        ' Row 0 of tokens.txt is the "tok" row from NewApp, so row 1 is the token just issued.
        Assert.Equal(Crypter.DecryptString(Saved, "YOUR_ENCRYPT_PASS"), Store(Dir, "tokens.txt")(1).Split(CChar(vbTab))(0))
        ' ValidatePIN records the current user name as the token's owner.
        Assert.EndsWith(vbTab & Environment.UserName, Store(Dir, "tokens.txt")(1))
        ' Words given as separate arguments are posted joined by a space.
        Imoutwit(Dir, "signed", "in")
        Assert.EndsWith(vbTab & "signed in", Store(Dir, "statuses.txt").Last())
    End Sub

    <Fact> Sub TimelineToStdout()
        ' With 25 statuses, "/h 3 20" takes the three newest with IDs above 20: 25, 24 and 23.
        Assert.Equal(Line(25) & Line(24) & Line(23), Imoutwit(NewApp(25), "/h", "3", "20"))
        ' トークンが使えなくなっていれば取得に失敗し、なにも出さない
        Dim Dir As String = NewApp(1)
        ' Without tokens.txt, signedInUser throws in the stub.
        File.Delete(Path.Combine(Dir, "st", "tokens.txt"))
        Assert.Equal("", Imoutwit(Dir, "/h"))
    End Sub

    <Fact> Sub TimelineToClipboard()
        ' /hc は Clipboard.SetText の直後に End する。Mono は自分のメッセージループの中でしか
        ' クリップボードを渡さないので、同じ Main を csharp の中で動かし、終了時に X のクリップボードから読む
        Dim Dir As String = NewApp(25)
        Dim Out As String = Finish(Start(Dir, "csharp", "-r:System.Windows.Forms.dll", "-e",
            "AppDomain.CurrentDomain.ProcessExit += (s, e) => Console.Write(""CLIP:"" + System.Windows.Forms.Clipboard.GetText()); " &
            "System.Reflection.Assembly.LoadFrom(""imoutwit.exe"").EntryPoint.Invoke(null, new object[] { new[] { ""/hc"", ""2"" } });"))
        Assert.Equal("CLIP:" & Line(25) & Line(24), Out)
        ' 開始IDより新しいつぶやきがなければ空のまま落ちずに終わる
        Dim p As Process = Start(Dir, "mono", "imoutwit.exe", "/hc", "2", "25")
        Finish(p)
        Assert.Equal(0, p.ExitCode)
    End Sub

    <Fact> Sub Reply()
        Dim Dir As String = NewApp(25)
        Imoutwit(Dir, "/re", "24", "hi", "there")
        ' The new ID is 25 + 1 = 26, the reply target is 24, and the text "@u24 hi there " keeps a
        ' trailing space.
        Assert.Matches("^26\t.*\talice\t24\t@u24 hi there $", Store(Dir, "statuses.txt").Last())
    End Sub

    <Fact> Sub FavouriteAndRetweet()
        Dim Dir As String = NewApp(25)
        Imoutwit(Dir, "/f", "3")
        Imoutwit(Dir, "/rt", "4")
        Imoutwit(Dir, "/frt", "5")
        ' /f only favourites, /rt only retweets and /frt does both, so favourites hold 3 and 5 and
        ' the retweets are of 4 and 5.
        Assert.Equal({"alice" & vbTab & "3", "alice" & vbTab & "5"}, Store(Dir, "favorites.txt"))
        Assert.Equal({"RT @u4: hello 4", "RT @u5: hello 5"}, Store(Dir, "statuses.txt").Skip(25).Select(Function(l) l.Split(CChar(vbTab))(4)))
    End Sub

    <Fact> Sub Post()
        ' 語はスペースでつながり、ちょうど140文字まで投稿される
        Dim Dir As String = NewApp(0)
        Imoutwit(Dir, "x", New String("y"c, 138))
        ' "x " plus 138 characters makes exactly 140.
        Assert.EndsWith(vbTab & "alice" & vbTab & "0" & vbTab & "x " & New String("y"c, 138), Store(Dir, "statuses.txt").Single())
    End Sub

    <Fact> Sub TimelineWindow()
        Dim Dir As String = NewApp(25)
        ' Width and user column are changed before start so the test can check they are saved back
        ' on exit.
        File.WriteAllText(Path.Combine(Dir, "imoutwit.txt"), Conf(Dir).Replace("WIDTH" & vbTab & "300", "WIDTH" & vbTab & "320").Replace("USER_COLW" & vbTab & "140", "USER_COLW" & vbTab & "90"), SJIS)
        Dim p As Process = Start(Dir, "mono", "imoutwit.exe")
        Win("^imoutwit$", "key Return")
        ' 1行目(いちばん新しい u25)を選んで右クリックメニューの n 番目
        Dim Menu = Sub(n As Integer) Win("^[0-9]+$", "mousemove --window WIN 50 30 click 1 click 3 sleep 0.3" & String.Concat(Enumerable.Repeat(" key Down", n)) & " key Return")
        ' The window is found by its title, which shows 140 while the post box is empty.
        Dim W As String = Win("^140$")
        Assert.Contains("Geometry: 312x403", Xdo("getwindowgeometry " & W))
        Menu(3)
        Until(Function() Store(Dir, "favorites.txt").SequenceEqual({"alice" & vbTab & "25"}))
        Menu(4)
        Until(Function() Store(Dir, "statuses.txt").Last().EndsWith("RT @u25: hello 25"))
        Menu(2)
        Xdo("type hi")
        ' The reply prefix "@u25 " (5) plus "hi" (2) is 7 characters, and 140 - 7 = 133.
        Assert.Equal("133", Xdo("getwindowname " & W))
        Xdo("key Return")
        Until(Function() Store(Dir, "statuses.txt").Last().EndsWith(vbTab & "25" & vbTab & "@u25 hi"))
        Xdo("type post")
        Xdo("key Return")
        Until(Function() Store(Dir, "statuses.txt").Last().EndsWith(vbTab & "0" & vbTab & "post"))
        ' 更新すると投稿が先頭に来る
        Menu(1)
        Menu(3)
        ' After the retweet (26), reply (27) and post (28), a refresh puts 28 on the first row, so
        ' favouriting that row records 28.
        Until(Function() Store(Dir, "favorites.txt").Last() = "alice" & vbTab & "28")
        ' プレビューを出し、投稿欄を Esc で隠してメニューで戻す
        Menu(5)
        Win("^[0-9]+$", "mousemove --window WIN 50 440 click 1 key Escape")
        Until(Function() Xdo("getwindowgeometry " & W).Contains("Geometry: 312x403"))
        Menu(6)
        CloseWindow(W)
        Finish(p)
        Dim Saved As String = Conf(Dir)
        For Each kv As String In {"WIDTH" & vbTab & "320", "HEIGHT" & vbTab & "503", "PREVIEW_VISIBLE" & vbTab & "1", "POST_VISIBLE" & vbTab & "1", "USER_COLW" & vbTab & "90", "TEXT_COLW" & vbTab & "140"}
            Assert.Contains(kv & vbCrLf, Saved)
        Next
        ' The token saved on close stays encrypted.
        Assert.Contains("TOKEN_KEY" & vbTab & Enc("tok"), Saved)
    End Sub
End Class
