' Interprets one line typed by the user, starts whatever it names and returns the ModelData that
' describes the reply. The input is split at its first "|" into a command and a parameter. The
' command is then looked up with ConfigManager.getCommandInfo. An unregistered command is handled
' by its shape: a "?" search, an http/https URL, a conversation entry, or otherwise a shell
' launch. A registered command either maps to one of the $TTPC_ markers, which only return a model
' whose Action the caller acts on, or is launched with its stored path and arguments.
' Process.Start failures are caught and turned into the CMD/エラー model carrying the exception
' message.
Imports System.Web

''' <summary>
''' 入力されたコマンドに応答します
''' </summary>
''' <remarks></remarks>
Module CommandExecuter

    ''' <summary>
    ''' Prefix for startOf and endOf trace names.
    ''' </summary>
    Private Const THIS As String = "CommandExecuter."

    ''' <summary>
    ''' 入力されたコマンドに応答します。
    ''' </summary>
    ''' <returns>応答データ</returns>
    ''' <remarks></remarks>
    Public Function execute(ByVal inputcmd As String) As ConfigManager.ModelData

        startOf(THIS & "execute")

        Dim cominfo As ConfigManager.CommandInfo

        '' コマンド部分とパラメーター区切り
        Dim comand As String = ""
        Dim param As String = ""
        ' Only the first bar splits, because InStr is 1-based: "notepad|a|b" gives command
        ' "notepad" and parameter "a|b", and "x|" gives an empty parameter.
        If InStr(inputcmd, "|") > 0 Then
            Dim tmppos As Integer = InStr(inputcmd, "|")
            comand = Left(inputcmd, tmppos - 1)
            param = Mid(inputcmd, tmppos + 1)
            log("コマンドと引数を分割しました（コマンド：" & comand & "/引数：" & param & "）", "")
        Else
            comand = inputcmd
            log("引数はありません", "")
        End If

        '' オートコレクトを利用して自作コマンドかチェック
        log("コマンドの登録有無を確認します", "")
        cominfo = ConfigManager.getCommandInfo(comand)

        ' A Nothing Command field is the sign that no registered command matched.
        If IsNothing(cominfo.Command) Then

            '' 未登録の場合は頭文字で原則的な処理をする
            log("登録はありません。解釈処理を開始します", "")
            ' Both the ASCII and the full-width question mark are accepted. "?cats" searches
            ' "cats", URL-encoded and appended to the trimmed PREF/GOOGLE_URL; any "|" parameter
            ' is not used here.
            If Left(comand, 1) = "?" Or Left(comand, 1) = "？" Then

                '' 先頭の「?」を、GoogleURLを結合して検索をかける
                log("Google検索対象として処理します", "")
                ' PREF/NEWIE "1" opens a new Internet Explorer window through late-bound COM; any
                ' other value lets the shell open the URL with its default handler.
                If AppConf("PREF/NEWIE") = "1" Then
                    log("IEウィンドウを新たに生成します", "")
                    Dim browserObject As Object = CreateObject("InternetExplorer.Application")
                    browserObject.Visible = True
                    browserObject.Navigate2(Trim(AppConf("PREF/GOOGLE_URL")) & HttpUtility.UrlEncode(Mid(comand, 2)))
                Else
                    log("Shellで直接実行します", "")
                    System.Diagnostics.Process.Start(Trim(AppConf("PREF/GOOGLE_URL")) & HttpUtility.UrlEncode(Mid(comand, 2)))
                End If

                '' モデル定義を取得
                log("Google検索実行時の返却UI設定を取得します", "")
                execute = ConfigManager.getModelData("CMD/SEARCH", Mid(comand, 2))

            ElseIf Left(comand, 7) = "http://" Or Left(comand, 8) = "https://" Then

                '' HTTP/HTTPSで始まっていればURLのオープンとして処理
                log("URLとして処理します", "")
                ' The whole command is passed as the URL, not encoded; the parameter is again not
                ' used.
                If AppConf("PREF/NEWIE") = "1" Then
                    log("IEウィンドウを新たに生成します", "")
                    Dim browserObject As Object = CreateObject("InternetExplorer.Application")
                    browserObject.Visible = True
                    browserObject.Navigate2(comand)
                Else
                    log("Shellで直接実行します", "")
                    System.Diagnostics.Process.Start(comand)
                End If

                '' モデル定義を取得
                log("URLオープン時の返却UI設定を取得します", "")
                execute = ConfigManager.getModelData("CMD/URL", comand)

            Else

                '' これ以外は会話チェック
                log("会話データの登録有無を確認します", "")
                Dim convcheck As ConfigManager.ModelData
                convcheck = ConfigManager.getModelData(comand)
                ' A conversation reply exists only when the looked-up model has a non-empty
                ' Message.
                If Not convcheck.Message = "" Then
                    log("登録がありました。会話として処理します", "")
                    execute = convcheck
                Else

                    '' データ登録がない場合はシェルに丸投げ（@置き換え）
                    log("登録がありませんでした。入力値をそのままShellで実行します", "")
                    ' "@tool.exe" becomes AppPath() & "extention\tool.exe"; names without "@" are
                    ' passed to the shell unchanged.
                    If Left(comand, 1) = "@" Then
                        log("@マークをextentionに展開します：" & AppPath() & "extention\", "")
                        comand = AppPath() & "extention\" & Mid(comand, 2)
                    End If

                    '' 実行
                    Try
                        ' The "|" parameter becomes the process arguments; a missing file or other
                        ' launch failure lands in the Catch below.
                        System.Diagnostics.Process.Start(comand, param)

                        '' 実行結果を取得
                        log("実行しました。コマンド実行時のメッセージを返却します", "")
                        ' The expanded command, not the raw input, is passed as the second
                        ' argument.
                        execute = ConfigManager.getModelData("CMD/コマンド実行", comand)

                    Catch ex As Exception

                        '' レスポンスのみ作成
                        execute = ConfigManager.getModelData("CMD/エラー", ex.Message)
                        log("実行しましたがエラーになりました。その旨返却します", "")

                    End Try
                End If
            End If

        Else

            '' コマンドが登録されていた場合
            Select Case cominfo.ExecutionPath

                ' Values starting with $TTPC_ are markers, not paths; nothing is closed or shown
                ' here, only the model is returned for the caller to act on.
                Case "$TTPC_EXIT"

                    '' 終了コマンドとして処理
                    log("いもうとランチャー終了コマンドとして処理します", "")
                    execute = ConfigManager.getModelData("CMD/終了", comand)

                Case "$TTPC_HIDE"

                    '' 非表示コマンドとして処理
                    log("いもうとランチャー非表示コマンドとして処理します", "")
                    ' Only Action is set, with no lookup, so the other fields keep their defaults.
                    execute = New ConfigManager.ModelData() With {
                        .Action = "CMD/非表示"
                    }

                Case "$TTPC_EDIT"

                    '' 設定画面表示コマンドとして処理
                    log("いもうとランチャー設定画面表示コマンドとして処理します", "")
                    execute = ConfigManager.getModelData("CMD/設定", comand)

                Case "$TTPC_MODEL"

                    '' モデル編集コマンドとして処理
                    log("いもうとランチャーモデル編集コマンドとして処理します", "")
                    Dim tmp As ConfigManager.ModelData = ConfigManager.getModelData("CMD/モデル", comand)
                    ' An empty Action means no CMD/モデル entry is configured, so a fallback model is
                    ' filled in and the command still yields a usable reply.
                    If tmp.Action = "" Then
                        tmp.Action = "CMD/モデル"
                        tmp.DereMin = "1"
                        tmp.TsunMax = "9"
                        tmp.Image = "main.png"
                        tmp.Message = "「CMD/モデル」に対応する応答メッセージが未登録です"
                    End If
                    execute = tmp

                Case "$TTPC_CHANGE"

                    '' 形態変更コマンドとして処理
                    log("表示切替コマンドとして処理します", "")
                    execute = New ConfigManager.ModelData() With {
                        .Action = "CMD/表示変更"
                    }

                Case Else

                    '' 登録済みは実行
                    log("登録コマンドとして処理します", "")

                    ''　書く変数初期化
                    Dim startInfo As New ProcessStartInfo

                    ' With shell execute, FileName may also be a document or URL; WorkingDirectory
                    ' sets the directory of the started process.
                    startInfo.UseShellExecute = True
                    startInfo.WorkingDirectory = cominfo.WorkDirectory
                    log("作業ディレクトリ：" & startInfo.WorkingDirectory, "")

                    '' 引数含み補正
                    If InStr(cominfo.ExecutionPath, "|") > 0 Then
                        Dim iTmppos As Integer = InStr(cominfo.ExecutionPath, "|")
                        startInfo.FileName = Left(cominfo.ExecutionPath, iTmppos - 1)
                        startInfo.Arguments = Mid(cominfo.ExecutionPath, iTmppos + 1)
                        log("パスに引数が含まれていたため分割しました（実行パス：" & startInfo.FileName & "/引数：" & startInfo.Arguments & "）", "")
                    Else
                        startInfo.FileName = cominfo.ExecutionPath
                        log("実行パス：" & startInfo.FileName, "")
                    End If

                    '' extentionパス展開
                    If Left(startInfo.FileName, 1) = "@" Then
                        log("@マークをextentionに展開します：" & AppPath() & "extention\", "")
                        startInfo.FileName = AppPath() & "extention\" & Mid(startInfo.FileName, 2)
                    End If

                    '' フォーム入力を場所置き換え
                    If param <> "" Then
                        ' Every <EXECARG> is replaced with the typed parameter and every
                        ' <EXECARG_ESC> with it URL-encoded; without a placeholder the parameter is
                        ' appended after a space. Example: "/open <EXECARG>" with "a.txt" gives
                        ' "/open a.txt". With no parameter both placeholders are removed.
                        If InStr(startInfo.Arguments, "<EXECARG>") > 0 Or InStr(startInfo.Arguments, "<EXECARG_ESC>") > 0 Then
                            ' UrlEncode turns spaces into plus signs: parameter "a b" puts "a+b"
                            ' in place of <EXECARG_ESC> and "a b" in place of <EXECARG>.
                            startInfo.Arguments = Replace(startInfo.Arguments, "<EXECARG_ESC>", HttpUtility.UrlEncode(param))
                            startInfo.Arguments = Replace(startInfo.Arguments, "<EXECARG>", param)
                            log("フォームで引数があったため指定位置に追加しました：" & startInfo.Arguments, "")
                        Else
                            ' With no stored arguments, this yields a leading space, for example "
                            ' a.txt".
                            startInfo.Arguments &= " " & param
                            log("フォームで引数があったため末尾に追加しました：" & startInfo.Arguments, "")
                        End If
                    Else
                        startInfo.Arguments = Replace(startInfo.Arguments, "<EXECARG>", "")
                        startInfo.Arguments = Replace(startInfo.Arguments, "<EXECARG_ESC>", "")
                    End If

                    '' 実行
                    Try
                        log("Shellで実行します", "")
                        System.Diagnostics.Process.Start(startInfo)

                        '' メッセージとイメージを取得
                        log("実行しました。登録コマンドに応じたカスタムメッセージを取得します", "")
                        ' Custom replies are keyed "CMD/" plus the command name, for example
                        ' "CMD/memo", and receive the final arguments as a third value.
                        Dim responcebody As ConfigManager.ModelData = ConfigManager.getModelData("CMD/" & comand, comand, startInfo.Arguments)

                        '' メッセージとイメージがある場合
                        If Not responcebody.Message = "" And Not responcebody.Image = "" Then
                            log("カスタムメッセージが見つかりましたので返却します", "")
                            execute = responcebody

                        Else
                            '' ない場合はコマンド実行時メッセージを返却
                            log("カスタムメッセージが見つかりませんでした。コマンド実行汎用メッセージを取得して返却します", "")
                            execute = ConfigManager.getModelData("CMD/コマンド実行", comand)
                        End If

                    Catch ex As Exception

                        log("登録コマンドとして実行しましたがエラーが発生しました。その旨返却します", "")
                        ' The exception text is passed on so the error reply can show it.
                        execute = ConfigManager.getModelData("CMD/エラー", ex.Message)

                    End Try

            End Select
        End If

        ' Every branch above assigns execute, which is the value this function returns.
        endOf(THIS & "execute")

    End Function

End Module
