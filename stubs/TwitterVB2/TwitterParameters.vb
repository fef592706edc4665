' TwitterVB2 ライブラリの TwitterParameters / TwitterParameterNames の代わり（いもうとぅいっとが使うメンバーだけ）

''' <summary>タイムライン取得の条件</summary>
Public Enum TwitterParameterNames
    Count
    SinceID
End Enum

''' <summary>タイムライン取得の条件の一覧（Add で足します）</summary>
Public Class TwitterParameters
    Inherits Dictionary(Of TwitterParameterNames, Object)
End Class
