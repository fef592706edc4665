''' <summary>
''' モデル編集ソフト「いもうとメーカー」の代わりです。
''' </summary>
''' <remarks>
''' いもうとランチャーは $TTPC_MODEL でこれをプロセスとして起動し、終わったらモデルを読み直します。
''' なのでここではなにも編集せず、一行書いてすぐ終わります。
''' </remarks>
Module ImoutoMaker

    Sub Main()
        Console.WriteLine("いもうとメーカー（代わりの部品）：なにもせずに終了します")
    End Sub

End Module
