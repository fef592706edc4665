' TwitterVB2 ライブラリの TwitterAPI の代わり（いもうとぅいっとが使うメンバーだけ）。
' Twitter のかわりに、環境変数 TWITTERVB2_STORE のフォルダにあるテキストファイル（タブ区切り）を
' 本当に読み書きします。
'   statuses.txt  ID, 時刻(UTC), 投稿者, 返信先ID(なければ0), 本文
'   tokens.txt    発行したトークン, シークレット, スクリーンネーム
'   favorites.txt スクリーンネーム, ID
'   pending.txt   認証待ちのリクエスト, PIN
Public Class TwitterAPI
    Public Property OAuth_Token As String
    Public Property OAuth_TokenSecret As String

    ''' <summary>GetAuthorizationLink で受け付けた認証待ちのリクエスト</summary>
    Private RequestToken As String

    ''' <summary>
    ''' 認証ページの代わりに、PINを表示する実行可能なスクリプトを置いてそのパスを返します
    ''' </summary>
    Public Function GetAuthorizationLink(ByVal ConsumerKey As String, ByVal ConsumerSecret As String) As String
        ' The consumer key and secret are ignored here, whereas the real library sends them to
        ' Twitter to get a request token.
        Dim PIN As String = New Random().Next(1000000, 10000000).ToString()
        Dim Link As String

        RequestToken = Guid.NewGuid().ToString("N")
        addLine("pending.txt", RequestToken, PIN)

        Link = storePath("pin-" & RequestToken & ".sh")
        File.WriteAllText(Link, "#!/bin/sh" & vbLf & "echo ""PIN: " & PIN & """" & vbLf)
        Dim chmod As New ProcessStartInfo("chmod", "+x """ & Link & """")
        chmod.UseShellExecute = False
        Process.Start(chmod).WaitForExit()
        Return Link
    End Function

    ''' <summary>
    ''' 認証待ちのPINと合えばトークンを発行します
    ''' </summary>
    Public Function ValidatePIN(ByVal PIN As String) As Boolean
        Dim Pending As List(Of String()) = readLines("pending.txt")

        If Not Pending.Any(Function(f) f(0) = RequestToken And f(1) = PIN) Then Return False

        File.WriteAllLines(storePath("pending.txt"), Pending.Where(Function(f) f(0) <> RequestToken).Select(Function(f) Join(f, vbTab)))
        OAuth_Token = Guid.NewGuid().ToString("N")
        OAuth_TokenSecret = Guid.NewGuid().ToString("N")
        addLine("tokens.txt", OAuth_Token, OAuth_TokenSecret, Environment.UserName)
        Return True
    End Function

    ''' <summary>
    ''' Both consumer values are ignored and the token is only stored; the real library keeps them
    ''' to sign requests, while here each call checks the pair against tokens.txt instead.
    ''' </summary>
    Public Sub AuthenticateWith(ByVal ConsumerKey As String, ByVal ConsumerSecret As String, ByVal Token As String, ByVal TokenSecret As String)
        OAuth_Token = Token
        OAuth_TokenSecret = TokenSecret
    End Sub

    Public Function Update(ByVal Text As String) As TwitterStatus
        Return post(Text, 0)
    End Function

    Public Function ReplyToUpdate(ByVal Text As String, ByVal ID As Long) As TwitterStatus
        Return post(Text, ID)
    End Function

    ''' <summary>新しい順に, SinceID より後のものを Count 件まで返します</summary>
    Public Function HomeTimeline(ByVal Params As TwitterParameters) As List(Of TwitterStatus)
        Dim Count As Integer = 20
        Dim Since As Long = 0

        signedInUser()
        If Params.ContainsKey(TwitterParameterNames.Count) Then Count = Params(TwitterParameterNames.Count)
        If Params.ContainsKey(TwitterParameterNames.SinceID) Then Since = Params(TwitterParameterNames.SinceID)

        ' Unlike a real home timeline, every status in the store is returned, whoever posted it.
        Return readLines("statuses.txt").Where(Function(f) CLng(f(0)) > Since).OrderByDescending(Function(f) CLng(f(0))).Take(Count).Select(AddressOf toStatus).ToList()
    End Function

    Public Function Search(ByVal Keyword As String) As List(Of TwitterSearchResult)
        signedInUser()
        Return readLines("statuses.txt").Select(AddressOf toStatus).Where(Function(t) t.Text.Contains(Keyword)).OrderByDescending(Function(t) t.ID).Select(Function(t) New TwitterSearchResult With {.ID = t.ID, .AuthorName = t.User.ScreenName, .Content = t.Text}).ToList()
    End Function

    Public Function ShowUpdate(ByVal ID As Long) As TwitterStatus
        signedInUser()
        For Each f As String() In readLines("statuses.txt")
            If CLng(f(0)) = ID Then Return toStatus(f)
        Next
        Throw New KeyNotFoundException("ID " & ID & " のつぶやきはありません")
    End Function

    Public Function Retweet(ByVal ID As Long) As TwitterStatus
        Dim Target As TwitterStatus = ShowUpdate(ID)
        Return post("RT @" & Target.User.ScreenName & ": " & Target.Text, 0)
    End Function

    Public Function AddFavorite(ByVal ID As Long) As TwitterStatus
        Dim Target As TwitterStatus = ShowUpdate(ID)
        addLine("favorites.txt", signedInUser(), ID)
        Return Target
    End Function

    ''' <summary>トークンの持ち主。発行していないトークンなら例外</summary>
    Private Function signedInUser() As String
        For Each f As String() In readLines("tokens.txt")
            If f(0) = OAuth_Token And f(1) = OAuth_TokenSecret Then Return f(2)
        Next
        Throw New UnauthorizedAccessException("発行していないトークンです")
    End Function

    Private Function post(ByVal Text As String, ByVal ReplyTo As Long) As TwitterStatus
        Dim User As String = signedInUser()
        Dim ID As Long = readLines("statuses.txt").Select(Function(f) CLng(f(0))).DefaultIfEmpty(0).Max() + 1

        ' 本文のタブと改行はエスケープして1行に収める
        addLine("statuses.txt", ID, DateTime.UtcNow.ToString("o"), User, ReplyTo, Text.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n"))
        Return ShowUpdate(ID)
    End Function

    Private Function toStatus(ByVal f As String()) As TwitterStatus
        Return New TwitterStatus With {
            .ID = CLng(f(0)),
            .CreatedAtLocalTime = DateTime.Parse(f(1), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind).ToLocalTime(),
            .User = New TwitterUser With {.ScreenName = f(2)},
            .Text = Text.RegularExpressions.Regex.Unescape(f(4))}
    End Function

    Private Shared Function storePath(ByVal Name As String) As String
        Dim Folder As String = Environment.GetEnvironmentVariable("TWITTERVB2_STORE")
        If String.IsNullOrEmpty(Folder) Then Throw New InvalidOperationException("環境変数 TWITTERVB2_STORE にフォルダを設定してください")
        Directory.CreateDirectory(Folder)
        Return Path.Combine(Folder, Name)
    End Function

    Private Shared Function readLines(ByVal Name As String) As List(Of String())
        Dim ret As New List(Of String())
        If File.Exists(storePath(Name)) Then
            For Each Line As String In File.ReadAllLines(storePath(Name))
                If Line <> "" Then ret.Add(Split(Line, vbTab))
            Next
        End If
        Return ret
    End Function

    Private Shared Sub addLine(ByVal Name As String, ByVal ParamArray Fields() As String)
        File.AppendAllText(storePath(Name), Join(Fields, vbTab) & vbLf)
    End Sub
End Class
