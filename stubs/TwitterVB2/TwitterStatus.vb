' TwitterVB2 ライブラリの TwitterStatus / TwitterUser / TwitterSearchResult の代わり（いもうとぅいっとが使うメンバーだけ）

''' <summary>つぶやきひとつ</summary>
Public Class TwitterStatus
    Public Property ID As Long
    Public Property CreatedAtLocalTime As DateTime
    Public Property User As TwitterUser
    Public Property Text As String
End Class

''' <summary>ユーザー</summary>
Public Class TwitterUser
    Public Property ScreenName As String
End Class

''' <summary>検索結果ひとつ</summary>
Public Class TwitterSearchResult
    Public Property ID As Long
    Public Property AuthorName As String
    Public Property Content As String
End Class
