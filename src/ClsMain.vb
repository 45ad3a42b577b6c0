' Drives the whole upgrade in a fixed order: back up the old product, uninstall it, install the
' new one, merge the settings file, merge the database, update pattern files, then finish the
' communication check and license settings. Each step shows progress on the shared ProgressDialog
' by setting ImageNow and ImageOK to jobCounter - 1 and Value to jobCounter. The work itself,
' logging and the status file are handled by ClsUpGrade, while installs and uninstalls go through
' ClsInstall built on the same ClsUpGrade. On resume, a nonzero global statusID is first
' validated, and then a GoTo jumps to the label of the interrupted step. Every failure path shown
' sets ErrorFlag and returns False.
Option Explicit On 

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Runtime.InteropServices

''' <summary>
''' ClsMain - 各種アップグレード処理
''' </summary>
''' <remarks>
''' 各種処理を実行する
''' </remarks>
Public Class ClsMain
#Region "Private変数宣言"

    ''' <summary>
    ''' Shared with the ClsInstall created in UpGradeMain, so both classes log to the same place and
    ''' write the same status file.
    ''' </summary>
    Private ugWork As ClsUpGrade
    ''' <summary>
    ''' Every dialog and progress change goes through this dialog.
    ''' </summary>
    Private frmPrg As ProgressDialog

#End Region
#Region "New/Destructor"

#Region "New"


    ''' <summary>
    ''' newの際の引数をここで受け取る
    ''' </summary>
    ''' <param name="parafrm">
    ''' 進捗ダイアログ
    ''' </param>
    ''' <remarks>
    ''' 特になし
    ''' </remarks>
    Public Sub New(ByRef parafrm As ProgressDialog, ByVal paraUgWork As ClsUpGrade)
        'PARAメータ初期化
        frmPrg = parafrm
        ugWork = paraUgWork
    End Sub

#End Region

#End Region

#Region "Publicメソッド"
    ''' <summary>
    ''' iTERANアップグレードメイン処理
    ''' </summary>
    ''' <returns>失敗時:False 成功時:True</returns>
    ''' <remarks>
    ''' iTERANアップグレードメイン処理
    ''' </remarks>

    Public Function UpGradeMain() As Boolean

        Try
            ' ClsConfirm provides the resume check, the disk space check and the communication
            ' settings check, and reports error text through ErrMsg.
            Dim clsconfirm As New ClsConfirm
            Dim clsAppInstall As New ClsInstall(ugWork)
            Dim iret As Integer = 0

            ' ステータスファイルが存在しなければステータスIDは0（新規処理開始）
            If statusID = 0 Then
                ' iTERANフォルダの退避
                ugWork.CreateBackupDir()
                ' The status file is started only on a fresh run. DeleteStatusFile at the very end
                ' removes it, so a completed upgrade is not treated as a resume next time.
                ugWork.initWriteStatusFile()
            Else
                ' ステータスファイルが存在する場合は、中断位置を確認し再開処理を行う
                If clsconfirm.ReRunConfirm(ugWork) = False Then
                    frmPrg.MessageBoxShow("アップグレード再開確認エラー" & vbCrLf & _
                                          clsconfirm.ErrMsg, _
                                          "アップグレード再開確認エラー", _
                                          MsgBoxStyle.Exclamation)
                    ugWork.WriteLog("アップグレード再開確認エラー：" & clsconfirm.ErrMsg, True)
                    ErrorFlag = True
                    Return False
                End If
            End If

            ' 中断位置に応じて再開する処理を決める
            Select Case statusID
                ' Each resume case marks the finished progress rows as OK, moves jobCounter
                ' forward by the number of skipped steps, and lowers statusID by one. Example:
                ' statusID 10 with jobCounter 3 marks rows 2 to 4 OK, sets jobCounter to 5 and
                ' statusID to 9, and jumps to MergeSettingFile.
                Case 1, 2, 3, 4, 5, 6, 7
                    ' 旧iTERANのアンインストールから再開する
                    Call changeListViewImage(jobCounter, jobCounter)

                    ' Values 1 to 7 need no jump because the uninstall step follows the Select
                    ' directly. UnInstall_iTERAN then uses the lowered statusID to skip work it
                    ' had already finished.
                    statusID -= 1
                    frmPrg.Value = jobCounter

                Case 8, 9
                    ' 新iTERANのインストールから再開する
                    Call changeListViewImage(jobCounter, jobCounter + 1)

                    jobCounter += 1
                    statusID -= 1
                    frmPrg.Value = jobCounter
                    GoTo InstallNewiTERAN

                Case 10, 11
                    ' 設定ファイルマージから再開する
                    Call changeListViewImage(jobCounter, jobCounter + 2)

                    jobCounter += 2
                    statusID -= 1
                    frmPrg.Value = jobCounter
                    GoTo MergeSettingFile

                Case 12, 13
                    ' データベースマージから再開する
                    Call changeListViewImage(jobCounter, jobCounter + 3)

                    jobCounter += 3
                    statusID -= 1
                    frmPrg.Value = jobCounter
                    GoTo MergeDatabase

                Case 14, 15
                    ' パターンファイル最新化から再開する
                    Call changeListViewImage(jobCounter, jobCounter + 4)

                    jobCounter += 4
                    statusID -= 1
                    frmPrg.Value = jobCounter
                    GoTo UpdatePatternFile

                ' Reached when statusID is 0, or any value outside 1 to 15. Only this path reads
                ' the license info, checks disk space and backs up the old product.
                Case Else
                    ' 初期処理
                    ' 1. iTERANバックアップ中
                    ' 2. iTERANのアンインストール中
                    ' 3. 新iTERANのインストール中
                    ' 4. 設定ファイルマージ中
                    ' 5. データベースマージ中
                    ' 6. パターンファイル更新中
                    ugWork.WriteLog("アップグレード処理開始", False)

                    'ライセンス情報の取得
                    ugWork.GetBMSLicenseInfo()

                    '旧iTERANのバックアップ前に、ディスクの空き容量チェック
                    ugWork.WriteLog("ディスクの空き容量チェック開始", False)
                    ' The free space check runs before the backup, so a lack of space stops the
                    ' upgrade before any files are copied or removed.
                    If Not clsconfirm.DiskFreeSpaceSize(ugWork) Then
                        ugWork.WriteLog("ディスクの空き容量不足のためアップグレード中止", False)
                        frmPrg.MessageBoxShow(clsconfirm.ErrMsg, "ディスクの空き容量不足", MsgBoxStyle.Exclamation)
                        ErrorFlag = True
                        Return False
                    End If
                    ugWork.WriteLog("ディスクの空き容量チェック終了", False)

                    ' 旧iTERANバックアップ
                    frmPrg.Message = "旧iTERANバックアップ中"
                    frmPrg.ImageNow = jobCounter - 1
                    If ugWork.BackupiTERAN() = False Then
                        frmPrg.MessageBoxShow("旧iTERANのバックアップ中にエラーが発生しました", _
                                               frmPrg.Message, MsgBoxStyle.Exclamation)
                        ErrorFlag = True
                        Return False
                    End If
                    frmPrg.ImageOK = jobCounter - 1
                    frmPrg.Value = jobCounter
            End Select

            '旧iTERANのアンインストール
            frmPrg.Message = "旧iTERANアンインストール中"
            frmPrg.ImageNow = jobCounter - 1
            ' UnInstall_iTERAN writes its own log and status lines, so only the dialog is shown
            ' here.
            If clsAppInstall.UnInstall_iTERAN() = False Then
                frmPrg.MessageBoxShow("旧iTERANのアンインストール中にエラーが発生しました", _
                                       frmPrg.Message, MsgBoxStyle.Exclamation)
                ErrorFlag = True
                Return False
            End If
            frmPrg.ImageOK = jobCounter - 1
            frmPrg.Value = jobCounter

InstallNewiTERAN:
            '新iTERANのインストール
            frmPrg.Message = "新iTERAN／AE インストール中"
            frmPrg.ImageNow = jobCounter - 1
            ugWork.WriteStatus("新iTERAN／AE インストール開始")
            ugWork.WriteLog("新iTERAN／AE インストール開始", False)
            iret = clsAppInstall.InstalliTERAN()
            ' A nonzero value covers both the installer's own exit codes and 9000 for a missing
            ' package.
            If iret <> 0 Then
                frmPrg.MessageBoxShow("新iTERAN／AE のインストールできませんでした[" & iret & "]", _
                                        "新iTERAN／AE インストールエラー", MsgBoxStyle.Exclamation)
                ugWork.WriteLog("新iTERAN／AE インストールエラー" & vbCrLf & "エラーコード：" & iret, True)
                ErrorFlag = True
                Return False
            End If
            ugWork.WriteStatus("新iTERAN／AE インストール終了")
            ugWork.WriteLog("新iTERAN／AE インストール終了", False)
            frmPrg.ImageOK = jobCounter - 1
            frmPrg.Value = jobCounter

MergeSettingFile:
            ' 設定ファイルマージ
            frmPrg.Message = "設定ファイルマージ中"
            frmPrg.ImageNow = jobCounter - 1

            ugWork.WriteStatus("設定ファイルマージ処理開始")
            ugWork.WriteLog("設定ファイルマージ処理開始", False)
            If ugWork.SettingInfoShift() = False Then
                frmPrg.MessageBoxShow("設定ファイルマージ処理中にエラーが発生しました", _
                                       frmPrg.Message, MsgBoxStyle.Exclamation)
                ErrorFlag = True
                Return False
            End If
            ugWork.WriteStatus("設定ファイルマージ処理終了")
            ugWork.WriteLog("設定ファイルマージ処理終了", False)
            ' This is only a warning: the upgrade goes on to the database merge.
            If SchedulerErrFlag = True Then
                frmPrg.MessageBoxShow("スケジューラの設定ファイルが壊れていたため、スケジューラの設定に失敗しました" & vbCrLf & _
                                           "アップグレード完了後、スケジューラの設定を見直してください", _
                                           frmPrg.Message, MsgBoxStyle.Exclamation)
            End If
            frmPrg.ImageOK = jobCounter - 1
            frmPrg.Value = jobCounter

MergeDatabase:
            ' データベースマージ
            frmPrg.Message = "データベースマージ中"
            frmPrg.ImageNow = jobCounter - 1
            ugWork.WriteStatus("データベースマージ処理開始")
            ugWork.WriteLog("データベースマージ処理開始", False)
            If ugWork.DatabaseShift() = False Then
                frmPrg.MessageBoxShow("データベースマージ処理中にエラーが発生しました", _
                                       frmPrg.Message, MsgBoxStyle.Exclamation)
                ErrorFlag = True
                Return False
            End If
            ugWork.WriteStatus("データベースマージ処理終了")
            ugWork.WriteLog("データベースマージ処理終了", False)
            frmPrg.ImageOK = jobCounter - 1
            frmPrg.Value = jobCounter

UpdatePatternFile:
            ' パターンファイル
            frmPrg.Message = "パターンファイル最新化"
            frmPrg.ImageNow = jobCounter - 1
            ugWork.WriteStatus("パターンファイル最新化処理開始")
            ugWork.WriteLog("パターンファイル最新化処理開始", False)
            iret = ugWork.PatternFileVersionUp()
            ' Any nonzero return from PatternFileVersionUp counts as failure.
            If iret <> 0 Then
                frmPrg.MessageBoxShow("パターンファイル最新化処理中にエラーが発生しました", _
                                       frmPrg.Message, MsgBoxStyle.Exclamation)
                ErrorFlag = True
                Return False
            End If
            ugWork.WriteStatus("パターンファイル最新化処理終了")
            ugWork.WriteLog("パターンファイル最新化処理終了", False)
            frmPrg.ImageOK = jobCounter - 1
            frmPrg.Value = jobCounter

            ugWork.WriteLog("通信設定確認処理開始", False)
            ' A True result only shows an information message and never stops the upgrade.
            If clsconfirm.CommunicateSetting Then
                frmPrg.MessageBoxShow("全銀TCP通信設定は、環境によって全設定が移行されない場合があります" & vbCrLf & _
                                       "アップグレード完了後、接続先情報メンテナンス画面にて通信設定を確認してください", _
                                       "通信設定", MsgBoxStyle.Information)
            End If
            ugWork.WriteLog("通信設定確認処理終了", False)

            'ライセンスの設定
            If BMSLicense <> String.Empty Then ugWork.SetBMSLicenseInfo()

            ugWork.WriteStatus("アップグレード完了")
            ugWork.WriteLog("アップグレード処理正常終了", False)
            ' The status file is removed only after every step and the license setting have
            ' succeeded. A failure at any earlier point leaves it in place for resuming.
            ugWork.DeleteStatusFile()

            Return True

        Catch ex As Exception
            ' Exceptions from any step, including those rethrown by ClsInstall and
            ' changeListViewImage, are logged as errors and returned as False.
            ugWork.WriteLog("アップグレードメイン処理: UpGradeMain" & vbCrLf & _
                                "Exception：" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString, True)
            Return False
        End Try

    End Function

#End Region

#Region "Privateメソッド"

    '''<summary>
    ''' ListView内の進行色変更
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub changeListViewImage(ByVal fromCounter As Integer, ByVal toCounter As Integer)
        'ICON変更

        Try
            ' Both bounds are inclusive and rows are indexed from zero: fromCounter 2 and toCounter 4
            ' set rows 1, 2 and 3 to OK.
            For cnti As Integer = fromCounter To toCounter
                frmPrg.ImageOK = cnti - 1
            Next
        Catch ex As Exception
            ugWork.WriteLog("アップグレードメイン処理: changeListViewImage" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString, True)
            ' Rethrowing sends the error on to UpGradeMain, which logs it a second time in its own
            ' catch block.
            Throw ex
        End Try
    End Sub

#End Region

End Class
