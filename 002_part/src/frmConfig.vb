''' <summary>
''' コマンドの設定画面です。保存するとコマンドファイルを書き換えて再起動します。
''' </summary>
Public Class frmConfig

    Const THIS As String = "frmConfig."

    ''' <summary>編集中のコマンド一覧</summary>
    Private Commands As List(Of ConfigManager.CommandInfo)

    Private Sub frmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Util.startOf(THIS & "frmConfig_Load")
        ' Copies the list, and since CommandInfo is a Structure, edits here leave the module's
        ' entries untouched until Save.
        Commands = New List(Of ConfigManager.CommandInfo)(ConfigManager.CommandList)
        showCommands(-1)
        Call Util.endOf(THIS & "frmConfig_Load")
    End Sub

    ''' <summary>
    ''' 一覧を表示しなおします
    ''' </summary>
    ''' <param name="index">選択する行（-1で選択なし）</param>
    Private Sub showCommands(ByVal index As Integer)
        lstCommand.Items.Clear()
        For Each info As ConfigManager.CommandInfo In Commands
            lstCommand.Items.Add(info.Command)
        Next
        ' Setting a non-negative index raises SelectedIndexChanged, which fills the input boxes;
        ' -1 leaves them as they were.
        lstCommand.SelectedIndex = index
        ' Edit, separator and delete all need a selected row, so they are enabled only when index
        ' is at least 0.
        cmdEdit.Enabled = (index >= 0)
        cmdHR.Enabled = (index >= 0)
        cmdDelete.Enabled = (index >= 0)
    End Sub

    ''' <summary>
    ''' 入力欄の内容をCommandInfoにします
    ''' </summary>
    Private Function getInput() As ConfigManager.CommandInfo
        Dim info As New ConfigManager.CommandInfo
        info.Command = Trim(txtCommand.Text)
        info.ExecutionPath = Trim(txtExecutionPath.Text)
        info.WorkDirectory = Trim(txtWorkDirectory.Text)
        info.DontShow = IIf(chkDontShow.Checked, "Yes", "")
        Return info
    End Function

    Private Sub lstCommand_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstCommand.SelectedIndexChanged
        ' Runs with -1 after Items.Clear or showCommands(-1), when there is no row to copy.
        If lstCommand.SelectedIndex < 0 Then Exit Sub
        Dim info As ConfigManager.CommandInfo = Commands(lstCommand.SelectedIndex)
        txtCommand.Text = info.Command
        txtExecutionPath.Text = info.ExecutionPath
        txtWorkDirectory.Text = info.WorkDirectory
        chkDontShow.Checked = (info.DontShow = "Yes")
        cmdEdit.Enabled = True
        cmdHR.Enabled = True
        cmdDelete.Enabled = True
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        ' Names that are blank after trimming are refused, which keeps empty command rows out of
        ' the file.
        If Trim(txtCommand.Text) = "" Then Exit Sub
        Commands.Add(getInput())
        showCommands(Commands.Count - 1)
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        Dim index As Integer = lstCommand.SelectedIndex
        If index < 0 Or Trim(txtCommand.Text) = "" Then Exit Sub
        Commands(index) = getInput()
        showCommands(index)
    End Sub

    Private Sub cmdHR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHR.Click
        Dim index As Integer = lstCommand.SelectedIndex
        If index < 0 Then Exit Sub
        '' 選択行の下に区切り線を入れる
        Commands.Insert(index + 1, New ConfigManager.CommandInfo With {.Command = "[区切り線]", .ExecutionPath = "", .WorkDirectory = "", .DontShow = ""})
        ' Selecting the new row makes the handler copy the separator into the input boxes.
        showCommands(index + 1)
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim index As Integer = lstCommand.SelectedIndex
        If index < 0 Then Exit Sub
        Commands.RemoveAt(index)
        ' Indexes shift after RemoveAt, so nothing stays selected and the edit buttons are
        ' disabled again.
        showCommands(-1)
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Call Util.startOf(THIS & "cmdSave_Click")
        ' The form's list itself becomes the module's list, and saveCommandList writes it out
        ' next.
        ConfigManager.CommandList = Commands
        ConfigManager.saveCommandList()
        Me.Close()
        ' The main form's size and location are stored in AppInitializer before reStart is called
        ' with the "CMD/設定保存" response key.
        AppInitializer.fSizeBefore = AppInitializer.f.Size
        AppInitializer.fLocBefore = AppInitializer.f.Location()
        AppInitializer.reStart(False, False, "CMD/設定保存")
        Call Util.endOf(THIS & "cmdSave_Click")
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
End Class
