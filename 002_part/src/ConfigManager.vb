''' <summary>
''' 設定ファイル・コマンドファイル・モデルデータを読み書きします。
''' </summary>
''' <remarks>どのファイルも「キー&lt;TAB&gt;値」の行で、#で始まる行とタブのない行は読み飛ばします。</remarks>
Module ConfigManager

    ''' <summary>
    ''' Prefix joined to method names for the startOf and endOf trace calls, e.g.
    ''' "ConfigManager.init".
    ''' </summary>
    Private Const THIS As String = "ConfigManager."
    Private Const SETTING_FILE As String = "setting.txt"
    Private Const COMMAND_FILE As String = "command.txt"
    ''' <summary>
    ''' Read from inside the model folder chosen in init, not straight from AppPath().
    ''' </summary>
    Private Const MODEL_FILE As String = "model.txt"

    ''' <summary>応答データ</summary>
    Public Structure ModelData
        ''' <summary>
        ''' getModelData sets this to the key it looked up, or to an empty string when that key has
        ''' no responses, so callers can test it for a miss.
        ''' </summary>
        Public Action As String
        Public DereMin As String
        Public TsunMax As String
        Public Image As String
        Public Message As String
    End Structure

    ''' <summary>登録コマンド</summary>
    Public Structure CommandInfo
        Public Command As String
        Public ExecutionPath As String
        Public WorkDirectory As String
        ''' <summary>
        ''' Holds "Yes" when the command is hidden and an empty string otherwise; frmConfig writes
        ''' and reads exactly "Yes".
        ''' </summary>
        Public DontShow As String
    End Structure

    ''' <summary>
    ''' Key to value pairs from setting.txt, rebuilt on every init and written back sorted by
    ''' saveAppConfig.
    ''' </summary>
    Public AppConf As Hashtable
    ''' <summary>
    ''' Only keys starting with "CONF/", each mapped to its second field.
    ''' </summary>
    Public ModelConf As Hashtable
    ''' <summary>
    ''' Each "AREA/" key maps to its whole line joined again with tabs, key included, so
    ''' "AREA/X&lt;TAB&gt;1&lt;TAB&gt;2" is stored as that same text.
    ''' </summary>
    Public AreaConf As Hashtable
    ''' <summary>
    ''' Keyed by bare file name such as "face.png", so getModelData's image field can name a file in
    ''' the model folder.
    ''' </summary>
    Public Images As Dictionary(Of String, Bitmap)
    Public CommandList As List(Of CommandInfo)
    ''' <summary>
    ''' Read from PREF/STYLE on the first init only, then kept and toggled across later inits.
    ''' </summary>
    Public SimpleMode As Boolean
    ''' <summary>
    ''' Main form position; frmOutput adds the CONF/MBAL_LEFT and CONF/MBAL_TOP offsets to it to
    ''' place the balloon.
    ''' </summary>
    Public frmMainLeft As Integer
    Public frmMainTop As Integer

    ''' <summary>
    ''' Keeps later inits from reading PREF/STYLE again, so a mode switched at run time survives a
    ''' reload.
    ''' </summary>
    Private Loaded As Boolean = False
    ''' <summary>
    ''' Response key to all of its rows, each row being the full split line: key, image, message and
    ''' any further fields.
    ''' </summary>
    Private Responses As Dictionary(Of String, List(Of String()))

    ''' <summary>
    ''' 設定・コマンド・モデルを読み込みます
    ''' </summary>
    ''' <param name="changeSimpleMode">Trueならシンプルモードとモデルモードを切り替えます</param>
    Public Sub init(ByVal changeSimpleMode As Boolean)
        startOf(THIS & "init")

        '' 設定ファイル
        AppConf = New Hashtable
        ' A later line with the same key overwrites an earlier one, and fields after the second
        ' are dropped.
        For Each buf As String() In readLines(SETTING_FILE)
            AppConf(buf(0)) = buf(1)
        Next

        '' 表示形態は初回のみ設定ファイルから決める
        If Not Loaded Then
            ' A missing key or any value other than "1" gives False, so model mode is the default.
            SimpleMode = (AppConf("PREF/STYLE") = "1")
            Loaded = True
        End If
        ' The toggle is applied after the first-run read, so each init(True) flips whatever mode
        ' is current.
        If changeSimpleMode Then SimpleMode = Not SimpleMode
        log("シンプルモード：" & CStr(SimpleMode), "")

        '' コマンドファイル
        CommandList = New List(Of CommandInfo)
        For Each line As String In IO.File.ReadAllLines(AppPath() & COMMAND_FILE, System.Text.Encoding.UTF8)
            ' Unlike readLines, lines without a tab are kept here, since a command may have no
            ' path yet.
            If Trim(line) <> "" And Not line.StartsWith("#") Then
                ' The three padding tabs make sure buf has at least four elements, e.g. "notepad"
                ' splits into "notepad", "", "", "" and extra padding is ignored.
                Dim buf() As String = Split(line & vbTab & vbTab & vbTab, vbTab)
                CommandList.Add(New CommandInfo With {.Command = buf(0), .ExecutionPath = buf(1), .WorkDirectory = buf(2), .DontShow = buf(3)})
            End If
        Next

        '' モデル
        Dim modelFolder As String = AppConf("PREF/MODEL") & "\"
        ' Simple mode always uses the fixed folder and ignores PREF/MODEL.
        If SimpleMode Then modelFolder = "model_simple\"
        ModelConf = New Hashtable
        AreaConf = New Hashtable
        Responses = New Dictionary(Of String, List(Of String()))
        For Each buf As String() In readLines(modelFolder & MODEL_FILE)
            If buf(0).StartsWith("CONF/") Then
                ModelConf(buf(0)) = buf(1)
            ElseIf buf(0).StartsWith("AREA/") Then
                AreaConf(buf(0)) = Join(buf, vbTab)
            ElseIf buf.Length >= 3 Then
                If Not Responses.ContainsKey(buf(0)) Then Responses(buf(0)) = New List(Of String())
                Responses(buf(0)).Add(buf)
            End If
        Next

        '' 画像はファイル名で引けるようにする
        Images = New Dictionary(Of String, Bitmap)
        ' GetFiles is not recursive, so only images directly in the model folder are loaded.
        For Each path As String In IO.Directory.GetFiles(AppPath() & modelFolder)
            Select Case LCase(IO.Path.GetExtension(path))
                Case ".png", ".gif", ".jpg", ".bmp"
                    ' The outer Bitmap copies the decoded image, so it no longer needs the
                    ' MemoryStream that GDI+ otherwise keeps reading; the extension test is
                    ' case-insensitive through LCase.
                    Images(IO.Path.GetFileName(path)) = New Bitmap(New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(path))))
            End Select
        Next

        endOf(THIS & "init")
    End Sub

    ''' <summary>
    ''' タブを含む行を読み、タブで分割して返します
    ''' </summary>
    Private Function readLines(ByVal fileName As String) As List(Of String())
        readLines = New List(Of String())
        For Each line As String In IO.File.ReadAllLines(AppPath() & fileName, System.Text.Encoding.UTF8)
            ' Blank lines have no tab and drop out too; Split keeps empty fields, so
            ' "A<TAB><TAB>B" gives "A", "", "B".
            If InStr(line, vbTab) > 0 And Not line.StartsWith("#") Then
                readLines.Add(Split(line, vbTab))
            End If
        Next
    End Function

    ''' <summary>
    ''' 登録コマンドを探します
    ''' </summary>
    ''' <returns>登録がなければCommandがNothingのCommandInfo</returns>
    Public Function getCommandInfo(ByVal command As String) As CommandInfo
        ' Linear search; with duplicate names the first entry in file order wins.
        For Each info As CommandInfo In CommandList
            If info.Command = command Then Return info
        Next
        ' A default structure has every field Nothing, so callers check Command for Nothing to
        ' detect a miss.
        Return New CommandInfo
    End Function

    ''' <summary>
    ''' キーに対応する応答をひとつ選んで返します
    ''' </summary>
    ''' <param name="key">応答のキー（CMD/～ または会話）</param>
    ''' <param name="arg1">本文の&lt;ARG1&gt;を置き換える文字列</param>
    ''' <param name="arg2">本文の&lt;ARG2&gt;を置き換える文字列</param>
    ''' <returns>応答がなければActionが空のModelData</returns>
    Public Function getModelData(ByVal key As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") As ModelData
        If Not Responses.ContainsKey(key) Then
            log("応答が未登録です：" & key, "")
            Return New ModelData With {.Action = "", .Image = "", .Message = ""}
        End If
        ' Picks one row of the key's list at the index Util.getRandom returns for the row count.
        Dim buf() As String = Responses(key)(Util.getRandom(Responses(key).Count))
        ' ARG1 is replaced before ARG2, so "hi <ARG1>" with arg1 "Bob" gives "hi Bob", and an arg1
        ' that itself contains "<ARG2>" is then replaced by arg2 as well.
        Return New ModelData With {.Action = key, .Image = buf(1), .Message = Replace(Replace(buf(2), "<ARG1>", arg1), "<ARG2>", arg2)}
    End Function

    ''' <summary>
    ''' アプリ名を返します
    ''' </summary>
    Public Function getAppName() As String
        ' A missing CONF/APPNAME gives Nothing, which Trim turns into an empty string, so the
        ' fixed name is used.
        If Trim(ModelConf("CONF/APPNAME")) <> "" Then Return Trim(ModelConf("CONF/APPNAME"))
        Return "いもうとランチャー"
    End Function

    ''' <summary>
    ''' 設定ファイルを書き戻します
    ''' </summary>
    Public Sub saveAppConfig()
        startOf(THIS & "saveAppConfig")
        Dim keys As New List(Of String)
        For Each key As String In AppConf.Keys
            keys.Add(key)
        Next
        ' Sorting keeps the file order stable across saves; the header line starts with "#" and is
        ' skipped on the next read.
        keys.Sort()
        Dim Write As String = "#いもうとランチャー 設定" & vbNewLine
        For Each key As String In keys
            ' Keys with empty values are still written as "key<TAB>", so readLines finds the tab
            ' and keeps them.
            Write = Write & key & vbTab & AppConf(key) & vbNewLine
        Next
        IO.File.WriteAllText(AppPath() & SETTING_FILE, Write, System.Text.Encoding.UTF8)
        endOf(THIS & "saveAppConfig")
    End Sub

    ''' <summary>
    ''' コマンドファイルを書き戻します
    ''' </summary>
    Public Sub saveCommandList()
        startOf(THIS & "saveCommandList")
        Dim Write As String = ""
        For Each info As CommandInfo In CommandList
            ' All four fields are always written, empty ones included, and no header is added, so
            ' init reads the file back field for field.
            Write = Write & info.Command & vbTab & info.ExecutionPath & vbTab & info.WorkDirectory & vbTab & info.DontShow & vbNewLine
        Next
        IO.File.WriteAllText(AppPath() & COMMAND_FILE, Write, System.Text.Encoding.UTF8)
        endOf(THIS & "saveCommandList")
    End Sub

End Module
