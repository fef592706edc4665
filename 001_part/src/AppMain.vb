''' <summary>
''' Command-line and windowed Twitter client built on the TwitterVB2 library. Main first loads a
''' tab-separated settings file and decrypts the stored OAuth token. If that fails, it opens the
''' browser authorization page and shows frmAuth; getAuthKey later checks a PIN against that same
''' authorization request and saves the tokens. Otherwise authenticate builds the shared client tw,
''' and the first argument picks one action (timeline to clipboard or stdout, reply, favorite,
''' retweet or plain post) before the process ends; with no arguments a timeline window is shown.
''' The API wrappers log failures through printException and return False or an empty string instead
''' of raising.
''' </summary>
Module AppMain

    Private Const CONSUMER_KEY As String = "YOUR_CONSUMER_KEY"
    Private Const CONSUMER_SECRET As String = "YOUR_CONSUMER_SECRET"
    ''' <summary>
    ''' Passphrase for Crypter on both load and save; changing it makes previously saved tokens fail
    ''' to decrypt, so loadConfig returns False and the PIN authorization flow runs again.
    ''' </summary>
    Private Const ENCRYPT_PASS As String = "YOUR_ENCRYPT_PASS"

    Private TOKEN_KEY As String = ""
    Private TOKEN_SECRET As String = ""

    Public fa As frmAuth
    ''' <summary>
    ''' Settings keyed by their full "PREF/..." names, filled by loadConfig and written back by
    ''' saveConfig.
    ''' </summary>
    Public AppConf As Hashtable

    ''' <summary>
    ''' Authenticated client shared by every API wrapper below; it stays Nothing until authenticate
    ''' runs.
    ''' </summary>
    Private tw As TwitterVB2.TwitterAPI
    ''' <summary>
    ''' Holds the request that produced the authorization link so getAuthKey can validate the PIN on
    ''' that same instance.
    ''' </summary>
    Private twForAuth As TwitterVB2.TwitterAPI

    Sub Main(ByVal CmdArgs() As String)

        ' A False result means the tokens could not be decrypted, so the user must authorize
        ' again; this branch ends the process when the message loop finishes and never reaches
        ' authenticate.
        If loadConfig() = False Then

            System.Windows.Forms.Application.EnableVisualStyles()
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)

            openPINPage()
            fa = New frmAuth()
            fa.Show()

            Application.Run()
            End
        End If

        '認証
        authenticate()

        If CmdArgs.Length > 0 Then
            Dim Opt As String = CmdArgs(0)

            ' "/hc" is tested before "/h" because any "/hc..." option also starts with "/h"; the
            ' same ordering is why "/frt" precedes "/f".
            If Opt.StartsWith("/hc") Then
                ' Optional second argument is the number of tweets and optional third is the
                ' lowest tweet ID; a value that fails to convert is logged and the default is
                ' kept.
                Dim Count As Integer = 20
                Dim since As Long = -1
                Dim Timeline As String
                If CmdArgs.Length > 1 Then
                    Try
                        Count = Int(CmdArgs(1))
                    Catch ex As Exception
                        printException("取得件数の設定に失敗しました", ex)
                    End Try
                End If
                If CmdArgs.Length > 2 Then
                    Try
                        since = CmdArgs(2)
                    Catch ex As Exception
                        printException("取得開始IDの設定に失敗しました", ex)
                    End Try
                End If

                Timeline = getHomeTimeline(Count, since)
                ' An empty result, from no tweets or a failed fetch, clears the clipboard rather
                ' than leaving stale text there.
                If Timeline = "" Then Clipboard.Clear() Else Clipboard.SetText(Timeline)

            ElseIf Opt.StartsWith("/h") Then
                'TLをSTDOUTに放出
                Dim Count As Integer = 20
                Dim since As Long = -1
                Dim Timeline As String
                If CmdArgs.Length > 1 Then
                    Try
                        Count = Int(CmdArgs(1))
                    Catch ex As Exception
                        printException("取得件数の設定に失敗しました", ex)
                    End Try
                End If
                If CmdArgs.Length > 2 Then
                    Try
                        since = CmdArgs(2)
                    Catch ex As Exception
                        printException("取得開始IDの設定に失敗しました", ex)
                    End Try
                End If

                Timeline = getHomeTimeline(Count, since)
                Console.Out.Write(Timeline)

            ElseIf Opt.StartsWith("/re") Then
                'リプライ
                Dim replyID As Long
                Dim replyBody As String
                Dim replyCount As Integer
                ' Fewer than three arguments (option, tweet ID, text) ends the program without any
                ' output.
                If CmdArgs.Length < 3 Then End
                If CmdArgs(1) <> "" And CmdArgs(2) <> "" Then
                    replyID = CmdArgs(1)
                    replyBody = ""
                    ' Joins every remaining argument with a trailing space, e.g. "/re 123 hello
                    ' world" gives "hello world " and then "@user hello world " after replyById
                    ' adds the author.
                    For replyCount = 2 To UBound(CmdArgs)
                        replyBody = replyBody + CmdArgs(replyCount) + " "
                    Next
                    replyById(replyID, replyBody, True)
                End If
            ElseIf Opt.StartsWith("/frt") Then
                'ふぁぼってリツイート
                Dim tweetID As Long
                If CmdArgs.Length < 2 Then End
                If CmdArgs(1) <> "" Then
                    tweetID = CmdArgs(1)
                    ' Both calls catch their own errors, so the retweet is still tried even if the
                    ' favorite fails.
                    favById(tweetID)
                    retweetById(tweetID)
                End If
            ElseIf Opt.StartsWith("/f") Then
                'ふぁぼる
                Dim tweetID As Long
                If CmdArgs.Length < 2 Then End
                If CmdArgs(1) <> "" Then
                    tweetID = CmdArgs(1)
                    favById(tweetID)
                End If
            ElseIf Opt.StartsWith("/rt") Then

                'リツイート
                Dim tweetID As Long
                If CmdArgs.Length < 2 Then End
                If CmdArgs(1) <> "" Then
                    tweetID = CmdArgs(1)
                    retweetById(tweetID)
                End If

            Else
                'つぶやく
                Dim body As String
                ' All arguments, including the first, form the tweet text; anything empty or
                ' longer than 140 characters is dropped silently.
                body = Join(CmdArgs, " ")

                If body.Length <= 140 And body.Length > 0 Then
                    postTweet(body)
                End If
            End If
            End
        Else
            Dim Timeline As String
            Dim TLForm As frmTimeLine

            ' Windowed mode starts with the latest 20 tweets and stays up until the message loop
            ' ends.
            Timeline = getHomeTimeline(20)

            '表示
            TLForm = New frmTimeLine()
            TLForm.Show()
            TLForm.setTimeLine(Timeline)

            Application.Run()
            End
        End If
    End Sub

    Public Function postTweet(ByVal body As String) As Boolean
        Try
            tw.Update(body)
            Return True

        Catch ex As Exception
            printException("投稿に失敗しました", ex)
            Return False
        End Try
    End Function

    Public Function replyById(ByVal id As Long, ByVal body As String, Optional ByVal addUserName As Boolean = False) As Boolean

        Dim replyBody As String = body
        Try
            Dim targetTweet As TwitterVB2.TwitterStatus

            If addUserName Then
                targetTweet = tw.ShowUpdate(id)
                replyBody = "@" + targetTweet.User.ScreenName + " " + body
            End If

            If replyBody.Length <= 140 Then
                tw.ReplyToUpdate(replyBody, id)
            Else
                ' Thrown inside the Try so an over-long reply is logged and reported as False like
                ' any API failure.
                Throw New ArgumentException("140文字を超えています")
            End If
            Return True

        Catch ex As Exception
            printException("返信に失敗しました", ex)
            Return False
        End Try
    End Function

    Public Function getHomeTimeline(Optional ByVal Count As Integer = 20, Optional ByVal SinceID As Long = -1) As String

        Dim ret As String = ""
        Dim TLParam As New TwitterVB2.TwitterParameters

        TLParam.Add(TwitterVB2.TwitterParameterNames.Count, Count)
        ' Only positive IDs are sent, so the default -1 leaves the lower bound out of the request.
        If SinceID > 0 Then
            TLParam.Add(TwitterVB2.TwitterParameterNames.SinceID, SinceID)
        End If

        Try

            Dim t As TwitterVB2.TwitterStatus
            For Each t In tw.HomeTimeline(TLParam)
                ' One line per tweet, tab-separated: ID, local creation time, screen name, text;
                ' e.g. "123<TAB>time<TAB>alice<TAB>hi" followed by a newline.
                ret += CStr(t.ID) + vbTab + t.CreatedAtLocalTime.ToString() + vbTab + t.User.ScreenName + vbTab + t.Text + vbNewLine
            Next
            Return ret

        Catch ex As Exception
            printException("ホームタイムラインの取得に失敗しました", ex)
            Return ""
        End Try
    End Function

    Public Function getSearchTimeLine(ByVal keyword As String) As String

        Dim ret As String = ""

        Try
            Dim entry As TwitterVB2.TwitterSearchResult

            For Each entry In tw.Search(keyword)
                ' Search lines carry three fields (ID, author, content), with no timestamp, unlike
                ' the home timeline format.
                ret += CStr(entry.ID) + vbTab + entry.AuthorName + vbTab + entry.Content + vbNewLine
            Next

            Return ret

        Catch ex As Exception
            printException("検索結果取得に失敗しました", ex)
            Return ""
        End Try
    End Function

    Public Function retweetById(ByVal id As Long) As Boolean

        Try
            tw.Retweet(id)
            Return True

        Catch ex As Exception
            printException("リツイートに失敗しました", ex)
            Return False
        End Try
    End Function

    Public Function favById(ByVal id As Long)
        Try
            tw.AddFavorite(id)
            Return True
        Catch ex As Exception
            printException("お気に入りの登録に失敗しました", ex)
            Return False
        End Try
    End Function

    Public Sub openPINPage()

        Dim authLink As String

        twForAuth = New TwitterVB2.TwitterAPI()
        ' The consumer key and secret here must match the ones later passed to AuthenticateWith,
        ' or the stored tokens will not authenticate.
        authLink = twForAuth.GetAuthorizationLink(CONSUMER_KEY, CONSUMER_SECRET)

        Process.Start(authLink)
    End Sub

    Public Function getAuthKey(ByVal PINCode As String) As Boolean

        If twForAuth Is Nothing Then
            ' Starts a fresh authorization request (and opens the browser again) when none is
            ' pending.
            openPINPage()
        End If

        If twForAuth.ValidatePIN(PINCode) Then
            AppConf("PREF/TOKEN_KEY") = twForAuth.OAuth_Token
            AppConf("PREF/TOKEN_SECRET") = twForAuth.OAuth_TokenSecret
            ' The new tokens are encrypted and persisted immediately, so the next run's loadConfig
            ' succeeds.
            saveConfig()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub authenticate(Optional ByVal Retry As Boolean = False)
        ' Reuses the existing client unless Retry forces a new one built from the current AppConf
        ' tokens.
        If (tw Is Nothing) Or Retry Then
            tw = New TwitterVB2.TwitterAPI()
            tw.AuthenticateWith(CONSUMER_KEY, CONSUMER_SECRET, CStr(AppConf("PREF/TOKEN_KEY")), CStr(AppConf("PREF/TOKEN_SECRET")))
        End If
    End Sub

    Public Function loadConfig() As Boolean
        Dim SR As IO.StreamReader
        Dim line As String
        Dim buf() As String

        AppConf = New Hashtable

        Try
            ' A missing or unreadable settings file stops the program outright instead of falling
            ' back to the PIN flow.
            SR = New IO.StreamReader(AppPath() + "imoutwit.txt", System.Text.Encoding.Default)
        Catch ex As Exception
            MessageBox.Show("設定ファイルの読み込みができません。プログラムを終了します", "いもうとぅいっと 設定読み込み失敗")
            End
        End Try

        Do While SR.Peek() >= 0

            line = Trim(SR.ReadLine)

            ' Only tab-containing lines whose key starts with "PREF/" are kept, so "#" heading
            ' lines are skipped; only the first two tab fields are used.
            If InStr(line, vbTab) > 0 Then
                buf = Split(line, vbTab)
                If buf(0).StartsWith("PREF/") Then
                    AppConf(Trim(buf(0))) = Trim(buf(1))
                End If
            End If

        Loop

        SR.Close()

        Try
            ' Tokens are stored encrypted, so they are replaced in AppConf by their decrypted
            ' form; every later use expects plain text.
            AppConf("PREF/TOKEN_KEY") = Crypter.DecryptString(CStr(AppConf("PREF/TOKEN_KEY")), ENCRYPT_PASS)
            AppConf("PREF/TOKEN_SECRET") = Crypter.DecryptString(CStr(AppConf("PREF/TOKEN_SECRET")), ENCRYPT_PASS)
        Catch ex As Exception
            Util.initLogger(True)
            Util.log("トークンの復号に失敗しました", "")
            Util.log(ex.Message, "")
            Util.log(ex.StackTrace, "")
            Return False
        End Try

        Return True
    End Function

    Public Function saveConfig(Optional ByVal TLWidth As Integer = 300, Optional ByVal TLHeight As Integer = 430, Optional ByVal PreviewVisible As Boolean = False, Optional ByVal PostVisible As Boolean = True, Optional ByVal UColW As Integer = 140, Optional ByVal TColW As Integer = 140, Optional ByVal IColW As Integer = 140) As Boolean

        Dim SW As IO.StreamWriter
        Dim Write As String

        Write = "#認証情報（暗号化済み）" + vbNewLine
        Try
            ' Encryption happens before anything is written, so on failure the existing file is
            ' left untouched.
            Dim Token_Key_Encrypted As String = Crypter.EncryptString(CStr(AppConf("PREF/TOKEN_KEY")), ENCRYPT_PASS)
            Dim Token_Secret_Encrypted As String = Crypter.EncryptString(CStr(AppConf("PREF/TOKEN_SECRET")), ENCRYPT_PASS)

            Write += "PREF/TOKEN_KEY" + vbTab + Token_Key_Encrypted + vbNewLine
            Write += "PREF/TOKEN_SECRET" + vbTab + Token_Secret_Encrypted + vbNewLine
        Catch ex As Exception
            '暗号化失敗
            Util.initLogger(True)
            Util.log("トークンの暗号化に失敗しました。後続の設定保存処理は実行されません", "")
            Util.log(ex.Message, "")
            Util.log(ex.StackTrace, "")
            Return False
        End Try

        Write += "#フォームサイズ" + vbNewLine
        ' The remaining keys are copied from AppConf as they stand, so values changed elsewhere
        ' must be placed in AppConf before this call.
        Write = Write & "PREF/FORM_WIDTH" & vbTab & AppConf("PREF/FORM_WIDTH") & vbNewLine
        Write = Write & "PREF/FORM_HEIGHT" & vbTab & AppConf("PREF/FORM_HEIGHT") & vbNewLine

        Write += "#プレビュー・投稿の表示" + vbNewLine
        Write = Write & "PREF/PREVIEW_VISIBLE" & vbTab & AppConf("PREF/PREVIEW_VISIBLE") & vbNewLine
        Write = Write & "PREF/POST_VISIBLE" & vbTab & AppConf("PREF/POST_VISIBLE") & vbNewLine

        Write += "#カラムの幅" + vbNewLine
        Write = Write & "PREF/USER_COLW" & vbTab & AppConf("PREF/USER_COLW") & vbNewLine
        Write = Write & "PREF/TEXT_COLW" & vbTab & AppConf("PREF/TEXT_COLW") & vbNewLine
        Write = Write & "PREF/ID_COLW" & vbTab & AppConf("PREF/ID_COLW") & vbNewLine

        ' Overwrites the whole file rather than appending, rebuilding it with only the keys listed
        ' above.
        SW = New IO.StreamWriter(AppPath() + "imoutwit.txt", False, System.Text.Encoding.GetEncoding("shift_jis"))
        SW.Write(Write)
        SW.Close()

        Return True
    End Function

    ''' <summary>
    ''' Writes the caller's message, then the exception message and stack trace, as three separate
    ''' log entries.
    ''' </summary>
    Public Sub printException(ByVal msg As String, ByVal ex As Exception)
        Util.initLogger(True)
        Util.log(msg, "")
        Util.log(ex.Message, "")
        Util.log(ex.StackTrace, "")
    End Sub

End Module
