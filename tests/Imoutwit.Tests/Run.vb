Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>imoutwit.exe を別プロセスで動かし、フォームを xdotool で操作するための道具</summary>
Module Run
    Public ReadOnly SJIS As Encoding = Encoding.GetEncoding("shift_jis")
    ''' <summary>リポジトリにある同梱の設定ファイル</summary>
    Public ReadOnly Shipped As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../001_part/src/imoutwit.txt"))

    ''' <summary>
    ''' Shared list of temp folders made by NewApp; AppTests.Dispose deletes them and clears it.
    ''' </summary>
    Public Dirs As New List(Of String)

    ''' <summary>exe一式を一時フォルダにコピーし、ストア st に u1～u(n) のつぶやき n 件とトークン tok/sec(alice) を置く</summary>
    Function NewApp(ByVal n As Integer, Optional ByVal SignedIn As Boolean = True) As String
        ' A GUID gives each call its own folder, so tests don't share stores or configs.
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "imoutwit-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Dir, "st"))
        Dirs.Add(Dir)
        ' Copies every file of the test output folder, imoutwit.exe included.
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        File.Copy(Shipped, Path.Combine(Dir, "imoutwit.txt"), True)
        ' Written fresh, so row 0 of tokens.txt is always the tok/sec/alice row.
        File.WriteAllText(Path.Combine(Dir, "st", "tokens.txt"), "tok" & vbTab & "sec" & vbTab & "alice" & vbLf)
        For i As Integer = 1 To n
            ' Status i gets ID i, second i in its timestamp, author "u" & i, reply target 0 and
            ' text "hello " & i.
            File.AppendAllText(Path.Combine(Dir, "st", "statuses.txt"), i & vbTab & "2026-12-01T00:00:" & i.ToString("00") & "Z" & vbTab & "u" & i & vbTab & "0" & vbTab & "hello " & i & vbLf)
        Next
        If SignedIn Then
            ' Fills the empty TOKEN_KEY and every key ending in SECRET with the encrypted values,
            ' which requires the shipped config to leave them empty.
            File.WriteAllText(Path.Combine(Dir, "imoutwit.txt"), Conf(Dir).Replace("TOKEN_KEY" & vbTab, "TOKEN_KEY" & vbTab & Enc("tok")).Replace("SECRET" & vbTab, "SECRET" & vbTab & Enc("sec")), SJIS)
        End If
        Return Dir
    End Function

    Function Enc(ByVal s As String) As String
        Return Crypter.EncryptString(s, "YOUR_ENCRYPT_PASS")
    End Function

    Function Conf(ByVal Dir As String) As String
        Return File.ReadAllText(Path.Combine(Dir, "imoutwit.txt"), SJIS)
    End Function

    ''' <summary>ストアのファイルの行</summary>
    Function Store(ByVal Dir As String, ByVal Name As String) As String()
        Dim p As String = Path.Combine(Dir, "st", Name)
        If Not File.Exists(p) Then Return {}
        Return File.ReadAllLines(p)
    End Function

    Function Start(ByVal Dir As String, ByVal Exe As String, ByVal ParamArray Args() As String) As Process
        ' Each argument is quoted with inner quotes backslash-escaped, so hi"x becomes "hi\"x".
        Dim si As New ProcessStartInfo(Exe, String.Join(" ", Args.Select(Function(a) """" & a.Replace("""", "\""") & """")))
        si.WorkingDirectory = Dir
        si.UseShellExecute = False
        si.RedirectStandardOutput = True
        ' Makes Mono accept backslash paths and ignore case in file names.
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Points the stub store at this app's own st folder.
        si.EnvironmentVariables("TWITTERVB2_STORE") = Path.Combine(Dir, "st")
        Return Process.Start(si)
    End Function

    ''' <summary>mono imoutwit.exe args… を終わるまで動かし、標準出力を返す</summary>
    Function Imoutwit(ByVal Dir As String, ByVal ParamArray Args() As String) As String
        Return Finish(Start(Dir, "mono", {"imoutwit.exe"}.Concat(Args).ToArray()))
    End Function

    Function Finish(ByVal p As Process) As String
        ' Waits up to 30 seconds, kills the process if it is still running, then reads all its
        ' output.
        If Not p.WaitForExit(30000) Then p.Kill()
        Return p.StandardOutput.ReadToEnd()
    End Function

    ''' <summary>xdotool を動かし、出力を返す</summary>
    Function Xdo(ByVal Args As String) As String
        ' timeout caps each xdotool call at 20 seconds.
        Dim p As Process = Process.Start(New ProcessStartInfo("timeout", "20 xdotool " & Args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return Finish(p).Trim()
    End Function

    ''' <summary>名前が Title(正規表現) のウィンドウを待ってフォーカスし、Cmd を送る（Cmd の WIN はそのウィンドウ）</summary>
    Function Win(ByVal Title As String, Optional ByVal Cmd As String = "") As String
        ' --sync waits until a matching window is visible, and the first ID found is used.
        Dim w As String = Xdo("search --sync --onlyvisible --name """ & Title & """").Split(CChar(vbLf))(0)
        ' The WIN placeholder in Cmd is replaced by the window ID.
        Xdo("windowfocus --sync " & w & " " & Cmd.Replace("WIN", w))
        Return w
    End Function

    ''' <summary>条件が満たされるまで待つ（最大10秒）</summary>
    Sub Until(ByVal Cond As Func(Of Boolean))
        Dim t As DateTime = DateTime.Now.AddSeconds(10)
        ' Polls every 100 ms; the final assert checks once more, so a timeout fails the test.
        Do Until Cond() OrElse DateTime.Now > t
            Threading.Thread.Sleep(100)
        Loop
        Assert.True(Cond())
    End Sub

    <DllImport("libX11.so.6")> Function XOpenDisplay(ByVal Name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Function XInternAtom(ByVal d As IntPtr, ByVal Name As String, ByVal OnlyIfExists As Boolean) As Long
    End Function
    <DllImport("libX11.so.6")> Function XSendEvent(ByVal d As IntPtr, ByVal w As Long, ByVal Propagate As Boolean, ByVal Mask As Long, ByVal ev As Long()) As Integer
    End Function
    <DllImport("libX11.so.6")> Function XCloseDisplay(ByVal d As IntPtr) As Integer
    End Function

    ''' <summary>ウィンドウマネージャの閉じるボタンと同じく WM_DELETE_WINDOW を送る</summary>
    Sub CloseWindow(ByVal w As String)
        Dim d As IntPtr = XOpenDisplay(IntPtr.Zero)
        ' XClientMessageEvent: type, serial, send_event, display, window, message_type, format, data
        Dim ev(23) As Long
        ev(0) = 33
        ev(4) = CLng(w)
        ev(5) = XInternAtom(d, "WM_PROTOCOLS", False)
        ev(6) = 32
        ev(7) = XInternAtom(d, "WM_DELETE_WINDOW", False)
        ' No propagation and an empty mask deliver the event to the window itself.
        XSendEvent(d, CLng(w), False, 0, ev)
        XCloseDisplay(d)
    End Sub
End Module

''' <summary>テストごとに NewApp の一時フォルダを消す</summary>
Public MustInherit Class AppTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each d As String In Dirs
            ' Deletes each folder with all its contents after every test.
            Directory.Delete(d, True)
        Next
        Dirs.Clear()
    End Sub
End Class
