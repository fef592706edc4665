''' <summary>
''' いもうとランチャーの起動処理を担います。
''' </summary>
''' <remarks></remarks>
Module AppInitializer

    ''' <summary>
    ''' Prefix joined to method names passed to startOf and endOf, so trace entries read as
    ''' "AppInitializer.Main" and so on.
    ''' </summary>
    Private Const THIS As String = "AppInitializer."

    ''' <summary>
    ''' Current main form; init replaces it on every call, and reStart, disposeForm and terminate
    ''' dereference it, so they need init to have run first.
    ''' </summary>
    Public f As frmMain
    Public GraphicReady As Boolean = False
    Public fSizeBefore As Size
    Public fLocBefore As Point

    ''' <summary>
    ''' いもうとランチャーの起動処理を開始します
    ''' </summary>
    ''' <remarks></remarks>
    <STAThread()>
    Public Sub Main()

        '' LoggerInitialize
        initLogger(True)

        '' Banner
        log("/*********************************************************", "")
        log(" * いもうとランチャー 1.84 (2012.09.06 妹の日)", "")
        log(" *********************************************************/", "")

        startOf(THIS & "Main")

        '' GDI初期化
        Application.EnableVisualStyles()
        ' Both calls must come before any window is created, which is why they precede init;
        ' SetCompatibleTextRenderingDefault throws once a window exists.
        Application.SetCompatibleTextRenderingDefault(False)

        ' The first start passes True, so the main form is created with hotkey registration
        ' requested.
        init(True)

        '' 永久ループに突入
        Application.Run()

        ' Reached only when the message loop returns; terminate ends the process with End, so that
        ' path never logs this.
        endOf(THIS & "Main")
    End Sub

    ''' <summary>
    ''' <para>各種ビジネスロジックを初期化します。</para>
    ''' <para>必ず存在が保証されているクラスのシングルトンインスタンスをnewし、メインアプリケーションの実行環境を整えます。</para>
    ''' </summary>
    ''' <param name="MessageKey">メッセージ種別。起動時にはここに渡された種別メッセージが出力されます。（デフォルト：初期化）</param>
    ''' <remarks></remarks>
    Public Sub init(Optional ByVal doHotkey As Boolean = False, Optional ByVal changeSimpleMode As Boolean = False, Optional ByVal MessageKey As String = "")

        ' Logging was forced on in Main, so configuration loading is still traced before
        ' DEBUG_MODE is known.
        startOf(THIS & "init")

        '' コンフィグ読み込み
        Call ConfigManager.init(changeSimpleMode)

        '' LoggerInitialize
        If AppConf("PREF/DEBUG_MODE") <> "1" Then
            ' Written before initLogger(False) so this last line still reaches the log.
            log("デバッグモードではないため以後ログ出力は行われません", "")
            initLogger(False)
        Else
            log("デバッグモードのため詳細なログが出力されます", "")
            initLogger(True)
        End If

        '' フォーム保持クラス生成
        If Not SimpleMode Then frmInput.init()

        '' メインフォーム生成
        f = New frmMain(doHotkey, MessageKey)

        endOf(THIS & "init")
    End Sub

    ''' <summary>
    ''' いもうとランチャーを破棄し、再度初期化します。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub reStart(Optional ByVal doHotkey As Boolean = False, Optional ByVal changeSimpleMode As Boolean = False, Optional ByVal MessageKey As String = "")
        startOf(THIS & "reStart")

        '' タイマーを確保している時は停止しておく
        f.MabatakiTimer.Enabled = False
        ' Both timers are stopped before unregistering and disposing, so no tick runs against a
        ' form being torn down.
        f.StyleTimer.Enabled = False

        '' 各フォームのホットキー登録を解除
        f.Unregister()

        '' 破棄
        disposeForm()

        '' 再初期化
        init(doHotkey, changeSimpleMode, MessageKey)

        endOf(THIS & "reStart")
    End Sub


    ''' <summary>
    ''' メインフォームおよびそのサブフォームを破棄します
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub disposeForm()
        startOf(THIS & "disposeForm")

        ''メインフォームおよび全てのもウィンドウを消す
        frmInput.Dispose()
        frmOutput.Dispose()
        ' The main form is disposed last, after its sub-forms.
        f.Dispose()

        endOf(THIS & "disposeForm")
    End Sub

    ''' <summary>
    ''' いもうとランチャーを終了します。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub terminate()
        startOf(THIS & "terminate")

        ' The current SimpleMode is written back to PREF/STYLE through boolToStr before the forms
        ' close.
        AppConf("PREF/STYLE") = boolToStr(SimpleMode)

        '' すべてのフォームクローズ
        frmOutput.Close()
        frmInput.Close()
        f.Close()

        endOf(THIS & "terminate")
        End
    End Sub

End Module
