' Animates Label3 on the progress form as a cycling dot indicator, driven by Timer1, which
' ProgressDialog starts at a 500 ms interval.
Imports Microsoft.Win32

Public Class frmMain

	Public Sub New()
		MyBase.New()

		'この呼び出しは Windows フォーム デザイナで必要です。
		InitializeComponent()

	End Sub

    Dim TimerCount As Integer = 0

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Try
            ' Each tick removes every dot, then adds TimerCount Mod 5 + 1 dots, so the label
            ' cycles from 1 to 5 dots; the first tick gives two. Errors are ignored.
            Label3.Text = Replace(Label3.Text, "・", "")
            TimerCount += 1
            Select Case TimerCount Mod 5
                Case 0
                    Label3.Text &= "・"
                Case 1
                    Label3.Text &= "・・"
                Case 2
                    Label3.Text &= "・・・"
                Case 3
                    Label3.Text &= "・・・・"
                Case 4
                    Label3.Text &= "・・・・・"
            End Select

        Catch ex As Exception
            '全OSで動作するため
            '全てのエラーは無視する
        End Try


    End Sub

End Class
