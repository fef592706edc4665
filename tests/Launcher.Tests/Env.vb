''' <summary>テストの土台。フォームは専用のスレッドひとつで（My.Forms はスレッドごと）。出力フォルダのデータは毎回元に戻します。</summary>
Module Env
    ''' <summary>
    ''' Dir is the folder of the assembly that holds frmMain, with a trailing "/", so paths such as
    ''' Dir &amp; "setting.txt" can be built by plain concatenation.
    ''' </summary>
    Public ReadOnly Dir As String = IO.Path.GetDirectoryName(GetType(frmMain).Assembly.Location) & "/"
    ''' <summary>
    ''' These paths are relative to Dir; each one is snapshotted once and written back after every
    ''' test.
    ''' </summary>
    Private ReadOnly Files() As String = {"setting.txt", "command.txt", "model/model.txt"}
    ''' <summary>
    ''' Holds the exact bytes each file had before the first test, keyed by the same relative path
    ''' as in Files.
    ''' </summary>
    Private ReadOnly Originals As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' One consumer thread drains this queue, so test bodies run one at a time and all on that
    ''' thread. The My.Forms instances are therefore shared across tests, which is why Reset has to
    ''' tear them down.
    ''' </summary>
    Private ReadOnly Jobs As New Concurrent.BlockingCollection(Of Action)
    ''' <summary>
    ''' Lets the reflection helpers below reach private, public, instance and shared members alike.
    ''' </summary>
    Public Const ANY As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>テストごとの作業フォルダ（カレントディレクトリ）</summary>
    Public Work As String
    ''' <summary>閉じたメッセージボックスの本文</summary>
    Public Dialogs As New List(Of String)

    ''' <summary>
    ''' Runs once, before any test touches the files, so the snapshots are the untouched originals.
    ''' </summary>
    Sub New()
        For Each f As String In Files
            Originals(f) = IO.File.ReadAllBytes(Dir & f)
        Next
        ' GetConsumingEnumerable blocks while the queue is empty, so this thread waits for jobs
        ' forever. IsBackground keeps it from holding the test process open.
        Dim t As New Threading.Thread(Sub()
            For Each job As Action In Jobs.GetConsumingEnumerable()
                job()
            Next
        End Sub) With {.IsBackground = True}
        ' The apartment state must be set before Start. Windows Forms expects its controls to live
        ' on an STA thread.
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
    End Sub

    ''' <summary>本体を UI スレッドで実行し、片付けます</summary>
    Sub Run(body As Action)
        ' Written on the UI thread inside the job and read here only after done is signalled.
        Dim err As Exception = Nothing
        Dim done As New Threading.ManualResetEvent(False)
        ' done is set in Finally so the waiting caller is released even if Execute itself throws.
        Jobs.Add(Sub()
            Try
                err = Execute(body)
            Finally
                done.Set()
            End Try
        End Sub)
        done.WaitOne()
        ' Rethrows on the test thread with the original stack trace kept, so xUnit reports the
        ' assertion exactly where it failed in body.
        If err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    ''' <summary>
    ''' Returns the exception from body instead of throwing it, so the cleanup in Finally always
    ''' runs first; it returns Nothing when body passed.
    ''' </summary>
    Private Function Execute(body As Action) As Exception
        ' Each test gets a fresh folder such as <temp>/lt<32 hex digits>/. Memo reads from it by
        ' default.
        Work = IO.Path.Combine(IO.Path.GetTempPath(), "lt" & Guid.NewGuid.ToString("N")) & "/"
        IO.Directory.CreateDirectory(Work)
        Environment.CurrentDirectory = Work
        Dialogs.Clear()
        ' モーダルのメッセージボックスは開いたら閉じて本文を覚える
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick, Sub()
            ' The list is copied first because closing a form changes Application.OpenForms during
            ' the loop.
            For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                If frm.GetType().Name.Contains("MessageBox") Then
                    ' The text is read through the form's non-public msgbox_text field before
                    ' closing, so Dialogs keeps the texts in the order the boxes appeared.
                    Dialogs.Add(CStr(Value(frm, "msgbox_text")))
                    frm.Close()
                End If
            Next
        End Sub
        closer.Start()
        Try
            body()
        Catch ex As Exception
            Return ex
        Finally
            closer.Dispose()
            ' Order matters: the timer is stopped, the forms are reset, and only then are the
            ' files restored byte for byte. This keeps lines appended by Start, Add or a save from
            ' leaking into the next test.
            Reset()
            For Each f As String In Files
                IO.File.WriteAllBytes(Dir & f, Originals(f))
            Next
            ' File.Delete does not throw when debug.txt was never created.
            IO.File.Delete(Dir & "debug.txt")
            ' Leaves Work before deleting it recursively.
            Environment.CurrentDirectory = IO.Path.GetTempPath()
            IO.Directory.Delete(Work, True)
        End Try
        Return Nothing
    End Function

    ''' <summary>起動前（初回の読み込み前）に戻します</summary>
    Private Sub Reset()
        ' The two timers are stopped before the form is disposed so neither ticks on a disposed
        ' form.
        If F() IsNot Nothing Then
            F.MabatakiTimer.Enabled = False
            F.StyleTimer.Enabled = False
            AppInitializer.disposeForm()
            AppInitializer.f = Nothing
        End If
        ' A disposed My.Forms default instance is recreated on its next access, so the next test
        ' gets a fresh settings form.
        Config.Dispose()
        AppInitializer.fLocBefore = Nothing
        AppInitializer.fSizeBefore = Nothing
        ' Clears the private shared Loaded flag through reflection, so the next ConfigManager.init
        ' behaves like the first load after launch.
        GetType(ConfigManager).GetField("Loaded", ANY).SetValue(Nothing, False)
    End Sub

    ''' <summary>設定とコマンドに行を足し（\t タブ、\n 改行、あとの行が勝つ）、Main と同じく起動</summary>
    Sub Start(Optional prefs As String = "", Optional commands As String = "")
        ' Reset comes first so a test can call Start several times, each time with the lines
        ' appended so far.
        Reset()
        Add("setting.txt", prefs)
        Add("command.txt", commands)
        Util.initLogger(True)
        AppInitializer.init(True)
        Util.wait(50)
    End Sub

    Sub Add(file As String, lines As String)
        ' VB strings have no escapes, so the two characters \t and \n are replaced here by hand.
        ' The leading line feed keeps the new lines from joining a last line that lacks one; for
        ' example "PREF/TOP\t80" becomes LF, PREF/TOP, TAB, 80, LF.
        IO.File.AppendAllText(Dir & file, vbLf & lines.Replace("\t", vbTab).Replace("\n", vbLf) & vbLf)
    End Sub

    ''' <summary>model.txt のキーの行（タブで分けたもの）</summary>
    Function Lines(key As String, Optional folder As String = "model") As List(Of String())
        ' Reads the file, not the loaded model. Matching on key plus tab keeps CMD/モデル from also
        ' matching CMD/モデル保存.
        Return IO.File.ReadAllLines(Dir & folder & "/model.txt").Where(Function(l) l.StartsWith(key & vbTab)).Select(Function(l) l.Split(CChar(vbTab))).ToList()
    End Function

    Function Reply(key As String) As String
        ' Third column of the first matching line, the message text. It throws when the key is
        ' absent.
        Return Lines(key)(0)(2)
    End Function

    Function Conf(key As String, Optional folder As String = "model") As Integer
        Return CInt(Lines(key, folder)(0)(1))
    End Function

    Function Cmd(path As String) As String
        ' First throws when no command has that execution path.
        Return CommandList.First(Function(c) c.ExecutionPath = path).Command
    End Function

    ''' <summary>条件がそろうまで（最長 10 秒）回します</summary>
    Function Until(cond As Func(Of Boolean)) As Boolean
        ' Polls every 10 ms for up to 10 seconds, then evaluates cond once more so the caller can
        ' assert on the result.
        Dim stopAt As Date = Now.AddSeconds(10)
        Do Until cond() OrElse Now > stopAt
            Util.wait(10)
        Loop
        Return cond()
    End Function

    Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, ANY).Invoke(target, args)
    End Function

    Function Value(target As Object, name As String) As Object
        Return target.GetType().GetField(name, ANY).GetValue(target)
    End Function

    Function F() As frmMain
        Return AppInitializer.f
    End Function
    Function Input() As frmInput
        Return いもうとランチャー.My.MyProject.Forms.frmInput
    End Function
    Function Output() As frmOutput
        Return いもうとランチャー.My.MyProject.Forms.frmOutput
    End Function
    Function Config() As frmConfig
        Return いもうとランチャー.My.MyProject.Forms.frmConfig
    End Function

    Function Said() As String
        Return Output.txtMessage.Text
    End Function

    ''' <summary>吹き出しの入力欄に打ってキーを押します</summary>
    Sub Say(text As String, Optional key As Keys = Keys.Enter)
        ' Type sets the text and then calls the owning form's private txtCommand_KeyDown handler
        ' directly. This works for both the balloon's box and the simple-mode box on F, because
        ' FindForm returns whichever form holds the box.
        Type(Input.txtCommand, text, key)
    End Sub

    Sub Type(box As TextBox, text As String, Optional key As Keys = Keys.Enter)
        box.Text = text
        Invoke(box.FindForm(), "txtCommand_KeyDown", box, New KeyEventArgs(key))
    End Sub

    ''' <summary>絵を幅で見分けられるようにします（Shown：キャラクターに出ている絵）</summary>
    Sub Tag()
        ' Gives each image a unique width: the first key gets a 1×1 bitmap, the second 2×1, and so
        ' on. The keys are copied first because assigning while enumerating the dictionary's keys
        ' throws.
        Dim i As Integer = 0
        For Each k As String In Images.Keys.ToList()
            i += 1
            Images(k) = New Bitmap(i, 1)
        Next
    End Sub
    Function Shown() As String
        Dim w As Integer = CType(Value(F, "FormBackgroundSize"), Size).Width
        ' Returns Nothing when no image has the background's width, for example when Tag has not
        ' run.
        Return Images.Where(Function(p) p.Value.Width = w).Select(Function(p) p.Key).FirstOrDefault()
    End Function

    ''' <summary>memo.sh が引数を書く memo.txt を待って読み、消します</summary>
    Function Memo(Optional folder As String = Nothing) As String
        ' Waits until the file exists and ends with a line feed so a half-written file is not
        ' read. Deleting it afterwards makes the next call wait for new output.
        Dim path As String = If(folder, Work) & "memo.txt"
        Until(Function() IO.File.Exists(path) AndAlso IO.File.ReadAllText(path).EndsWith(vbLf))
        Memo = IO.File.ReadAllText(path).TrimEnd()
        IO.File.Delete(path)
    End Function

    ''' <summary>標準出力（IE の代わりが URL を書く）</summary>
    Function Printed(body As Action) As String
        ' Console.Out is restored in Finally even if body throws. Carriage returns are dropped so
        ' comparisons only see vbLf.
        Dim old As IO.TextWriter = Console.Out
        Dim sw As New IO.StringWriter
        Console.SetOut(sw)
        Try
            body()
        Finally
            Console.SetOut(old)
        End Try
        Return sw.ToString().Replace(vbCr, "")
    End Function

    Sub Send(msg As Integer, lParam As IntPtr)
        ' Calls the protected WndProc through reflection synchronously, with wParam zero and the
        ' given lParam.
        Invoke(F, "WndProc", Message.Create(F.Handle, msg, IntPtr.Zero, lParam))
    End Sub

    Function Drop(x As Integer, y As Integer, ParamArray paths() As String) As DragEventArgs
        ' x and y are screen coordinates. No modifier keys are held and Copy is both the allowed
        ' and the chosen effect.
        Return New DragEventArgs(New DataObject(DataFormats.FileDrop, paths), 0, x, y, DragDropEffects.Copy, DragDropEffects.Copy)
    End Function

    ''' <summary>キャラクターのダブルクリック（AsyncTimer が処理するまで）</summary>
    Sub DoubleClick(x As Integer, y As Integer)
        ' Clearing the message first makes Said reflect only this click.
        Output.txtMessage.Text = ""
        Invoke(F, "frmMain_MouseDoubleClick", F, Mouse(x, y))
        Until(Function() Not F.AsyncTimer.Enabled)
    End Sub

    Function Mouse(x As Integer, y As Integer) As MouseEventArgs
        ' One left click at (x, y); the handler is invoked directly, so the click count is not
        ' used to detect the double click.
        Return New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
    End Function
End Module
