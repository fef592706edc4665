Module Util
    ''' <summary>
    ''' Stays empty until initLogger(True) sets it, and log never touches it while DebugMode is
    ''' False.
    ''' </summary>
    Private LogFile As String = ""
    Private DebugMode As Boolean = False
    ''' <summary>
    ''' A single instance shared by every getRandom call.
    ''' </summary>
    Private r As New System.Random()

    ''' <summary>
    ''' メッセージ表示終了用のsub
    ''' </summary>
    ''' <param name="WaitTime">表示する秒数＊１０００(単位 ミリ秒)</param>
    Public Sub wait(ByVal WaitTime As Integer)
        Dim Stime, Etime As Long
        Stime = Environment.TickCount
        ' The loop pumps the message queue until WaitTime milliseconds pass, so the UI keeps
        ' responding; the condition is checked after the body, so zero or negative values still
        ' run one DoEvents.
        Do
            Application.DoEvents()
            Etime = Environment.TickCount - Stime
        Loop While (Etime < WaitTime)
    End Sub

    ''' <summary>
    ''' 乱数を返します
    ''' </summary>
    ''' <param name="max">生成する乱数の最大値</param>
    ''' <returns>0以上max未満の乱数</returns>
    Public Function getRandom(ByVal max As Integer) As Integer
        ' Random.Next(max) returns 0 when max is 0 and throws for a negative max.
        getRandom = r.Next(max)
    End Function

    ''' <summary>
    ''' booleanをstringに変換します
    ''' </summary>
    ''' <returns>"True"->"1", "False"->"0"</returns>
    Public Function boolToStr(val As Boolean) As String
        If val Then
            Return "1"
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' ロガー初期化
    ''' </summary>
    ''' <param name="printLog">デバッグモードならTrue,通常モードならFalse</param>
    Public Sub initLogger(printLog As Boolean)
        If printLog Then
            ' The log sits beside the executable, and the False branch keeps any earlier path.
            LogFile = AppPath() & "debug.txt"
            DebugMode = True
        Else
            DebugMode = False
        End If
    End Sub

    ''' <summary>
    ''' ログ用 sub
    ''' </summary>
    ''' <param name="msg">書くメッセージ</param>
    ''' <param name="via">呼び出し元の関数名 オプション</param>
    Public Sub log(msg As String, Optional via As String = "")
        If Not DebugMode Then Exit Sub

        ' The file is opened, appended to and closed on every call, so each line is on disk before
        ' return; a line is timestamp, tab, msg, tab, via.
        Dim logFileNo As Integer = FreeFile()
        FileOpen(logFileNo, LogFile, OpenMode.Append)
        PrintLine(logFileNo, Now() & vbTab & msg & vbTab & via)
        FileClose(logFileNo)
    End Sub

    ''' <summary>
    ''' 開始を記録するログ用Sub
    ''' </summary>
    ''' <param name="functionName">関数名</param>
    Public Sub startOf(functionName As String)
        log("** " & functionName & "を開始しました **")
    End Sub

    ''' <summary>
    ''' 終了を記録するログ用Sub
    ''' </summary>
    ''' <param name="functionName">関数名</param>
    Public Sub endOf(functionName As String)
        log("** " & functionName & "を終了しました **")
    End Sub

    Public Function AppPath() As String
        Dim ret As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' A separator is added so callers can concatenate a file name directly.
        If (ret.EndsWith("\") = False) Then
            ret += "\"
        End If

        Return ret
    End Function

    ''' <summary>
    ''' ファイルのフルパスを返します
    ''' </summary>
    ''' <param name="name">ファイル名</param>
    ''' <param name="folder">探すフォルダ。空のときは環境変数PATHのフォルダから探します</param>
    ''' <returns>フルパス。PATHに見つからないときはnameのまま</returns>
    Public Function getFullPath(ByVal name As String, ByVal folder As String) As String
        If folder <> "" Then
            ' Plain concatenation, so folder must end with a separator, e.g. "C:\tools\" &
            ' "a.exe".
            Return folder & name
        End If
        ' PATH entries are tried in order and the first holding name wins; empty entries are
        ' skipped.
        For Each dir As String In Split(Environment.GetEnvironmentVariable("PATH"), IO.Path.PathSeparator)
            If dir <> "" AndAlso IO.File.Exists(IO.Path.Combine(dir, name)) Then
                Return IO.Path.Combine(dir, name)
            End If
        Next
        Return name
    End Function
End Module
