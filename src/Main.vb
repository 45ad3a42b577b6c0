' Runs an install or upgrade and returns a process exit code. It reads a numeric mode from the
' first argument, checks the OS, then reads a saved status to choose a path: resume an interrupted
' upgrade, discard a finished status, install .NET Framework 4.6 and then upgrade an old iTERAN,
' or hand off to InstallFrm. The paths share the module fields frmPrg and ugWork and the globals
' from Common, chiefly statusID, installMode, OSID, jobCounter, _JOB_COUNT and ErrorFlag.
' installMode must be set before SetProgressForm, and SetProgressForm must run before any progress
' update. Exit codes seen here are 0 or InstallFrm's code on success, 1 on cancel, 99 on error,
' and 50 or 71 for .NET problems.
Imports iteranInstallHelperVB.Common

Friend Module Main

#Region "変数定義"
    'メインフォーム
    Private frm As frmMain
    'メインフォームスレッド
    Private ThreadForm As Threading.Thread
    'インストールスレッド
    Private ThreadIns As Threading.Thread
    'ハンドル
    Private frmHandl As IntPtr
    '状態ダイアログ
    Private frmPrg As ProgressDialog

    'ClsUpGrade
    Private ugWork As ClsUpGrade
    '処理終了フラグ
    Public MyEndFlg As Boolean
#End Region

    ''' <summary>
    ''' Stays 0 unless the InstallFrm branch assigns it, and becomes Main's result when the run
    ''' succeeds.
    ''' </summary>
    Private returncode As Integer = 0

    ''' <summary>
    ''' MsgBox and the WinForms progress dialog need a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()> _
    Public Function Main(ByVal CmdArgs() As String) As Integer

        Try
            '前提条件のチェック用クラス
            Dim ClsConf As New ClsConfirm

            Dim iTERANCheck As Integer = 0
            Dim Comp_Mode As Integer = 0

            ' Only the first argument is looked at, because both branches exit the loop. For
            ' example, {"2","x"} gives 2, {"abc","3"} gives 0, and no arguments leave 0. A
            ' non-zero Comp_Mode means a component run, which skips the confirmation prompts and
            ' the completion message boxes.
            For Each Comp_Str As String In CmdArgs
                If IsNumeric(Comp_Str) Then
                    Comp_Mode = Integer.Parse(Comp_Str)
                    Exit For
                Else
                    Comp_Mode = 0
                    Exit For
                End If
            Next

            'アプリケーションパス
            AppPath = Application.StartupPath
            ' Common globals set here are read by the other classes, so they must be set before
            ' ugWork or ClsConf do any work.
            DirSep = CStr(System.IO.Path.DirectorySeparatorChar)

            InstFlag35 = False
            InstFlag35Lang = False

            '実行OSの設定
            jobCounter = 0
            _JOB_COUNT = 0

            ErrorFlag = False

            ' Must run before the first WriteLog call. The Catch checks ugWork for Nothing because
            ' an exception can be thrown before this point.
            ugWork = New ClsUpGrade
            ugWork.initUpGrade()

            ugWork.WriteLog("OS情報取得開始", False)
            'OS情報を取得してグローバル変数に設定
            '(最終部でチェック用クラスのOS情報取得関数を実行)
            Dim OSCheck As Integer = ClsConf.installOSCheck()
            ' Only codes 1 and 9 abort. A result of 1 shows ClsConf's own message; any other value
            ' goes on to the status check.
            If OSCheck = 1 Then
                MsgBox(ClsConf.ErrMsg & vbCrLf & "インストールを中止します。", MsgBoxStyle.Exclamation, "iTERAN/AEインストール")
                ugWork.WriteLog(ClsConf.ErrMsg, True)
                ugWork.WriteLog("処理中止", False)
                Main = 99
                Exit Function
            ElseIf OSCheck = 9 Then
                MsgBox("本OSはサポートしておりません。" & vbCrLf & "インストールを中止します。", MsgBoxStyle.Exclamation, "iTERAN/AEインストール")
                ugWork.WriteLog("サポート外OSサービスパック", True)
                ugWork.WriteLog("処理中止", False)
                Main = 99
                Exit Function
            End If
            ugWork.WriteLog("OS情報取得終了", False)

            '状態ファイルを確認する
            ugWork.WriteLog("状態ファイル情報取得開始", False)
            ugWork.getStatusInfo()
            ugWork.WriteLog("状態ファイル情報取得終了", False)

            ' statusID comes from getStatusInfo. A value from 1 to 15 means an upgrade stopped
            ' part way, and statusString names the step where it will restart.
            If 0 < statusID AndAlso statusID <= 15 Then
                ugWork.WriteLog("アップグレード再開メッセージ表示", False)
                If MsgBox("アップグレード処理を再開します" & vbCrLf & _
                  "よろしいですか？" & vbCrLf & "再開位置：" & statusString, MsgBoxStyle.YesNo, "アップグレード処理再開確認") = MsgBoxResult.No Then
                    ugWork.WriteLog("アップグレード再開メッセージユーザ任意処理終了", False)
                    Main = 1
                    Exit Function
                End If
                ' Set before SetProgressForm, which builds the six upgrade rows only when
                ' installMode is 1.
                installMode = 1

                'ダイアログ表示と処理設定
                ugWork.WriteLog("進行状況ダイアログ表示", False)
                frmPrg = New ProgressDialog
                frmPrg.ShowProgress()
                ' On resume the prerequisite rows are drawn and then marked done by
                ' SetStatusProgress, so ClsMain starts past them.
                SetProgressForm()
                SetStatusProgress()

                Dim UpGrade As New ClsMain(frmPrg, ugWork)
                '振り分けフォームのメイン実行関数を実行。
                If UpGrade.UpGradeMain() = False Then
                    ErrorFlag = True
                End If

            ElseIf statusID > 15 Then
                ' Only the status file is removed; no dialog is shown. In normal mode the run
                ' still ends with the upgrade-complete message, and Main returns 0.
                installMode = 1
                ugWork.DeleteStatusFile()

            Else
                'iTERANの状態判別用関数をコールして現在のiTERAN状態をチェック
                ugWork.WriteLog("iTERANインストール状況確認開始", False)
                ' The codes handled below are 0 and 8 (confirm an upgrade), 1 (a plain install,
                ' blocked on OSID 1 or 2) and 9 (abort with code 1).
                iTERANCheck = ClsConf.iTERANSituation(ugWork)
                ' Both prompts and the OSID check run only in normal mode, so a component run
                ' never asks the user anything.
                If Comp_Mode = 0 Then
                    If iTERANCheck = 0 OrElse iTERANCheck = 8 Then
                        ugWork.WriteLog("アップグレード処理確認メッセージ表示", False)
                        If MsgBox("iTERANのアップグレードを開始します。" & vbCrLf & _
                           "よろしいですか？" & vbCrLf & _
                           "※ 処理に時間がかかる場合があります" & vbCrLf & _
                           "    " & _
                           "処理の途中でパソコンをシャットダウンする等で中断した場合にデータが破損し戻らない恐れがあります", MsgBoxStyle.YesNo, "アップグレード確認") <> MsgBoxResult.Yes Then
                            ugWork.WriteLog("アップグレード処理確認メッセージユーザ任意処理終了", False)
                            Main = 1
                            Exit Function
                        Else
                            ugWork.WriteLog("アップグレード処理確認メッセージユーザ承認ＯＫ", False)
                        End If
                    ElseIf iTERANCheck = 1 Then
                        If OSID = 1 OrElse OSID = 2 Then
                            MsgBox("本OSはサポートしておりません。" & vbCrLf & "インストールを中止します。", MsgBoxStyle.Exclamation, "iTERAN/AEインストール")
                            ugWork.WriteLog("サポート外OSサービスパック", True)
                            ugWork.WriteLog("処理中止", False)
                            Main = 99
                            Exit Function
                        End If
                    End If
                End If
                ugWork.WriteLog("iTERANインストール状況確認終了", False)
                ' Code 9 aborts in both modes, returning 1 and not 99.
                If iTERANCheck = 9 Then
                    ugWork.WriteLog("処理中止", False)
                    Main = 1
                    Exit Function
                ElseIf iTERANCheck = 8 Then
                    '古いiTERANの場合、.netフレームワークとCERTのインストールのため、
                    'InstallFrm()を使わず、frmMainのダイアログを使う
                    'keyを再スタートのためのものに、１５を記入
                    statusID = 15
                    'インストールモードをコンポーネント実行に
                    installMode = 1
                    'ダイアログ表示と処理設定
                    ugWork.WriteLog("進行状況ダイアログ表示", False)
                    ' This path does not go through InstallFrm. It builds the dialog itself and
                    ' runs the .NET step before ClsMain.
                    frmPrg = New ProgressDialog
                    frmPrg.ShowProgress()
                    SetProgressForm()
                    Dim insClass As New ClsInstall(ugWork)
                    'プログレスバーの表示
                    frmPrg.ImageNow = jobCounter - 1
                    ' SetProgressForm left jobCounter at 1, so index jobCounter - 1 = 0 is the
                    ' first row, TITLE_DF46, which the previous line marked as current.
                    frmPrg.Message = ".NET Framework 4.6 インストール確認中"
                    ' DoEvents lets the dialog repaint its new message before the blocking work
                    ' starts on this same thread.
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(500)

                    'トレースログの設定
                    ugWork.WriteLog(".NET Framework 4.6 インストール確認開始", False)


                    '.NET Framework 4.6のインストールチェック

                    If ClsConf.checkFrameWork4Reg(ugWork) = False Then

                      ugWork.WriteLog(".NET Framework 4.6 インストール確認終了", False)

                      '.NET Framework 4.6のインストーラ存在チェック
                      If System.IO.File.Exists(System.IO.Path.Combine(AppPath, _DF_46_EXE)) = True Then

                        'インターネット接続確認
                        If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() = True Then
                          'インターネットに接続している
                          ugWork.WriteLog("ネットワークに接続されている", False)
                        Else
                          'インターネットに接続していない
                          ugWork.WriteLog("ネットワークに接続されていない", False)

                          ' Returning here skips closing frmPrg and skips the final messages.
                          ' ErrorFlag is not set, and the exit code is 71.
                          frmPrg.MessageBoxShow(".NET Framework 4.6をインストールするためには、インターネット接続が必要です。" & _
                                                vbCrLf & "インターネットに接続されていることを確認し、再度セットアップを実行してください。", _
                                               "インターネット接続確認", MsgBoxStyle.Exclamation)

                          Return 71

                        End If

                        'プログレスバーの表示
                        frmPrg.Message = ".NET Framework 4.6 インストール中"
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(500)


                        'トレースログの設定
                        ugWork.WriteLog(".NET Framework 4.6 インストール開始", False)

                        ' A failed install marks row 0 as an error and returns 99 at once, so the
                        ' upgrade and certificate steps never run.
                        If insClass.Framework4Install = False Then
                          'セットアップ中にエラーが発生した場合

                          'トレースログの設定
                          ugWork.WriteLog(".NET Framework 4.6 インストールエラー", True)
                          frmPrg.ImageError = jobCounter - 1

                          ErrorFlag = True
                          Return 99
                        End If

                        'トレースログの設定
                        ugWork.WriteLog(".NET Framework 4.6 インストール完了", False)
                        frmPrg.ImageOK = jobCounter - 1
                      Else
                        'インストーラが存在しない場合
                        'トレースログの設定
                        ugWork.WriteLog(".NET Framework 4.6 インストーラが存在しない", False)
                        ' The installer file is missing from AppPath, so the run stops with exit
                        ' code 50 after marking row 0 as an error.
                        frmPrg.ImageError = jobCounter - 1

                        frmPrg.MessageBoxShow(".NET Framework 4.6がインストールされていなかったため、処理を中断しました" & _
                                                                   vbCrLf & ".NET Framework 4.6をインストールしてから再度実行してください", _
                                                                   ".NET Framework 4.6インストールエラー", MsgBoxStyle.Exclamation)
                        ErrorFlag = True
                        Return 50

                      End If

                    Else

                      'tレースログの設定
                      ugWork.WriteLog(".NET Framework 4.6 インストール確認終了", False)
                      frmPrg.ImageOK = jobCounter - 1

                    End If


                    ' Called only after the .NET row is settled, so that the rows ClsMain updates
                    ' follow it.
                    SetStatusProgress()
                    Dim UpGrade As New ClsMain(frmPrg, ugWork)
                    'アップグレード処理を実行
                    If UpGrade.UpGradeMain() = False Then
                      ErrorFlag = True
                    End If
                    '通信用中間証明書のインポート
                    ugWork.WriteLog("通信用中間証明書 インポート開始", False)
                    ' The import runs even when UpGradeMain failed. A failed import only sets
                    ' ErrorFlag, so the failure shows up in the final result.
                    If insClass.JX_Cert_Import() = False Then
                      ugWork.WriteLog("通信用中間証明書インポートエラー", True)
                      MsgBox("通信用中間証明書のインポートできませんでした", MsgBoxStyle.Exclamation, "通信用中間証明書 インポートエラー")
                      ErrorFlag = True
                    Else
                      ugWork.WriteLog("通信用中間証明書 インポート完了", False)


                    End If
                Else
                    '単体（途中終了含む）の場合、Messageを判断して、installModeを設定する
                    If iTERANCheck = 1 Then
                        ' Code 1 means a fresh install and code 0 means an upgrade. Any other code
                        ' leaves installMode as it already was.
                        installMode = 0
                    ElseIf iTERANCheck = 0 Then
                        installMode = 1
                    End If
                    'ダイアログ表示と処理設定
                    frmPrg = New ProgressDialog
                    frmPrg.ShowProgress()
                    ugWork.WriteLog("進行状況ダイアログ表示", False)
                    SetProgressForm()
                    'インストールフォーム処理振り分けふぉーむを呼び出して、返戻値を
                    Dim Ins As New InstallFrm(frmPrg, ugWork)
                    ' Only a positive code counts as failure. A zero or negative code is kept in
                    ' returncode and becomes Main's result.
                    returncode = Ins.runInstall()
                    If returncode > 0 Then
                        ErrorFlag = True
                    End If
                End If
            End If


            'プログレス画面を閉じる
            If Not IsNothing(frmPrg) Then
                ugWork.WriteLog("進行状況ダイアログ終了", False)
                ' Cleared after closing so that the dialog is not closed a second time.
                frmPrg.Close()
                frmPrg = Nothing

            End If

            ' Normal mode shows a completion box chosen by installMode. Component mode only logs.
            ' In both modes ErrorFlag gives 99.
            If Comp_Mode = 0 Then
                '通常実行の場合
                If ErrorFlag = False Then
                    If installMode = 1 Then
                        'アップグレードの場合「iTERAN のアップグレードが済んだ旨」を設定
                        MsgBox("アップグレード処理が完了しました" & vbCrLf & _
                               "最新のiTERANが正常に起動することをご確認ください", MsgBoxStyle.Information, "アップグレード完了")
                    Else
                        'インストールの場合「iTERAN のインストールが完了しました」を設定
                        MsgBox("インストールが完了しました" & vbCrLf & _
                               "最新のiTERANが正常に起動することをご確認ください", MsgBoxStyle.Information, "インストール完了")
                    End If
                    ugWork.WriteLog("処理正常終了", False)
                Else
                    ugWork.WriteLog("処理異常終了", False)
                    Main = 99
                    Exit Function
                End If
            Else
                'コンポーネント実行の場合エラーフラグチェック
                If ErrorFlag = True Then
                    ugWork.WriteLog("アップグレード処理異常終了", False)
                    Main = 99
                    Exit Function
                End If
                ugWork.WriteLog("アップグレード処理正常終了", False)
            End If

            ' Every normal path except the InstallFrm branch ends here with 0.
            Main = returncode
        Catch oExcept As Exception
            '例外エラー
            If Not IsNothing(ugWork) Then
                ugWork.WriteLog("メイン処理エラー: Main" & vbCrLf & _
                                "Exception：" & vbCrLf & oExcept.Message.ToString & vbCrLf & _
                                oExcept.StackTrace.ToString, True)
            End If

            MsgBox("iTERAN/AEインストール中に、想定外のエラーが発生しました" & vbCrLf & oExcept.Message & vbCrLf & vbCrLf _
                                                                     & oExcept.StackTrace, MsgBoxStyle.Critical, "iTERAN/AEインストール")
            ' Any exception reaches this point, including the ones rethrown by SetProgressForm and
            ' SetStatusProgress, and always gives 99.
            Main = 99
            Exit Function
        End Try

    End Function

#Region "進行状況ダイアログ設定"
    '*************************************************************************************
    '*    関数名        ：SetProgressForm
    '*    機能          ：進行状況ダイアログ設定
    '*************************************************************************************
    Private Sub SetProgressForm()
        ' Rows are added in display order, and _JOB_COUNT is added to, not reset, so it relies on
        ' Main having zeroed it and on a single call per run. For example, an upgrade with OSID 2
        ' gives 2 + 1 + 6 = 9 and a Maximum of 10, while an install with OSID 1 gives 2 + 1 = 3
        ' and a Maximum of 4.
        Try
            '.netFramework4インストール
            frmPrg.ViewItem = TITLE_DF46
            _JOB_COUNT += 1
            'Crystal Reportランタイム
            frmPrg.ViewItem = TITLE_CRYREPO_RUNTIME
            _JOB_COUNT += 1
            '中間証明書インストール（XP,VISTAのみ）
            If OSID >= 2 Then
                frmPrg.ViewItem = TITLE_CA_CERT
                _JOB_COUNT += 1
            End If
            'インストールモード
            If installMode = 1 Then
                frmPrg.ViewItem = TITLE_iTERAN_BK
                frmPrg.ViewItem = TITLE_iTERAN_UNINSTALL
                frmPrg.ViewItem = TITLE_NEW_iTERAN_INSTALL
                frmPrg.ViewItem = TITLE_SETTING_FILE
                frmPrg.ViewItem = TITLE_DB_MERGE
                frmPrg.ViewItem = TITLE_PAT_FILE_NEW
                frmPrg.WindowTitle = "iTERAN／AE アップグレード"
                _JOB_COUNT += 6
            Else
                'iTERANインストール
                frmPrg.ViewItem = TITLE_iTERAN
                frmPrg.WindowTitle = "iTERAN／AE インストール"
                _JOB_COUNT += 1
            End If


            frmPrg.Minimum = 0
            frmPrg.Maximum = _JOB_COUNT + 1
            frmPrg.Value = 0

            ' Later code uses jobCounter - 1 as the row index, so starting at 1 points at row 0.
            jobCounter = 1

        Catch e As Exception
            ' The original message and stack trace are folded into a new exception, which Main's
            ' Catch logs before returning 99.
            Throw New Exception("進行状況ダイアログ設定エラー: SetProgressForm" & vbCrLf & _
                                        e.Message.ToString & vbCrLf & _
                                        e.StackTrace.ToString)
        End Try
    End Sub
#End Region

#Region "状態ダイアログ設定"
    '*************************************************************************************
    '*    関数名        ：SetStatusProgress
    '*    機能          ：状態ダイアログ設定
    '*************************************************************************************
    Private Sub SetStatusProgress()
        Try
            ' Clears any leftover step text before the rows are marked done.
            frmPrg.Message = String.Empty

            '.NET Framework 4インストール完了
            frmPrg.ImageOK = jobCounter - 1
            ' Each block marks row jobCounter - 1 as OK and moves the bar to jobCounter.
            ' jobCounter is not advanced here, so every block writes the same index and value.
            frmPrg.Value = jobCounter

            'CR9.5ランタイムインストール完了
            frmPrg.ImageOK = jobCounter - 1
            frmPrg.Value = jobCounter
            ' Matches the OSID test in SetProgressForm, which adds the certificate row only for
            ' OSID 2 or more.
            If OSID >= 2 Then
                '中間証明書インストール完了
                frmPrg.ImageOK = jobCounter - 1
                frmPrg.Value = jobCounter
            End If

        Catch e As Exception
            Throw New Exception("進行状況ダイアログエラー: SetStatusProgress" & vbCrLf & _
                                        e.Message.ToString & vbCrLf & _
                                        e.StackTrace.ToString)
        End Try
    End Sub
#End Region

End Module
