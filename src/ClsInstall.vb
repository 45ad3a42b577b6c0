' Runs installer and uninstaller programs stored under AppPath and reports their results to the
' upgrade flow. Install_Application is the shared path for installs: it launches the given file
' hidden, waits for it to finish, and returns its exit code, or 9000 if the file is absent. Most
' public install methods then call a ClsConfirm method after it. UnInstall_iTERAN reads the shared
' globals statusID, iTERANCount, valVersion and InstallDir to decide where to resume. For each
' product it looks up the uninstall command through GetUnInstallString, runs it through the
' command shell, and deletes the install folder. Status and log lines go through the ClsUpGrade
' given to the constructor, so that object must be supplied before UnInstall_iTERAN or
' Framework4Install runs.
Option Explicit On 


Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' ClsInstall - 各種インストール処理
''' </summary>
''' <remarks>
''' 各種インストール処理を実施する
''' </remarks>
Public Class ClsInstall

#Region "Private変数宣言"

    ''' <summary>
    ''' A two-by-two table with one row per installer. Column 0 holds the title (df35 or df35Ja) and
    ''' column 1 holds the full path to the matching executable, already wrapped in double quotes.
    ''' </summary>
    Private INSTALLER(1, 1) As String
    ''' <summary>
    ''' Receives every status and log line this class writes, and also clears read-only attributes
    ''' before folders are deleted.
    ''' </summary>
    Private ugWork As ClsUpGrade

#End Region
#Region "Privateメソッド"
#End Region
#Region "New/Destructor"

#Region "New"

    ''' <summary>
    ''' newの際の引数をここで受け取る
    ''' </summary>
    ''' <param name="paraUgWork">
    ''' アップグレード処理クラス
    ''' </param>
    ''' <remarks>
    ''' 特になし
    ''' </remarks>
    Public Sub New(ByVal paraUgWork As ClsUpGrade)
        'PARAメータ初期化
        Try
            'インストールアプリケーションのタイトル設定
            INSTALLER(0, 0) = df35
            'インストールアプリの設定
            INSTALLER(0, 1) = """" & System.IO.Path.Combine(AppPath, _DF_35_EXE) & """"

            'インストールアプリケーションのタイトル設定
            INSTALLER(1, 0) = df35Ja
            'インストールアプリの設定
            INSTALLER(1, 1) = """" & System.IO.Path.Combine(AppPath, _DF_35_JA_EXE) & """"

            ugWork = paraUgWork
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#End Region

#Region "Privateメソッド"

    ''' <summary>
    ''' アプリケーションインストール処理（汎用処理）
    ''' </summary>
    ''' <param name="strCommand">実行する処理</param>
    ''' <param name="strArgs">実行する処理に付与するオプション</param>
    ''' <param name="strApp">インストールするアプリケーション名</param>
    ''' <returns>[正常時] EXIT_SUCCESS(0) / それ以外はエラーコード</returns>
    ''' <remarks></remarks>
    Private Function Install_Application(ByVal strCommand As String, _
                                         ByVal strArgs As String, _
                                         ByVal strApp As String) As Integer
        ' Callers pass strCommand wrapped in double quotes, so the quotes are removed both for the
        ' existence check and for the FileName given to the process.
        Try
            'インストール対象の.msi / .exeが存在するか確認
            If Not System.IO.File.Exists(strCommand.Replace("""", String.Empty)) Then
                ' A missing installer file returns 9000 without starting anything. Callers such as
                ' UpGradeMain treat any nonzero result as failure, so this stops the upgrade just
                ' as a failing installer would.
                Return 9000
            End If

            Dim ProcOBJ As System.Diagnostics.Process
            ProcOBJ = System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With _
                                {.CreateNoWindow = True, .FileName = strCommand.Replace("""", String.Empty), .Arguments = strArgs, _
                                 .WindowStyle = ProcessWindowStyle.Hidden})

            ProcOBJ.PriorityClass = System.Diagnostics.ProcessPriorityClass.Normal
            ' Blocks until the installer ends, because ExitCode can only be read after the process
            ' has exited.
            ProcOBJ.WaitForExit()

            Dim lRetStat As Integer
            lRetStat = ProcOBJ.ExitCode

            'プロセスクラスの後始末
            ProcOBJ.Close()

            Return lRetStat

        Catch ex As Exception
            ' Wraps any launch or wait error with strApp so the message names the product.
            ' InstallDF passes an empty name, so its messages start directly with the error text.
            Throw New Exception(strApp & " インストールエラー: Install_Application" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString)
        End Try
    End Function

#End Region

#Region "Publicメソッド"

#Region "ユーティリティ"

    ''' <summary>
    ''' Uninstalls each old product from index intCounter to iTERANCount - 1 and then deletes its
    ''' InstallDir folder. Returns False on the first nonzero uninstall exit code or on any
    ''' exception, with ErrorFlag set in both cases. The statusID value (already lowered by one in
    ''' UpGradeMain on resume) chooses what to skip. Example: statusID 6 with iTERANCount 2 gives
    ''' intCounter 1 and FolderFlag False, so the loop runs once for index 1, skips the uninstall
    ''' command, and only deletes InstallDir(1).
    ''' </summary>
    Public Function UnInstall_iTERAN() As Boolean

        Try

            Dim intCounter As Integer = 0
            Dim FolderFlag As Boolean = True

            ' On a fresh run with a single product below version 5, statusID is only raised by 4
            ' here. The start index and FolderFlag stay at their defaults, so that product is
            ' still uninstalled.
            If statusID = 0 Then
                If iTERANCount = 1 Then
                    If valVersion(0) < 5 Then
                        statusID += 4
                    End If
                End If
            Else
                Select Case statusID
                    Case 1
                    Case 2, 3
                        ' Values 2 and 3 skip the uninstall command for the first product handled
                        ' but still delete its folder.
                        FolderFlag = False
                    Case 4, 5
                        ' Values 4 to 7 start at the second product when two are installed. With
                        ' only one installed, index 0 is still processed.
                        If iTERANCount = 2 Then
                            intCounter = 1
                        End If
                    Case 6, 7
                        If iTERANCount = 2 Then
                            intCounter = 1
                        End If
                        FolderFlag = False
                End Select
            End If

            For cnti As Integer = intCounter To iTERANCount - 1
                Dim intResult As Integer = 0
                Dim pinfo As New System.Diagnostics.ProcessStartInfo()

                Dim command As String = GetUnInstallString(valVersion(cnti))

                ' The registry command line is run by the shell with /c. When it is an msiexec
                ' line, turning /I into /x makes it an uninstall and /qn suppresses all installer
                ' UI.
                Dim arguments As String = "/c " & Replace(command, "/I", "/x") & " /qn"


                Dim ProcOBJ As New System.Diagnostics.Process()
                If FolderFlag = True Then
                    'Processを開始
                    ugWork.WriteStatus(valVersion(cnti).ToString & "系iTERAN アンインストール処理開始")
                    ugWork.WriteLog(valVersion(cnti).ToString & "系iTERAN アンインストール処理開始", False)
                    ProcOBJ.StartInfo.FileName = System.Environment.GetEnvironmentVariable("ComSpec")
                    ProcOBJ.StartInfo.Arguments = arguments
                    ' UseShellExecute must be False for CreateNoWindow to take effect, so the
                    ' shell window stays hidden.
                    ProcOBJ.StartInfo.UseShellExecute = False
                    ProcOBJ.StartInfo.CreateNoWindow = True

                    ProcOBJ.Start()
                    ProcOBJ.WaitForExit()
                    intResult = ProcOBJ.ExitCode
                    ProcOBJ.Close()

                    ' A failure returns at once, so any later products in the loop are neither
                    ' uninstalled nor have their folders deleted.
                    If intResult <> 0 Then
                        ugWork.WriteLog(valVersion(cnti).ToString & "系iTERAN アンインストールエラー" & vbCrLf & "エラーコード：" & intResult, True)
                        MsgBox(valVersion(cnti).ToString & "系iTERAN アンインストール中にエラーが発生しました。[" & intResult & "]", MsgBoxStyle.Exclamation, "iTERAN アンインストール")
                        ErrorFlag = True
                        Return False
                    Else
                        ' アンインストール成功
                        ugWork.WriteStatus(valVersion(cnti).ToString & "系iTERAN アンインストール処理完了")
                        ugWork.WriteLog(valVersion(cnti).ToString & "系iTERAN アンインストール処理完了", False)
                    End If

                End If

                ugWork.WriteStatus(valVersion(cnti).ToString & "系iTERAN フォルダ削除処理開始")
                ugWork.WriteLog(valVersion(cnti).ToString & "系iTERAN フォルダ削除処理開始", False)
                ' Folder removal runs even when the uninstall command was skipped. Read-only
                ' attributes are cleared first because Directory.Delete refuses to remove
                ' read-only files.
                If System.IO.Directory.Exists(InstallDir(cnti)) Then
                    'フォルダ削除
                    ugWork.RemoveReadonlyAttribute(InstallDir(cnti))
                    System.IO.Directory.Delete(InstallDir(cnti), True)
                End If
                ugWork.WriteStatus(valVersion(cnti).ToString & "系iTERAN フォルダ削除処理完了")
                ugWork.WriteLog(valVersion(cnti).ToString & "系iTERAN フォルダ削除処理完了", False)

                ' Resetting the flag limits the skip to the first iteration only.
                FolderFlag = True
            Next

            ' After a single product of version 5 or later has been handled, statusID is set to 7.
            If iTERANCount = 1 Then
                If valVersion(0) >= 5 Then
                    statusID = 7
                End If
            End If

            Return True

        Catch ex As Exception
            ' Unlike the install methods, which rethrow wrapped exceptions, this method logs the
            ' exception and reports it as False.
            ugWork.WriteLog("iTERANアンインストールエラー: UnInstall_iTERAN" & vbCrLf & _
                                            "Exception：" & vbCrLf & _
                                            ex.Message.ToString & vbCrLf & _
                                            ex.StackTrace.ToString, True)
            ErrorFlag = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' アンインストール処理のコマンドライン文字列を取得する
    ''' </summary>
    ''' <param name="version">iTERANのバージョン</param>
    ''' <returns>アンインストール処理のコマンドライン文字列</returns>
    ''' <remarks></remarks>
    Private Function GetUnInstallString(ByVal version As Integer) As String
        ' Scans the HKLM Uninstall subkeys for one whose DisplayName equals iteranAE (for version
        ' 5 or later) or iteran (otherwise), and returns that subkey's UninstallString. The first
        ' exact match wins. If nothing matches, the result is an empty string.
        Dim strKey As String
        Dim strSubKey As String
        Dim regUninstall As Microsoft.Win32.RegistryKey
        Dim strSubkeys() As String
        Dim regProduct As Microsoft.Win32.RegistryKey
        Dim strValue As String
        Dim strUninstallString As String

        Try
            strKey = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
            strUninstallString = String.Empty

            regUninstall = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strKey, False)

            strValue = String.Empty
            If version >= 5 Then
                strValue = iteranAE
            Else
                strValue = iteran
            End If
            strSubkeys = regUninstall.GetSubKeyNames

            For Each s As String In strSubkeys
                strSubKey = s
                ' DirectorySeparatorChar is a backslash on Windows, which is also the registry
                ' path separator.
                regProduct = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strKey _
                                                                            & System.IO.Path.DirectorySeparatorChar _
                                                                            & strSubKey, _
                                                                            False)
                Dim strDisplayName As String = CStr(regProduct.GetValue("DisplayName"))
                ' Subkeys without a DisplayName value are skipped instead of compared.
                If strDisplayName IsNot Nothing Then
                    If strDisplayName = strValue Then
                        ' If a matching entry has no UninstallString, ToString throws. Any
                        ' exception in the scan makes the whole lookup return an empty string, not
                        ' just skip that entry.
                        strUninstallString = regProduct.GetValue("UninstallString").ToString()
                        regProduct.Close()
                        Exit For
                    End If
                End If
                regProduct.Close()

            Next
            regUninstall.Close()

            Return strUninstallString

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#End Region

    ''' <summary>
    ''' 新iTERANのインストール処理を行う
    ''' </summary>
    ''' <returns>[正常時] EXIT_SUCCESS(0) / それ以外はエラーコード</returns>
    ''' <remarks></remarks>
    Public Function InstalliTERAN() As Integer
        ' Runs the _ITERAN_7x_MSI package with COMM_ARGS and returns the installer's exit code, or
        ' 9000 if the package is missing. The ClsConfirm check that follows does not change the
        ' returned code.
        Try
            Dim strCommand As String
            Dim appName As String = iteranAE
            Dim appResult As Integer

            'コマンドMSI取得
            strCommand = """" & New Uri(System.IO.Path.Combine(AppPath, _ITERAN_7x_MSI)).LocalPath & """"

            Dim clsconfirm As New ClsConfirm

            'インストール処理実行
            appResult = Install_Application(strCommand, COMM_ARGS, appName)

            clsconfirm.InstalliTERAN(appName)

            Return appResult

        Catch ex As Exception
            Throw New Exception("新iTERAN／AE インストールエラー: InstalliTERAN" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString)
        End Try

    End Function

    ''' <summary>
    ''' .NET Frameworkのインストール処理を行う
    ''' </summary>
    ''' <param name="appID">確認対象アプリケーション[ID]</param>
    ''' <param name="appVersion">対象バージョン</param>
    ''' <param name="appSP">対象SP</param>
    ''' <param name="appLangFlag">言語パック有無</param>
    ''' <returns>[正常時] EXIT_SUCCESS(0) / それ以外はエラーコード</returns>
    ''' <remarks></remarks>
    Public Function InstallDF(ByVal appID As Integer, ByVal appVersion As Double, ByVal appSP As Integer, ByVal appLangFlag As Boolean) As Integer
        ' Runs _INSTALL_HELPER_VC and returns its exit code. appLangFlag alone chooses the -S
        ' argument, and appVersion, appSP and appLangFlag are then passed to the ClsConfirm check,
        ' whose outcome does not affect the return value.
        Try
            Dim strCommand As String
            Dim appName As String = String.Empty
            Dim strParam As String = String.Empty
            Dim clsconfirm As New ClsConfirm
            Dim appResult As Integer = 0

            'コマンドパス
            strCommand = """" & System.IO.Path.Combine(AppPath, _INSTALL_HELPER_VC) & """"
            If appLangFlag Then
                strParam = "-S 107"
            Else
                strParam = "-S 102"
            End If

            ' appName is empty, so any wrapped error from the helper carries no product name.
            appResult = Install_Application(strCommand, strParam, appName)

            clsconfirm.DotNetFWInstall(appVersion, appSP, appLangFlag)

            Return appResult

        Catch ex As Exception
            Throw New Exception(".NET Frameworkインストールエラー: InstallDF" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString)
        End Try
    End Function

    ''' <summary>
    ''' 共通部品（Crystal Report ）のインストール処理を行う 
    ''' </summary>
    ''' <returns>[正常時] EXIT_SUCCESS(0) / それ以外はエラーコード</returns>
    ''' <remarks></remarks>
    Public Function CrystalReportsRuntime_Install() As Integer
        ' Runs the _CRYSTAL_REPORTS_MSI package, then checks CryRepoRuntimeRegName through
        ' ClsConfirm.InstallApp.
        Try
            Dim strCommand As String
            Dim appResult As Integer

            strCommand = """" & System.IO.Path.Combine(AppPath, _CRYSTAL_REPORTS_MSI) & """"

            Dim clsconfirm As New ClsConfirm

            appResult = Install_Application(strCommand, COMM_ARGS, CryRepoRuntime)

            ' When InstallApp returns False, 0 is returned whatever the installer's exit code was.
            ' Example: an exit code of 5 with a False check gives 0, while the same code with a
            ' True check gives 5.
            If Not clsconfirm.InstallApp(CryRepoRuntimeRegName) Then
                Return 0
            End If

            Return appResult

        Catch ex As Exception
            Throw New Exception("Crystal Reports Runtimeインストールエラー: CrystalReportsRuntime_Install" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString)
        End Try
    End Function

    ''' <summary>
    ''' 通信用中間証明書のインポート処理を行う
    ''' </summary>
    ''' <returns>[正常時] True</returns>
    ''' <remarks></remarks>
    Public Function JX_Cert_Import() As Boolean

        ' Runs _SETCA_EXE with COMM_ARGS directly instead of through Install_Application. There is
        ' no prior existence check and the exit code is never read, so the method returns True
        ' whenever the process starts and ends without an exception. A missing file surfaces as an
        ' exception wrapped with CA_CERT_APP.
        Try

            Dim strCommand As String

            strCommand = """" & System.IO.Path.Combine(AppPath, _SETCA_EXE) & """"

            Dim ProcOBJ As System.Diagnostics.Process
            ProcOBJ = System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With _
                                {.CreateNoWindow = True, .FileName = strCommand.Replace("""", String.Empty), .Arguments = COMM_ARGS, _
                                 .WindowStyle = ProcessWindowStyle.Hidden})

            ProcOBJ.PriorityClass = System.Diagnostics.ProcessPriorityClass.Normal
            ProcOBJ.WaitForExit()

            'プロセスクラスの後始末
            ProcOBJ.Close()

            Return True

        Catch ex As Exception
            Throw New Exception(CA_CERT_APP & "インポートエラー: JX_Cert_Import" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString)

        End Try

    End Function

    ''' <summary>
    ''' MDAC2.6のインストール処理を行う
    ''' </summary>
    ''' <returns>[正常時] EXIT_SUCCESS(0) / それ以外はエラーコード</returns>
    ''' <remarks></remarks>
    Public Function MDAC_Install() As Integer
        ' Runs _MDAC_EXE with COMM_ARGS and returns its exit code, or 9000 if the file is missing.
        ' The ClsConfirm.MDACInstall call afterwards does not affect the result.
        Try
            Dim strCommand As String
            Dim appResult As Integer = 0
            Dim clsconfirm As New ClsConfirm

            'コマンドパス
            strCommand = """" & System.IO.Path.Combine(AppPath, _MDAC_EXE) & """"

            appResult = Install_Application(strCommand, COMM_ARGS, MDAC_APP)

            clsconfirm.MDACInstall()

            Return appResult

        Catch ex As Exception
            Throw New Exception(MDAC_APP & _
                                "インストールエラー: MDAC_Install" & vbCrLf & _
                                ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString)
        End Try
    End Function

    ''' <summary>
    ''' .NET Framework 4.6 インストール処理を行う
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Framework4Install() As Boolean
        ' Success is decided by checkFrameWork4Reg after the installer finishes, not by an exit
        ' code. Shell with Wait True blocks until the installer ends, and /q /norestart runs it
        ' silently without rebooting.
        Dim installerPath As String
        Try
            installerPath = System.IO.Path.Combine(AppPath, _DF_46_EXE)
            Dim clsconfirm As New ClsConfirm
            Shell("""" & installerPath & """ /q /norestart", AppWinStyle.Hide, True)
            ugWork.WriteLog(".NET Framework 4.6インストール後検査", False)

            ' A failed check shows a message asking the user to restart the PC and run setup
            ' again, then returns False.
            If clsconfirm.checkFrameWork4Reg(ugWork) = False Then
                ugWork.WriteLog(".NET Framework 4.6インストール失敗", False)
                'iTERAN用
                MsgBox(".NET Framework 4.6をインストールしたため、ＰＣの再起動が必要になります。" & vbCrLf & _
                                 "ネットワークに接続されていることを確認した上で再度セットアップを実行してください。" & vbCrLf & vbCrLf & _
                                 "ただし、このメッセージが繰り返し表示される場合は、.NET Framework 4.6のインストールが正常に行えていない可能性があります。" & vbCrLf & _
                                 "問合せ窓口へお問合せください。", _
                                 MsgBoxStyle.Information, _
                                 "ご確認ください")
                Return False
            Else
                ugWork.WriteLog(".NET Framework 4.6インストール成功", False)
                Return True
            End If

        Catch ex As Exception
            ' Only the message is kept in the rethrown exception. The stack trace is dropped,
            ' unlike the other install methods.
            Throw New Exception(".NET Framework 4.6 インストールエラー" +
                                vbCrLf + ex.Message)
        End Try
    End Function

#End Region

End Class
