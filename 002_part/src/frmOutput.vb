''' <summary>
''' モデルの応答を表示する吹き出しです
''' </summary>
Public Class frmOutput

    Const THIS As String = "frmOutput."

    Private Sub frmOutput_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Util.startOf(THIS & "frmOutput_Load")
        ' The CONF offsets are text converted implicitly, e.g. main form Left 100 with MBAL_LEFT
        ' "-50" places the balloon at 50.
        Me.Left = ConfigManager.frmMainLeft + ConfigManager.ModelConf("CONF/MBAL_LEFT")
        Me.Top = ConfigManager.frmMainTop + ConfigManager.ModelConf("CONF/MBAL_TOP")
        Call Util.endOf(THIS & "frmOutput_Load")
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H80 'タスクバーに表示しない
            Return cp
        End Get
    End Property
End Class
