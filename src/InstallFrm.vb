' Runs the setup sequence on the caller's thread while a ProgressDialog on its own thread shows
' each step. runInstall installs .NET Framework 4.6 if it is missing, then the report runtime if
' it is missing, and imports an intermediate certificate when Common.OSID is 2 or higher. It then
' either runs the upgrade through ClsMain or installs the application. Each step marks its dialog
' row by Common.jobCounter - 1 and ends by setting frm.Value, which advances Common.jobCounter, so
' the steps must keep this order. The form itself only hosts the work and is shrunk to nothing on
' load.
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Threading
Imports System.IO
Imports System.Net.NetworkInformation

Public Class InstallFrm

	''' <summary>
	''' frm and ugWork must not be Nothing before runInstall runs, because every step uses both
	''' without checking.
	''' </summary>
	Public Sub New(ByRef parafrm As ProgressDialog, ByVal paraUgWork As ClsUpGrade)
		MyBase.New()

		'この呼び出しは Windows フォーム デザイナで必要です。
		InitializeComponent()

        frm = parafrm
        ugWork = paraUgWork

	End Sub

    Private frm As ProgressDialog       '進捗バー，メッセージ表示するためにして(上位からの受け渡し)
    Private ErrMsg As String
    Private ugWork As ClsUpGrade

    '''<summary>
    '''バーチャルストア環境実行モジュール　
    '''</summary>
    Public Function runInstall() As Integer

        ' Return codes are 71 when there is no network, 50 when the .NET installer file is
        ' missing, 51 when the certificate import fails and 99 when the .NET install or the
        ' upgrade fails. Crystal Reports and application install failures return the installer's
        ' own code.
        Try

            'インストールの状態確認
            Dim cfm As New ClsConfirm

            'インストールのモジュール
            Dim ins As New ClsInstall(ugWork)

            Dim ReturnCode As Integer

            'インストール開始
            '=======================================================
            '.NET Framework 4 インストール確認
            '=======================================================
            frm.ImageNow = Common.jobCounter - 1
            frm.Message = ".NET Framework 4.6 インストール確認中"
            ' DoEvents pumps only this thread's messages, since the dialog repaints on its own
            ' thread. The 500 ms sleep keeps each status text on screen before the work starts.
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(500)

            ugWork.WriteLog(".NET Framework 4.6 インストール確認開始", False)
            ' A False result from checkFrameWork4Reg means the framework is absent. The installer
            ' file is then looked for in Common.AppPath before any network check.
            If cfm.checkFrameWork4Reg(ugWork) = False Then
                ugWork.WriteLog(".NET Framework 4.6 インストール確認終了", False)

                'インストーラがある場合，インストール
                If File.Exists(Path.Combine(Common.AppPath, Common._DF_46_EXE)) Then
                    'インターネットに接続確認
                    If NetworkInterface.GetIsNetworkAvailable() = True Then
                        ugWork.WriteLog("ネットワークに接続されている", False)
                    Else
                        ugWork.WriteLog("ネットワークに接続されていない", False)
                        Call frm.MessageBoxShow(".NET Framework 4.6をインストールするためには、インターネット接続が必要です。" & vbCrLf & _
                                                                    "インターネットに接続されていることを確認し、再度セットアップを実行してください。", _
                                                                    "インターネット接続確認", MsgBoxStyle.Exclamation)
                        Return 71
                    End If

                    frm.Message = ".NET Framework 4.6 インストール中"
                    Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(500)
                    ugWork.WriteLog(".NET Framework 4.6 インストール開始", False)

                    ' On failure the row shows the error image and both flags are set before
                    ' returning. The report, certificate and application steps follow the same
                    ' pattern.
                    If ins.Framework4Install() = False Then
                        ugWork.WriteLog(".NET Framework 4.6 インストールエラー", True)
                        frm.ImageError() = Common.jobCounter - 1
                        Common.ErrorFlag = True        'インストール終了のフラグ、失敗する
                        MyEndFlg = True                'インストール終了のフラグ、成功
                        Return 99
                    End If

                    ugWork.WriteLog(".NET Framework 4.6 インストール完了", False)
                    frm.ImageOK = Common.jobCounter - 1
                Else
                    ' Without the installer file the run stops with 50, and the dialog row shows
                    ' the error image.
                    ugWork.WriteLog(".NET Framework 4.6 インストーラが存在しない", False)
                    frm.ImageError() = Common.jobCounter - 1
                    Call frm.MessageBoxShow(".NET Framework 4.6がインストールされていなかったため、処理を中断しました" & vbCrLf & _
                                            ".NET Framework 4.6をインストールしてから再度実行してください", _
                                            ".NET Framework 4.6インストールエラー", MsgBoxStyle.Exclamation)
                    Common.ErrorFlag = True        'インストール終了のフラグ、失敗する
                    MyEndFlg = True                'インストール終了のフラグ、成功
                    Return 50
                End If
            Else
                ugWork.WriteLog(".NET Framework 4.6 インストール確認終了", False)
                frm.ImageOK = Common.jobCounter - 1
            End If
            ' The Value setter ignores the number it is given: once the dialog is showing, it adds
            ' 1 to Common.jobCounter and moves the bar there. With jobCounter at 1, this step
            ' marked row 0, and afterwards jobCounter is 2, so the report step marks row 1.
            frm.Value = Common.jobCounter

            '=======================================================
            'Crystal Reports Runtimeインストール確認
            '=======================================================
            frm.ImageNow = Common.jobCounter - 1
            frm.Message = "Crystal Reports Runtime インストール確認中"
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(500)

            ugWork.WriteLog("Crystal Reports Runtime インストール確認開始", False)
            ' InstallApp gets the runtime's registration name, and False means the runtime is not
            ' installed. Its installer then runs, and any nonzero exit code is shown, logged and
            ' returned unchanged.
            If cfm.InstallApp(Common.CryRepoRuntimeRegName) = False Then
                ugWork.WriteLog("Crystal Reports Runtime インストール確認終了", False)

                frm.Message = "Crystal Reports Runtime インストール中"
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(500)
                ugWork.WriteLog("Crystal Reports Runtime インストール開始", False)

                ReturnCode = ins.CrystalReportsRuntime_Install()
                If ReturnCode <> 0 Then
                    ugWork.WriteLog("Crystal Reports Runtime インストールエラー" & vbCrLf & _
                                    "エラーコード：" & ReturnCode, True)
                    frm.ImageError() = Common.jobCounter - 1
                    Call frm.MessageBoxShow("Crystal Reports Runtime のインストールできませんでした。[" & _
                                            ReturnCode & "]", "Crystal Reports Runtime インストールエラー", MsgBoxStyle.Exclamation)
                    Common.ErrorFlag = True        'インストール終了のフラグ、失敗する
                    MyEndFlg = True                'インストール終了のフラグ、成功
                    Return ReturnCode
                End If

                ugWork.WriteLog("Crystal Reports Runtime インストール完了", False)
                frm.ImageOK = Common.jobCounter - 1
            Else
                ugWork.WriteLog("Crystal Reports Runtime インストール確認終了", False)
                frm.ImageOK = Common.jobCounter - 1
            End If
            frm.Value = Common.jobCounter

            '' ===================================================================================================================
            '' 2011/02/02 通信用中間証明書インポート
            '' ===================================================================================================================
            If Common.OSID >= 2 Then
                frm.ImageNow = Common.jobCounter - 1
                frm.Message = "通信用中間証明書 インポート中"
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(500)

                ugWork.WriteLog("通信用中間証明書 インポート開始", False)
                ' A failed import returns 51 after the message box, so the later steps never run.
                If ins.JX_Cert_Import() = False Then
                    ugWork.WriteLog("通信用中間証明書インポートエラー" & vbCrLf & _
                                    "エラーコード：" & ReturnCode, True)
                    Call frm.MessageBoxShow("通信用中間証明書のインポートできませんでした", _
                                            "通信用中間証明書 インポートエラー", MsgBoxStyle.Exclamation)
                    frm.ImageError() = Common.jobCounter - 1
                    Common.ErrorFlag = True        'インストール終了のフラグ、失敗する
                    MyEndFlg = True                'インストール終了のフラグ、成功
                    Return 51
                End If

                ugWork.WriteLog("通信用中間証明書 インポート完了", False)
                frm.ImageOK = Common.jobCounter - 1
                frm.Value = Common.jobCounter
            End If

            ' With Common.installMode 1, the upgrade in ClsMain takes the place of the application
            ' install and gets the same dialog and log object. A False result returns 99 and sets
            ' neither Common.ErrorFlag nor MyEndFlg here.
            If Common.installMode = 1 Then
                Dim upMain As New ClsMain(frm, ugWork)
                If upMain.UpGradeMain() = False Then
                    Return 99
                End If
            Else
                'iTERAN / AEのインストール
                frm.ImageNow = Common.jobCounter - 1
                frm.Message = "新iTERAN／AE インストール中"
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(500)

                ugWork.WriteLog("新iTERAN／AE インストール開始", False)
                ReturnCode = ins.InstalliTERAN()
                ' A nonzero installer result is returned as it is. The message box title reuses
                ' frm.Message, which still holds this step's status text.
                If ReturnCode <> 0 Then
                    ugWork.WriteLog("新iTERAN／AE インストールエラー" & vbCrLf & _
                                    "エラーコード：" & ReturnCode, True)
                    frm.ImageError() = Common.jobCounter - 1
                    Call frm.MessageBoxShow("新iTERAN／AE インストール中にエラーが発生しました。[" & _
                                          ReturnCode & "]", frm.Message, MsgBoxStyle.Exclamation)
                    Common.ErrorFlag = True        'インストール終了のフラグ、失敗する
                    MyEndFlg = True                'インストール終了のフラグ、成功
                    Return ReturnCode
                End If
                ugWork.WriteLog("新iTERAN／AE インストール完了", False)
                frm.ImageOK = Common.jobCounter - 1
                frm.Value = Common.jobCounter
            End If

            ' Reached only when every step succeeded or was skipped. MyEndFlg is set and
            ' Common.ErrorFlag is left as it was.
            MyEndFlg = True

            Return 0
        Catch ex As Exception
            ' Any exception, including one from a dialog Invoke, is rethrown as a plain Exception.
            ' Its text carries the original message and stack trace, so callers cannot catch it by
            ' its original type.
            Throw New Exception("インストールメイン処理エラー: runInstall" & vbCrLf _
                               & ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try
    End Function

    '''<summary>
    '''最初の画面を隠す
    '''</summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        ' Shrinking the form to 0 by 0 keeps it from showing, and any error from the resize is
        ' ignored. MyBase.OnLoad is not called, so the Load event is not raised.
        Try
            Me.Size = New Size(0, 0)
        Catch ex As Exception
        End Try
    End Sub
End Class
