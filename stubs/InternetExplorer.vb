''' <summary>
''' Internet Explorer（COM の InternetExplorer.Application）の代わりです。
''' </summary>
''' <remarks>
''' ランチャーに組み込んでコンパイルします。CommandExecuter が
''' CreateObject("InternetExplorer.Application") で作り、Visible と Navigate2 だけを使うので、
''' そのふたつだけ用意しました。Navigate2 は渡された URL を標準出力に書くだけです（ブラウザは開きません）。
''' </remarks>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("InternetExplorer.Application")>
Public Class InternetExplorer

    ''' <summary>
    ''' ウィンドウの表示・非表示（覚えておくだけです）
    ''' </summary>
    Public Property Visible As Boolean = False

    ''' <summary>
    ''' 指定の URL を開きます（ここでは標準出力に書くだけ）
    ''' </summary>
    ''' <param name="url">開く URL</param>
    Public Sub Navigate2(ByVal url As Object)
        Console.WriteLine(CStr(url))
    End Sub

End Class
