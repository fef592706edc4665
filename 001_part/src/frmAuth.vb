' Collects a PIN and passes it to AppMain.getAuthKey when the button is clicked or Enter is
' pressed. The program ends after any non-blank PIN has been tried, on Escape, or when the form
' closes, while a blank PIN only offers to reopen the authorization page.
Imports System.Windows.Forms

Public Class frmAuth

    Private Sub cmdAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAuth.Click

        Call execAuth()

    End Sub

    Private Sub txtPIN_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPIN.KeyDown

        If e.KeyCode = Keys.Enter Then

            Call execAuth()

            ' Marks Enter as consumed so the text box does no further processing of it.
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then

            End
        End If
    End Sub

    ''' <summary>
    ''' PINコードをkeyに変換する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub execAuth()

        If Trim(txtPIN.Text) <> "" Then
            If AppMain.getAuthKey(Trim(txtPIN.Text)) Then
                MsgBox("PINコードの認証に成功しました！")
            Else
                MsgBox("PINコードの認証に失敗しました。いもうとぅいっとを再度開きなおしてください")

            End If
            End
        Else
            If MsgBox("PINコードを入力してください。もう一度Twitterの認証ページを開きますか？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                AppMain.openPINPage()
            End If

        End If
    End Sub

    Private Sub frmAuth_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        End
    End Sub
End Class
