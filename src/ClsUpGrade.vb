' Carries an installed application's settings, scheduler data and Access databases from one or two
' backed-up earlier installations into the installation whose folder the registry reports.
' BackupiTERAN copies each old install folder into a timestamped work folder made by
' CreateBackupDir. WriteStatus and WriteDirInfo record progress and those folders in a small XML
' status file, so getStatusInfo can restore the shared Common values on a later run.
' SettingInfoShift and DatabaseShift then copy from the backups into the new install, reading the
' "Old" paths from index 0 of the Common arrays and the "New" paths from index 1.
' PatternFileVersionUp overwrites pattern files from the application folder after saving each file
' it replaces, and every step appends to a daily log through WriteLog.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports dao
Imports Microsoft.Win32
''' <summary>
''' One instance carries the paths every step depends on, so initUpGrade must run first: it fills
''' Dir_Work, LogFilePath and StatusFilePath. Until LogFilePath is set, each WriteLog call fails
''' inside its own Try and nothing is logged. The rest of the data moves through the shared Common
''' fields (iTERANCount, workDirVersion, InstallDir, valVersion and several flags), which the caller
''' or getStatusInfo must fill before the shift methods run.
''' </summary>
Public Class ClsUpGrade
    'クラス内変数定義
    Public Dir_Work As String               'iTERANバックアップ作業ディレクトリ
    ''' <summary>
    ''' Daily log file under the work root, named upLog_ plus yyyyMMdd; WriteLog reopens it in
    ''' append mode on every call.
    ''' </summary>
    Public LogFilePath As String
    ''' <summary>
    ''' Path of the XML status file shared by WriteStatus, WriteDirInfo and getStatusInfo.
    ''' initUpGrade reuses an existing upStatus_ file, so a run interrupted on an earlier day
    ''' resumes from that day's status.
    ''' </summary>
    Public StatusFilePath As String
    ''' <summary>
    ''' Scratch DataSet for the status file. initWriteStatusFile loads or creates it, setEditValue
    ''' edits it and xmlFileMake writes it. Each WriteStatus or WriteDirInfo call sets it back to
    ''' Nothing at the end, so no status data stays in memory between writes.
    ''' </summary>
    Private Xmlds As DataSet                'XMLデータセット

    ''' <summary>
    ''' Status file layout: a DEFINE dataset with a STATUS_INFO table (STATUS_ID, STATUS) and a
    ''' BACKUP_DIR_INFO table (install count, work folder, and version, backup folder and install
    ''' folder for each of two installs). Each table holds exactly one row, which is always edited
    ''' in place as row 0. The scheduler file reuses the DEFINE dataset name.
    ''' </summary>
    Private Const c_DATASET_NAME As String = "DEFINE"
    Private Const c_TABLE_NAME As String = "STATUS_INFO"
    Private Const c_KEY1 As String = "STATUS_ID"
    Private Const c_KEY2 As String = "STATUS"
    Private Const c_TABLE_NAME_2 As String = "BACKUP_DIR_INFO"
    Private Const c_WORK_DIR As String = "WORK_DIR"
    Private Const c_ITERAN_COUNT As String = "ITERAN_COUNT"
    Private Const c_DIR_1 As String = "DIR_1"
    Private Const c_DIR_2 As String = "DIR_2"
    Private Const c_VER_1 As String = "VER_1"
    Private Const c_VER_2 As String = "VER_2"
    Private Const c_INSTALL_DIR_1 As String = "INSTALL_DIR_1"
    Private Const c_INSTALL_DIR_2 As String = "INSTALL_DIR_2"

    ''' <summary>
    ''' Top-level folder names that OtherFileShift never copies. conf, rpt, xsd and the database
    ''' folder are handled by SettingInfoShift and DatabaseShift instead; any folder in a backup
    ''' that is not in this list is copied to the new install as it is.
    ''' </summary>
    Private iTERAN_Dirs() As String = {"bin", "bin2", Common.ACMSLITENEO_DIR, Common.CONF_DIR, Common.MDB_DIR, Common.RPT_DIR, Common.XSD_DIR, "wk", "Neo"}

    'スケジューラー関連定数
    Private Const c_OLD_SCHEDULE_SET As String = "ITTMR.xml"
    ''' <summary>
    ''' Rows of the old scheduler file ITTMR.xml are converted into SCHEDULE_SET.xml in the new
    ''' install's conf folder. CopyDirectory also leaves ITTMR.xml out when asked to skip its
    ''' special file names.
    ''' </summary>
    Private Const c_NEW_SCHEDULE_SET As String = "SCHEDULE_SET.xml"
    Private Const c_SCHEDULE_TABLE_NAME As String = "SCHEDULE"
    ''' <summary>
    ''' Columns read from rows of the old scheduler file: SYA_CD, TRI_CD and FIL_ID feed CHAIN_CODE,
    ''' USER_CODE and JOB_ID, and TIME is split into hour and minute.
    ''' </summary>
    Private Const c_SYA_CD As String = "SYA_CD"
    Private Const c_TRI_CD As String = "TRI_CD"
    Private Const c_TIME As String = "TIME"
    Private Const c_FIL_ID As String = "FIL_ID"
    ''' <summary>
    ''' Columns of the SCHEDULE table in the new scheduler file, created in this order by
    ''' CreateSchedulerFile.
    ''' </summary>
    Private Const c_CHAIN_CODE As String = "CHAIN_CODE"
    Private Const c_CHAIN_NAME As String = "CHAIN_NAME"
    Private Const c_USER_CODE As String = "USER_CODE"
    Private Const c_USER_NAME As String = "USER_NAME"
    Private Const c_JOB_TIME_H As String = "JOB_TIME_H"
    Private Const c_JOB_TIME_M As String = "JOB_TIME_M"
    Private Const c_JOB_ID As String = "JOB_ID"
    Private Const c_JOB_NAME As String = "JOB_NAME"
    Private Const c_JOB_PRINT As String = "JOB_PRINT"
    Private Const c_JOB_FILE_OUT_PATH As String = "JOB_FILE_OUT_PATH"

    'チェーン設定ファイル関連定数
    Private Const c_SR As String = "SR"

    ''' <summary>
    ''' Settings file that ChainSettingFileDelete removes from the new install's conf folder under
    ''' the conditions it checks.
    ''' </summary>
    Private Const c_Setting_DelFile_NAME As String = "ACMSLiteWin7.xml"

    ''' <summary>
    ''' KEY value that useACMSLite looks for in the PROTOCOL rows of a COMM_INFO.xml file found in a
    ''' conf subfolder.
    ''' </summary>
    Private Const c_AcmsLite_Key As String = "JX_ACMS"

    Private Const c_COMM_INFO_FILE_NAME As String = "COMM_INFO.xml"
    Private Const c_COMM_INFO_TABLE As String = "PROTOCOL"
    Private Const c_COMM_INFO_KEY As String = "KEY"

    'パターンファイル最新化関連
    Private patternFileDirs() As String = {Common.CONF_DIR, Common.RPT_DIR, Common.XSD_DIR}
    ''' <summary>
    ''' Backup folders for files that the pattern update overwrites. CreateVerupBackupDir sets both
    ''' before either PatternFileVersionUp pass runs, and sets verupOld_Backup_Dir even when its
    ''' folder was not created.
    ''' </summary>
    Private verup_Backup_Dir As String
    Private verupOld_Backup_Dir As String


    '---------------------------------------------------------------
    '   機能      :   初期設定
    '   返り値    :   なし
    '   機能説明  :   一時ディレクトリの設定
    '   備考      :
    '---------------------------------------------------------------
    Public Sub initUpGrade()
        Try
            ' Mid(..., 1, 3) keeps the first three characters of the temp path, which is its drive
            ' root. A temp path of C:\Users\x\AppData\Local\Temp\ gives C:\, so the work root is
            ' C:\ plus UGBK_DIR. All backups, logs and status files of this class live under that
            ' root.
            Dim dirName As String = Path.Combine(Mid(Path.GetTempPath, 1, 3), Common.UGBK_DIR)
            If Not Directory.Exists(dirName) Then
                Directory.CreateDirectory(dirName)
            End If
            ' Dir_Work starts as the work root itself. CreateBackupDir later moves it to a
            ' timestamped subfolder, and getStatusInfo may replace it with the stored value.
            Dir_Work = dirName

            StatusFilePath = String.Empty
            LogFilePath = Path.Combine(Path.Combine(Mid(Path.GetTempPath, 1, 3), Common.UGBK_DIR), "upLog_" + Format(Now(), "yyyyMMdd") + ".log")
            If Directory.Exists(dirName) Then
                For Each fn As String In Directory.GetFiles(dirName)
                    ' The first file matching upStatus_* wins whatever its date, so a status file
                    ' left by an unfinished run is reused instead of starting over. Only when none
                    ' exists is a name with today's date made, and that file is not created until
                    ' initWriteStatusFile writes it.
                    If Path.GetFileName(fn) Like "upStatus_*" Then
                        StatusFilePath = fn
                        Exit For
                    End If
                Next
            End If
            If StatusFilePath = String.Empty Then
                StatusFilePath = Path.Combine(Path.Combine(Mid(Path.GetTempPath, 1, 3), Common.UGBK_DIR), "upStatus_" + Format(Now(), "yyyyMMdd") + ".xml")
            End If
        Catch ex As Exception
            ' Initialization errors are rethrown with the message and stack text, so the caller
            ' can stop before any copy starts.
            Throw New Exception("アップグレード作業クラス初期設定エラー: initUpGrade" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
        End Try
    End Sub

    '---------------------------------------------------------------
    '   機能      :   OS情報取得
    '   返り値    :   ＯＳのバージョン
    '   機能説明  :
    '   備考      :
    '---------------------------------------------------------------
    Public Function GetOSInfo() As Integer
        ' Maps the Windows NT version to a small code: 5.0 gives 1, 5.1 gives 2, 6.0 gives 3 and
        ' 6.1 gives 4. Any other major or minor number, and any non-NT platform, falls through to
        ' 0; for example, version 6.2 ends at the final Return 0.
        Try
            Dim osInfo As OperatingSystem = System.Environment.OSVersion
            If osInfo.Platform = PlatformID.Win32NT Then
                If osInfo.Version.Major = 5 Then
                    Select Case osInfo.Version.Minor
                        Case 0
                            Return 1
                        Case 1
                            Return 2
                        Case Else
                            'Do Nothing
                    End Select
                ElseIf osInfo.Version.Major = 6 Then
                    Select Case osInfo.Version.Minor
                        Case 0
                            Return 3
                        Case 1
                            Return 4
                        Case Else
                            'Do Nothing
                    End Select
                End If
            End If
            Return 0
        Catch ex As Exception
            Throw New Exception("ＯＳ情報取得エラー: GetOSInfo" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   インストールフォルダ取得
    '   返り値    :   インストールフォルダ
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Function GetInstallDirFromReg() As String
        Try
            Dim strSoftWareDIR As String = "SOFTWARE\EVRIFEN\ITERAN"
            ' OpenSubKey returns Nothing when the key is missing, so the GetValue call then throws
            ' and the Catch turns that into an empty string. A missing value yields Nothing and
            ' also ends as empty. Callers strip the last character, so they expect the stored
            ' folder to end with a separator.
            Dim regwk As String = CType(Registry.LocalMachine.OpenSubKey(strSoftWareDIR, False).GetValue("INSTALL_DIR"), String)
            If regwk Is Nothing Then
                regwk = String.Empty
            End If
            Return regwk
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   インストールバージョン取得
    '   返り値    :   インストールバージョン
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Function GetInstallVersionFromReg() As Integer
        Try
            Dim strSoftWareDIR As String = "SOFTWARE\EVRIFEN\ITERAN"
            Dim regwk As String = CType(Registry.LocalMachine.OpenSubKey(strSoftWareDIR, False).GetValue("INSTALL_VERSION"), String)
            ' Only the first character counts: a stored version of 7.1 gives 7, and 12.0 would
            ' give 1. A missing key or value, or a first character that is not a digit, gives 0.
            regwk = Left(regwk, 1)
            If IsNumeric(regwk) Then
                Return Integer.Parse(regwk)
            End If
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function GetInstallVersionStringFromReg() As String
        Try
            Dim strSoftWareDIR As String = "SOFTWARE\EVRIFEN\ITERAN"
            ' Returns the whole stored version text. A missing key or value makes this chain of
            ' calls throw, and the Catch then returns the string 0.
            Return Registry.LocalMachine.OpenSubKey(strSoftWareDIR, False).GetValue("INSTALL_VERSION").ToString
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   ＢＭＳ対応キー設定
    '   返り値    :   なし
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Function GetBMSLicenseInfo() As Boolean
        Try
            Dim strSoftWareDIR As String = "SOFTWARE\EVRIFEN\ITERAN"
            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(strSoftWareDIR, False)
            If regKey Is Nothing Then
                Return False
            End If
            ' The key is opened read-only. Missing values default to empty strings, so after a
            ' True result Common.BMSLicense and Common.BMSDate are never Nothing.
            ' SetBMSLicenseInfo writes these same two fields back, so reading and then writing
            ' carries the values over to the key.
            Common.BMSLicense = DirectCast(regKey.GetValue("BMS_LICENSE_KEY", String.Empty), String)
            Common.BMSDate = DirectCast(regKey.GetValue("BMS_LICENSE_DATE", String.Empty), String)
            WriteLog("レジストリからBMS情報を取得")
            Return True
        Catch ex As Exception
            WriteLog("BMSライセンス情報取得失敗")
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   ＢＭＳ対応キー書込み
    '   返り値    :   なし
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Function SetBMSLicenseInfo() As Boolean
        Try
            Dim strSoftWareDIR As String = "SOFTWARE\EVRIFEN\ITERAN"
            ' Opening with write access needs rights to HKEY_LOCAL_MACHINE; a failure here or in
            ' SetValue lands in the Catch and returns False without a log line. An empty license
            ' returns False before anything is written, so an empty value never replaces a stored
            ' one.
            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(strSoftWareDIR, True)
            If regKey Is Nothing Then
                Return False
            End If
            If Common.BMSLicense = String.Empty Then
                Return False
            End If
            regKey.SetValue("BMS_LICENSE_KEY", Common.BMSLicense)
            regKey.SetValue("BMS_LICENSE_DATE", Common.BMSDate)
            WriteLog("レジストリへBMS情報を書込み")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   iTERANバックアップメイン処理
    '   返り値    :   正常結果
    '   機能説明  :   バックアップ作業ディレクトリの作成
    '               　VER1、VER2の双方のディレクトリをコピーする
    '   備考      :
    '---------------------------------------------------------------
    Public Function BackupiTERAN() As Boolean
        Try
            ' The count (key 0) and the work folder (key 9) go into the status file before any
            ' copy, so an interrupted run still knows where its backups live.
            WriteDirInfo(0, CType(Common.iTERANCount, String))
            WriteDirInfo(9, Me.Dir_Work)
            WriteLog("iTERANバックアップフォルダ：" & Me.Dir_Work)
            For i As Integer = 0 To Common.iTERANCount - 1
                WriteLog(Common.valVersion(i).ToString & "系iTERAN バックアップ開始")
                ' Each install goes to its own subfolder under Dir_Work, named VER_DIR followed by
                ' the install's version text. CreateBackupDir must already have set Dir_Work,
                ' otherwise the copies land directly in the work root.
                Common.workDirVersion(i) = Path.Combine(Me.Dir_Work, Common.VER_DIR + Common.strVersion(i))
                Directory.CreateDirectory(Common.workDirVersion(i))
                CopyDirectory(Common.InstallDir(i), Common.workDirVersion(i))
                ' Key i + 1 records the backup folder, install folder and version for install i.
                ' WriteDirInfo has slots only for keys 1 and 2, so a third install would be copied
                ' but not recorded. The entry is written only after the copy returned without
                ' error.
                WriteDirInfo(i + 1, Common.workDirVersion(i), Common.InstallDir(i).ToString, Common.valVersion(i).ToString)
                WriteLog(Common.valVersion(i).ToString & "系iTERAN バックアップ終了")

                WriteLog(Common.valVersion(i).ToString & "系iTERANバックアップフォルダ：" & Common.workDirVersion(i))
            Next
            Return True
        Catch ex As Exception
            ' Any failure is logged with the error markers and reported as False; folders copied
            ' before the failure stay in place.
            WriteLog("iTERANバックアップエラー" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace.ToString, True)
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   バックアップ作業用ディレクトリ作成
    '   返り値    :   なし
    '   機能説明  :   3件以上ある場合は最も古いディレクトリを削除
    '   備考      :
    '---------------------------------------------------------------
    Public Sub CreateBackupDir()
        Try
            Dim dirName As String = Path.Combine(Mid(Path.GetTempPath, 1, 3), Common.UGBK_DIR)
            ' The timestamp goes down to the second, so each run gets its own folder name:
            ' upGrade_ followed by yyyyMMddHHmmss.
            Dim dirNameAddInfo As String = "upGrade_" + Format(Now(), "yyyyMMddHHmmss")
            If Not Directory.Exists(dirName) Then
                Directory.CreateDirectory(dirName)
            End If
            ' Pruning happens before the new folder is made. With three or more old upGrade_
            ' folders the oldest is removed, so three existing folders become two plus this run's
            ' one. Only one folder goes per call, so five existing folders still leave five after
            ' creation.
            DeleteDirectory(dirName)
            dirName = Path.Combine(dirName, dirNameAddInfo)
            ' Dir_Work now points at the timestamped folder, replacing the root value set by
            ' initUpGrade.
            Dir_Work = dirName
            If Not Directory.Exists(dirName) Then
                Directory.CreateDirectory(dirName)
            End If
        Catch ex As Exception
            Throw New Exception("iTERANバックアップフォルダ作成エラー: CreateBackupDir" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    '---------------------------------------------------------------
    '   機能      :   最も古いiTERANバックアップディレクトリを削除
    '   返り値    :   なし
    '   機能説明  :   ディレクトリが3件以上ある場合のみ
    '   備考      :
    '---------------------------------------------------------------
    Private Sub DeleteDirectory(ByVal workDirPath As String)
        Try
            ' Only folders whose names start with upGrade_ are counted; verup_ folders and loose
            ' files under the same root are never touched.
            Dim directoryList() As String = Directory.GetDirectories(workDirPath, "upGrade_*")
            Dim oldestDate As DateTime = DateTime.MinValue
            Dim deleteDir As String = String.Empty

            If directoryList.Length = 0 Then Return
            ' Fewer than three folders, including none, leave everything as it is.
            If directoryList.Length < 3 Then Return

            For Each strDirName As String In directoryList
                Dim chkDate As DateTime = Directory.GetCreationTime(strDirName)
                ' While oldestDate still equals MinValue, the current folder is the first one and
                ' becomes the first candidate. After that, a folder replaces the candidate only if
                ' its creation time is strictly earlier, and the candidate's time is then copied
                ' into oldestDate. For creation times 10:00, 09:00 and 11:00, the second folder is
                ' chosen.
                If DateTime.Compare(oldestDate, DateTime.MinValue) = 0 Then
                    deleteDir = strDirName
                Else
                    If DateTime.Compare(chkDate, oldestDate) < 0 Then
                        deleteDir = strDirName
                    End If
                End If
                If deleteDir = strDirName Then oldestDate = chkDate
            Next
            ' Read-only files would make the recursive delete fail, so attributes are cleared
            ' through the whole tree first.
            RemoveReadonlyAttribute(deleteDir)
            Directory.Delete(deleteDir, True)
        Catch ex As Exception
            Throw New Exception("バックアップフォルダ削除エラー: DeleteDirectory" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    '---------------------------------------------------------------
    '   機能      :   ログ情報書込み
    '   返り値    :   なし
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Sub WriteLog(ByVal strLogContents As String, Optional ByVal errFlag As Boolean = False)
        Try
            ' The file is opened in append mode and closed on every call, so each line is on disk
            ' as soon as it is written; the text is Shift_JIS. The writer is held in Common.swLog.
            Common.swLog = New StreamWriter(LogFilePath, True, System.Text.Encoding.GetEncoding("shift_jis"))
            ' With errFlag the entry is wrapped between start and end marker lines, so errors
            ' stand out in the log.
            If errFlag = True Then
                Common.swLog.WriteLine("★★★★★エラー Start★★★★★")
            End If
            Common.swLog.WriteLine(Now().ToString + " " + strLogContents)
            If errFlag = True Then
                Common.swLog.WriteLine("★★★★★エラー End★★★★★")
            End If
            ' Any failure, such as LogFilePath still being Nothing, is swallowed, so logging can
            ' never stop the upgrade.
            Common.swLog.Close()

        Catch ex As Exception

        End Try
    End Sub

    '---------------------------------------------------------------
    '   機能      :   作業状態情報書込み
    '   返り値    :   なし
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Sub WriteStatus(ByVal strStatusContents As String)
        Try
            ' The ID is incremented before anything is written, so each call records a number one
            ' higher than the last. getStatusInfo reloads the ID from the file, so numbering
            ' continues after a restart: with statusID 4 after getStatusInfo, the next call stores
            ' 5 and the given text.
            Common.statusID += 1
            WriteLog("状態ID：" & Common.statusID & "（" & strStatusContents & "）")
            ' Both values overwrite row 0 of STATUS_INFO, so the file keeps only the latest step;
            ' the history of steps exists only in the log line written above.
            If initWriteStatusFile() Then
                setEditValue(c_TABLE_NAME, c_KEY1, Common.statusID.ToString)
                setEditValue(c_TABLE_NAME, c_KEY2, strStatusContents)
                xmlFileMake()
            End If
            ' The dataset is released after each write, so the next call rereads the file.
            Xmlds.AcceptChanges()
            Xmlds.Dispose()
            Xmlds = Nothing
        Catch ex As Exception
            Throw New Exception("状態ファイルの書込みエラー: WriteStatus" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    '---------------------------------------------------------------
    '   機能      :   iTERANバックアップディレクトリ書込み
    '   返り値    :   なし
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Sub WriteDirInfo(ByVal valKey As Integer, ByVal strValue As String, Optional ByVal strInstallDir As String = "", Optional ByVal strVersion As String = "")
        Try
            If initWriteStatusFile() Then

                ' valKey chooses which fields of the single BACKUP_DIR_INFO row change: 0 the
                ' install count, 1 and 2 the version, backup folder and install folder of the
                ' first or second install, and 9 the work folder. Any other key changes nothing,
                ' but the file is still rewritten.
                Select Case valKey
                    Case 0  'iTERANバックアップ数
                        setEditValue(c_TABLE_NAME_2, c_ITERAN_COUNT, strValue)

                    Case 1   'iTERAN1系バックアップディレクトリ名
                        setEditValue(c_TABLE_NAME_2, c_VER_1, strVersion)
                        setEditValue(c_TABLE_NAME_2, c_DIR_1, strValue)
                        setEditValue(c_TABLE_NAME_2, c_INSTALL_DIR_1, strInstallDir)

                    Case 2  'iTERAN2系バックアップディレクトリ名
                        setEditValue(c_TABLE_NAME_2, c_VER_2, strVersion)
                        setEditValue(c_TABLE_NAME_2, c_DIR_2, strValue)
                        setEditValue(c_TABLE_NAME_2, c_INSTALL_DIR_2, strInstallDir)

                    Case 9  'iTERANバックアップルートフォルダ名
                        setEditValue(c_TABLE_NAME_2, c_WORK_DIR, strValue)

                End Select
                xmlFileMake()
            End If
            Xmlds.AcceptChanges()
            Xmlds.Dispose()
            Xmlds = Nothing
        Catch ex As Exception
            Throw New Exception("状態ファイルの書込みエラー: WriteDirInfo" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    '---------------------------------------------------------------
    '   機能      :   状態ファイル書込み用のプロセス初期処理
    '   返り値    :   正常結果
    '   機能説明  :   データセット化及びファイル化
    '   備考      :
    '---------------------------------------------------------------
    Public Function initWriteStatusFile() As Boolean
        Try

            ' A missing file is created at once from the seeded dataset, so setEditValue always
            ' finds row 0; an existing file is read back whole. Any error, such as an unreadable
            ' file, gives False, and the callers then skip their edits.
            If Not File.Exists(StatusFilePath) Then
                'データセットの作成
                newStatusXmlDataset()
                Xmlds.WriteXml(StatusFilePath)
            Else
                Xmlds = New DataSet
                Xmlds.ReadXml(StatusFilePath)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '---------------------------------------------------------------
    '   機能      :   状態ファイル書込み用のデータセット作成
    '   返り値    :   
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Function newStatusXmlDataset() As Boolean
        Try
            ' Columns are added without a type, so every value is stored and read back as a
            ' string; counts and IDs are turned back into integers by GetIntegerItem.
            Dim statusTable1 As DataTable = New DataTable
            statusTable1.TableName = c_TABLE_NAME
            statusTable1.Columns.Add(c_KEY1)
            statusTable1.Columns.Add(c_KEY2)

            Dim statusTable2 As DataTable = New DataTable
            statusTable2.TableName = c_TABLE_NAME_2
            statusTable2.Columns.Add(c_ITERAN_COUNT)
            statusTable2.Columns.Add(c_WORK_DIR)
            statusTable2.Columns.Add(c_VER_1)
            statusTable2.Columns.Add(c_DIR_1)
            statusTable2.Columns.Add(c_INSTALL_DIR_1)
            statusTable2.Columns.Add(c_VER_2)
            statusTable2.Columns.Add(c_DIR_2)
            statusTable2.Columns.Add(c_INSTALL_DIR_2)

            Xmlds = New DataSet
            Xmlds.DataSetName = c_DATASET_NAME
            Xmlds.Tables.Add(statusTable1)
            Xmlds.Tables.Add(statusTable2)

            Dim dr As DataRow
            dr = Xmlds.Tables(c_TABLE_NAME).NewRow
            ' The seed rows hold 0 and DUMMY placeholders because setEditValue only ever edits
            ' Rows(0); without a row, the first edit would fail. getStatusInfo reads an untouched
            ' count of 0 as no installs and skips the per-install fields.
            dr(c_KEY1) = "0"
            dr(c_KEY2) = "DUMMY"
            Xmlds.Tables(c_TABLE_NAME).Rows.Add(dr)

            dr = Xmlds.Tables(c_TABLE_NAME_2).NewRow
            dr(c_ITERAN_COUNT) = "0"
            dr(c_WORK_DIR) = "DUMMY"
            dr(c_VER_1) = "0"
            dr(c_DIR_1) = "DUMMY"
            dr(c_INSTALL_DIR_1) = "DUMMY"
            dr(c_VER_2) = "0"
            dr(c_DIR_2) = "DUMMY"
            dr(c_INSTALL_DIR_2) = "DUMMY"
            Xmlds.Tables(c_TABLE_NAME_2).Rows.Add(dr)

            ' AcceptChanges leaves the seed rows unchanged, so the DataSet carries no pending
            ' edits when it is first written.
            Xmlds.AcceptChanges()

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '---------------------------------------------------------------
    '   機能      :   状態ファイル書込み用データセット値セット処理
    '   返り値    :   
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Function setEditValue(ByVal strTableName As String, ByVal strKey As String, ByVal strValue As String) As Boolean
        Try
            ' Always writes into the first row of the named table. An unknown table or column, or
            ' a table with no rows, throws inside the Try and comes back as False, which
            ' WriteStatus and WriteDirInfo do not check.
            Xmlds.Tables(strTableName).Rows(0)(strKey) = strValue
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '---------------------------------------------------------------
    '   機能      :   状態ファイル書込み用のメイン処理
    '   返り値    :   
    '   機能説明  :   ファイルへの書込み
    '   備考      :
    '---------------------------------------------------------------
    Public Function xmlFileMake() As Boolean
        Try
            ' With no dataset loaded, an empty DataSet is written, which replaces the status file
            ' with one that holds no tables. getStatusInfo then finds no tables and leaves the
            ' Common values as they were.
            If IsNothing(Xmlds) Then
                Xmlds = New DataSet
            End If
            ' A write failure returns False instead of throwing.
            Xmlds.WriteXml(StatusFilePath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '---------------------------------------------------------------
    '   機能      :   状態情報の読み込みメイン処理
    '   返り値    :   なし
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Sub getStatusInfo()
        Try
            ' Restores in Common what BackupiTERAN and WriteStatus stored, so a later run can
            ' continue with the same backup folders. Count, ID, status text and work folder are
            ' read only when their table, row and column exist, so a partial file leaves those
            ' values as they were.
            If File.Exists(StatusFilePath) Then
                Xmlds = New DataSet
                Xmlds.ReadXml(StatusFilePath)

                If Xmlds.Tables.Contains(c_TABLE_NAME) AndAlso Xmlds.Tables(c_TABLE_NAME).Rows.Count > 0 Then
                    If Xmlds.Tables(c_TABLE_NAME).Columns.Contains(c_KEY1) Then
                        Common.statusID = GetIntegerItem(Xmlds.Tables(c_TABLE_NAME).Rows(0)(c_KEY1))
                    End If
                End If
                If Xmlds.Tables.Contains(c_TABLE_NAME) AndAlso Xmlds.Tables(c_TABLE_NAME).Rows.Count > 0 Then
                    If Xmlds.Tables(c_TABLE_NAME).Columns.Contains(c_KEY2) Then
                        Common.statusString = Xmlds.Tables(c_TABLE_NAME).Rows(0)(c_KEY2).ToString
                    End If
                End If
                If Xmlds.Tables.Contains(c_TABLE_NAME_2) AndAlso Xmlds.Tables(c_TABLE_NAME_2).Rows.Count > 0 Then
                    If Xmlds.Tables(c_TABLE_NAME_2).Columns.Contains(c_ITERAN_COUNT) Then
                        Common.iTERANCount = GetIntegerItem(Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_ITERAN_COUNT))
                    End If
                    If Xmlds.Tables(c_TABLE_NAME_2).Columns.Contains(c_WORK_DIR) Then
                        Me.Dir_Work = Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_WORK_DIR).ToString
                    End If
                    ' The per-install fields are read only when the count is not 0. A count of 2
                    ' reads both slots, and any other nonzero count reads only the first install's
                    ' fields.
                    If Common.iTERANCount <> 0 Then
                        Common.valVersion(0) = GetIntegerItem(Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_VER_1))
                        Common.workDirVersion(0) = Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_DIR_1).ToString
                        Common.InstallDir(0) = Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_INSTALL_DIR_1).ToString
                        If Common.iTERANCount = 2 Then
                            Common.valVersion(1) = GetIntegerItem(Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_VER_2))
                            Common.workDirVersion(1) = Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_DIR_2).ToString
                            Common.InstallDir(1) = Xmlds.Tables(c_TABLE_NAME_2).Rows(0)(c_INSTALL_DIR_2).ToString
                        End If
                    End If
                End If
            Else
                ' No status file means a fresh start: the step counter restarts at 0, and the next
                ' WriteStatus stores 1.
                Common.statusID = 0
            End If
        Catch ex As Exception
            Throw New Exception("状態ファイルの読み込みエラー: getStatusInfo" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    Private Function GetIntegerItem(ByVal obj As Object) As Integer
        Try
            ' Turns a status-file cell into an integer. DBNull, text that is not a whole number
            ' (such as the DUMMY placeholder) and any conversion error all give 0: a cell of 2
            ' gives 2, and a cell of 2.5 gives 0.
            Dim val As Integer = 0
            If IsDBNull(obj) Then
                Return 0
            End If
            If Integer.TryParse(CStr(obj), val) Then
                Return val
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   ログファイル用メッセージの生成
    '   返り値    :   メッセージ
    '   機能説明  :   進捗画面表示メッセージから
    '   　　　　　　  ログ用のメッセージを作成する
    '   備考      :
    '---------------------------------------------------------------
    Public Function getLogString(ByVal JobString As String, ByVal flag As Boolean) As String
        Try
            Dim rtn As String = JobString
            ' Rewrites a progress text for the log by replacing 中 followed by a space: True gives
            ' 処理開始 and False gives 処理終了. A text that lacks that pair comes back unchanged.
            If flag = True Then
                rtn = Replace(JobString, "中 ", "処理開始")
            Else
                rtn = Replace(JobString, "中 ", "処理終了")
            End If
            Return rtn
        Catch ex As Exception
            Return JobString
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   状態ファイルの削除
    '   返り値    :   なし
    '   機能説明  :   
    '   備考      :
    '---------------------------------------------------------------
    Public Sub DeleteStatusFile()
        Try
            ' Removing the status file makes the next getStatusInfo start from statusID 0 and
            ' initUpGrade pick a fresh dated name. Nothing is logged when the file is already
            ' gone.
            If File.Exists(StatusFilePath) Then
                File.Delete(StatusFilePath)
                WriteLog("状態ファイル削除")
            End If
        Catch ex As Exception
            Throw New Exception("状態ファイル削除処理エラー: DeleteStatusFile" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    '---------------------------------------------------------------
    '   機能      :   設定情報更新
    '   返り値    :   無し
    '   機能説明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Public Function SettingInfoShift() As Boolean
        Try
            Dim iTERANv7Dir As String = GetInstallDirFromReg()
            ' The registry folder is expected to end with a separator, which Left drops: C:\App\
            ' becomes C:\App. An empty registry value gives a length of -1, Left throws, and the
            ' Catch reports the whole step as failed.
            iTERANv7Dir = Left(iTERANv7Dir, Len(iTERANv7Dir) - 1)
            Dim conf7Dir As String = Path.Combine(iTERANv7Dir, Common.CONF_DIR)
            Dim rpt7Dir As String = Path.Combine(iTERANv7Dir, Common.RPT_DIR)
            Dim xsd7Dir As String = Path.Combine(iTERANv7Dir, Common.XSD_DIR)

            Dim confACMSDir As String = String.Empty
            Dim confOldDir As String = String.Empty
            Dim confNewDir As String = String.Empty
            Dim rptOldDir As String = String.Empty
            Dim rptNewDir As String = String.Empty
            Dim xsdOldDir As String = String.Empty
            Dim xsdNewDir As String = String.Empty
            ' With two installs, each folder is copied from install 1's backup first and install
            ' 0's second. File.Copy overwrites, so where both hold a file of the same name,
            ' install 0's copy stays, while files only install 1 has also remain.
            If Common.iTERANCount = 2 Then
                '設定情報ファイル（conf,rpt,xsd）
                confOldDir = Path.Combine(Common.workDirVersion(0), Common.CONF_DIR)
                confNewDir = Path.Combine(Common.workDirVersion(1), Common.CONF_DIR)
                rptOldDir = Path.Combine(Common.workDirVersion(0), Common.RPT_DIR)
                rptNewDir = Path.Combine(Common.workDirVersion(1), Common.RPT_DIR)
                xsdOldDir = Path.Combine(Common.workDirVersion(0), Common.XSD_DIR)
                xsdNewDir = Path.Combine(Common.workDirVersion(1), Common.XSD_DIR)

                '設定情報ファイル（conf,rpt,xsd）
                WriteLog("[" & confNewDir & "]" & "から" & "[" & conf7Dir & "]" & "へコピー開始")
                ' True skips ITERAN_MDB and ITTMR.xml only at the top of conf, because
                ' schedulerInfoShift rebuilds the scheduler from install 1's ITTMR.xml. The
                ' recursion inside CopyDirectory uses the default, so subfolders are copied whole.
                ' The install 0 copy that follows passes False, so its ITTMR.xml does land in the
                ' new conf.
                CopyDirectory(confNewDir, conf7Dir, True)
                WriteLog("[" & confNewDir & "]" & "から" & "[" & conf7Dir & "]" & "へコピー完了")

                WriteLog("[" & confOldDir & "]" & "から" & "[" & conf7Dir & "]" & "へコピー開始")
                ' This source folder is also named CONF_DIR, so its 8080 subfolder is merged file
                ' by file through FileCopyForObvino instead of being copied over.
                CopyDirectory(confOldDir, conf7Dir, False)
                WriteLog("[" & confOldDir & "]" & "から" & "[" & conf7Dir & "]" & "へコピー完了")

                WriteLog("[" & rptNewDir & "]" & "から" & "[" & rpt7Dir & "]" & "へコピー開始")
                CopyDirectory(rptNewDir, rpt7Dir, False)
                WriteLog("[" & rptNewDir & "]" & "から" & "[" & rpt7Dir & "]" & "へコピー完了")
                WriteLog("[" & rptOldDir & "]" & "から" & "[" & rpt7Dir & "]" & "へコピー開始")
                CopyDirectory(rptOldDir, rpt7Dir, False)
                WriteLog("[" & rptOldDir & "]" & "から" & "[" & rpt7Dir & "]" & "へコピー完了")

                WriteLog("[" & xsdNewDir & "]" & "から" & "[" & xsd7Dir & "]" & "へコピー開始")
                CopyDirectory(xsdNewDir, xsd7Dir, False)
                WriteLog("[" & xsdNewDir & "]" & "から" & "[" & xsd7Dir & "]" & "へコピー完了")
                WriteLog("[" & xsdOldDir & "]" & "から" & "[" & xsd7Dir & "]" & "へコピー開始")
                CopyDirectory(xsdOldDir, xsd7Dir, False)
                WriteLog("[" & xsdOldDir & "]" & "から" & "[" & xsd7Dir & "]" & "へコピー完了")
            ElseIf Common.iTERANCount = 1 Then
                confOldDir = Path.Combine(Common.workDirVersion(0), Common.CONF_DIR)
                rptOldDir = Path.Combine(Common.workDirVersion(0), Common.RPT_DIR)
                xsdOldDir = Path.Combine(Common.workDirVersion(0), Common.XSD_DIR)

                WriteLog("[" & confOldDir & "]" & "から" & "[" & conf7Dir & "]" & "へコピー開始")
                CopyDirectory(confOldDir, conf7Dir, True)
                WriteLog("[" & confOldDir & "]" & "から" & "[" & conf7Dir & "]" & "へコピー完了")

                WriteLog("[" & rptOldDir & "]" & "から" & "[" & rpt7Dir & "]" & "へコピー開始")
                CopyDirectory(rptOldDir, rpt7Dir, False)
                WriteLog("[" & rptOldDir & "]" & "から" & "[" & rpt7Dir & "]" & "へコピー完了")

                WriteLog("[" & xsdOldDir & "]" & "から" & "[" & xsd7Dir & "]" & "へコピー開始")
                CopyDirectory(xsdOldDir, xsd7Dir, False)
                WriteLog("[" & xsdOldDir & "]" & "から" & "[" & xsd7Dir & "]" & "へコピー完了")
            End If
            ' The settings folder under ACMSLITENEO_DIR is copied only when install 0's version
            ' value is 5 and its backup holds that folder. OtherFileShift excludes
            ' ACMSLITENEO_DIR, so for other versions the folder is not carried over at all.
            If Common.valVersion(0) = 5 Then
                'SAGA用設定ファイル（システム設定情報）、あった場合
                Dim ACMSLiteNeoConf5Dir As String = Path.Combine(Path.Combine(Common.workDirVersion(0), Common.ACMSLITENEO_DIR), Common.SETTINGS_DIR)
                Dim ACMSLiteNeoConf7Dir As String = Path.Combine(Path.Combine(iTERANv7Dir, Common.ACMSLITENEO_DIR), Common.SETTINGS_DIR)
                If Directory.Exists(ACMSLiteNeoConf5Dir) Then
                    WriteLog("[" & ACMSLiteNeoConf5Dir & "]" & "から" & "[" & ACMSLiteNeoConf7Dir & "]" & "へコピー開始")
                    CopyDirectory(ACMSLiteNeoConf5Dir, ACMSLiteNeoConf7Dir, True)
                    WriteLog("[" & ACMSLiteNeoConf5Dir & "]" & "から" & "[" & ACMSLiteNeoConf7Dir & "]" & "へコピー完了")
                End If
            End If
            'その他設定ファイル等更新（通信ソフトの設定等）
            OtherFileShift(iTERANv7Dir)
            'スケジューラー情報データベース生成
            schedulerInfoShift()
            'DUMMYのファイルの場合は、削除する
            If Common.SchedulerErrFlag = True AndAlso Common.newFileFlag = True Then
                ' schedulerInfoShift catches its own errors and only raises SchedulerErrFlag. When
                ' it failed after creating a placeholder-only scheduler file in this run, that
                ' file is removed here so the new install is not left holding DUMMY rows. A
                ' scheduler file that existed before is kept.
                Dim dummyScheduler As String = Path.Combine(Path.Combine(iTERANv7Dir, Common.CONF_DIR), c_NEW_SCHEDULE_SET)
                WriteLog("DUMMYのみのスケジューラファイル削除")
                File.Delete(dummyScheduler)
            End If

            'Chainコマンド設定ファイル削除処理
            ChainSettingFileDelete()

            ' Scheduler problems alone do not make the result False, since schedulerInfoShift does
            ' not rethrow; errors from the copies, OtherFileShift or ChainSettingFileDelete do.
            Return True
        Catch ex As Exception
            WriteLog("設定情報更新エラー: SettingInfoShift" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace, True)
            ' Besides the False result, Common.ErrorFlag is raised so the caller can check it
            ' later.
            Common.ErrorFlag = True
            Return False
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   その他設定ファイル等更新（通信ソフトの設定等）
    '   返り値    :   無し
    '   機能説明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Private Function OtherFileShift(ByVal iTERANv7Dir As String) As Boolean
        Try
            Dim workDirName As String = String.Empty
            Dim oldDirPath As String = String.Empty
            Dim newDirPath As String = String.Empty
            ' Copies every top-level backup folder whose name is not in iTERAN_Dirs into the new
            ' install under the same name. Install 1 is handled first and install 0 second, so
            ' install 0's files overwrite same-named ones.
            Dim skippedDirs As New ArrayList(iTERAN_Dirs)
            If Common.iTERANCount = 2 Then
                For Each oldDirPath In Directory.GetDirectories(Common.workDirVersion(1))
                    ' Splitting on Common.DirSep and taking the last piece yields the folder's own
                    ' name. ArrayList.Contains compares exactly, so a folder whose name differs
                    ' from an excluded one only in letter case is copied.
                    Dim ary() As String = Split(oldDirPath, Common.DirSep)
                    workDirName = ary(UBound(ary))
                    If Not skippedDirs.Contains(workDirName) Then
                        ' newDirPath rebuilds the same path as oldDirPath. The copy passes False,
                        ' so all files are taken, including any ITERAN_MDB or ITTMR.xml.
                        newDirPath = Path.Combine(Common.workDirVersion(1), workDirName)
                        WriteLog("[" & newDirPath & "]" & "から" & "[" & Path.Combine(iTERANv7Dir, workDirName) & "]" & "へコピー開始")
                        CopyDirectory(newDirPath, Path.Combine(iTERANv7Dir, workDirName), False)
                        WriteLog("[" & newDirPath & "]" & "から" & "[" & Path.Combine(iTERANv7Dir, workDirName) & "]" & "へコピー完了")
                    End If
                Next
            End If
            ' This loop runs for every count, so with a count of 1 only install 0's extra folders
            ' are copied.
            For Each oldDirPath In Directory.GetDirectories(Common.workDirVersion(0))
                Dim ary() As String = Split(oldDirPath, Common.DirSep)
                workDirName = ary(UBound(ary))
                If Not skippedDirs.Contains(workDirName) Then
                    newDirPath = Path.Combine(Common.workDirVersion(0), workDirName)
                    WriteLog("[" & newDirPath & "]" & "から" & "[" & Path.Combine(iTERANv7Dir, workDirName) & "]" & "へコピー開始")
                    CopyDirectory(newDirPath, Path.Combine(iTERANv7Dir, workDirName), False)
                    WriteLog("[" & newDirPath & "]" & "から" & "[" & Path.Combine(iTERANv7Dir, workDirName) & "]" & "へコピー完了")
                End If
            Next
        Catch ex As Exception
            Throw New Exception("その他設定ファイル等更新（通信ソフトの設定等）エラー: OtherFileShift" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '---------------------------------------------------------------
    '   机能      :   スケジューラーファイル情報処理メイン処理
    '   返り値    :   無し
    '   机能説明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Private Function schedulerInfoShift() As Boolean
        Try
            Dim iTERANv7Dir As String = GetInstallDirFromReg()
            iTERANv7Dir = Left(iTERANv7Dir, Len(iTERANv7Dir) - 1)
            Dim confDir As String = Path.Combine(iTERANv7Dir, Common.CONF_DIR)
            Dim schedulerNewFile As String = Path.Combine(confDir, c_NEW_SCHEDULE_SET)
            Dim ds As DataSet = New DataSet
            ' The flag is cleared at the start, so only a failure in this run leads
            ' SettingInfoShift to delete a placeholder file.
            Common.SchedulerErrFlag = False
            If Common.iTERANCount = 2 Then
                ' With two installs, the old-format file is taken from install 1's backup only;
                ' install 0's ITTMR.xml is not converted.
                Dim schedulerOldFile As String = Path.Combine(Path.Combine(Common.workDirVersion(1), Common.CONF_DIR), c_OLD_SCHEDULE_SET)

                If File.Exists(schedulerOldFile) Then
                    WriteLog("[" & schedulerOldFile & "]" & "＋" & "[" & schedulerNewFile & "]" & "スケジューラファイルマージ処理開始")
                    ' CreateSchedulerFile makes sure the target exists with at least one row so
                    ' its schema can be read. A file with real rows is kept, and a file with none
                    ' is recreated holding a DUMMY row.
                    CreateSchedulerFile(schedulerNewFile)

                    ' Only the schema is loaded, so ds starts with the SCHEDULE columns and no
                    ' rows. mergeSchedulerFile then fills it with the converted old rows followed
                    ' by the file's existing rows.
                    ds.ReadXmlSchema(schedulerNewFile)
                    mergeSchedulerFile(ds, schedulerOldFile, schedulerNewFile, True)

                    WriteLog("[" & schedulerOldFile & "]" & "＋" & "[" & schedulerNewFile & "]" & "スケジューラファイルマージ処理完了")
                    WriteLog("スケジューラファイルマージ処理終了")
                End If
            Else
                Dim schedulerf5Dir As String = Path.Combine(Common.workDirVersion(0), Common.CONF_DIR)
                ' With one install, the old file is converted only when install 0's version value
                ' is below 5. From 5 on no conversion happens and ds keeps no tables.
                If Common.valVersion(0) < 5 Then
                    Dim schedulerOldFile As String = Path.Combine(schedulerf5Dir, c_OLD_SCHEDULE_SET)
                    If File.Exists(schedulerOldFile) Then
                        WriteLog("[" & schedulerOldFile & "]" & "＋" & "[" & schedulerNewFile & "]" & "スケジューラファイルマージ処理開始")
                        CreateSchedulerFile(schedulerNewFile)

                        ds.ReadXmlSchema(schedulerNewFile)
                        mergeSchedulerFile(ds, schedulerOldFile, schedulerNewFile, True)

                        WriteLog("[" & schedulerOldFile & "]" & "＋" & "[" & schedulerNewFile & "]" & "スケジューラファイルマージ処理完了")
                    End If
                End If
            End If
            'DUMMY行を削除
            If Not ds.Tables.Count = 0 Then
                'データセットテーブルにデータあり
                If Not ds.Tables(0).Rows.Count <= 1 Then
                    ' With more than one row, every row whose CHAIN_CODE is DUMMY is deleted and
                    ' the rest written back over the scheduler file; the placeholder plus three
                    ' converted rows leaves three rows. When no merge ran, ds has no tables and
                    ' the file is left as it is.
                    Dim dummyRow As DataRow() = ds.Tables(0).Select(c_CHAIN_CODE & " = '" & "DUMMY" & "'")
                    For Each dr As DataRow In dummyRow
                        dr.Delete()
                    Next
                    ds.AcceptChanges()
                    ds.WriteXml(schedulerNewFile)
                ElseIf Common.newFileFlag = True Then
                    ' Only the placeholder of the file this run created is left, so the file goes.
                    File.Delete(schedulerNewFile)
                End If
            End If
            ds = Nothing

        Catch ex As Exception
            ' Errors are logged and flagged but not rethrown, so the settings shift goes on
            ' without the scheduler data.
            Common.SchedulerErrFlag = True
            WriteLog("スケジューラファイルマージ処理エラー: schedulerInfoShift" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace, True)
        End Try
    End Function

    '---------------------------------------------------------------
    '   机能      :   スケジューラーファイル存在チェック
    '   返り値    :   
    '   机能説明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Private Function CreateSchedulerFile(ByVal filePath As String) As Boolean
        ' An existing file counts as empty when it reads back with no tables, or its first table
        ' has no rows; such a file is deleted and recreated. A file with rows is kept and returns
        ' True at once, without touching newFileFlag.
        Try
            'ファイル存在確認
            If File.Exists(filePath) Then
                Dim dsChk As DataSet = New DataSet
                dsChk.ReadXml(filePath)
                If dsChk.Tables.Count = 0 Then
                    WriteLog("空のスケジューラファイル削除開始")
                    File.Delete(filePath)
                    WriteLog("空のスケジューラファイル削除完了")
                Else
                    If dsChk.Tables(0).Rows.Count = 0 Then
                        WriteLog("空のスケジューラファイル削除開始")
                        File.Delete(filePath)
                        WriteLog("空のスケジューラファイル削除完了")
                    Else
                        WriteLog("スケジューラファイルあり")
                        Return True
                    End If
                End If
            End If

            WriteLog("スケジューラファイル作成開始")

            'データテーブルの作成
            Dim schedulerTable As DataTable = New DataTable
            ' Every column holds DUMMY in the seed row. A data-only XML file with no rows would
            ' save no columns, and the caller reads the schema back from this file, so the row
            ' keeps the columns; schedulerInfoShift removes it afterwards by its CHAIN_CODE.
            schedulerTable.TableName = c_SCHEDULE_TABLE_NAME
            schedulerTable.Columns.Add(c_CHAIN_CODE)
            schedulerTable.Columns.Add(c_CHAIN_NAME)
            schedulerTable.Columns.Add(c_USER_CODE)
            schedulerTable.Columns.Add(c_USER_NAME)
            schedulerTable.Columns.Add(c_JOB_TIME_H)
            schedulerTable.Columns.Add(c_JOB_TIME_M)
            schedulerTable.Columns.Add(c_JOB_ID)
            schedulerTable.Columns.Add(c_JOB_NAME)
            schedulerTable.Columns.Add(c_JOB_PRINT)
            schedulerTable.Columns.Add(c_JOB_FILE_OUT_PATH)

            'データセットの作成
            Dim schedulerDs As DataSet = New DataSet
            schedulerDs.DataSetName = c_DATASET_NAME
            schedulerDs.Tables.Add(schedulerTable)

            'データの追加
            Dim dr As DataRow
            dr = schedulerDs.Tables(c_SCHEDULE_TABLE_NAME).NewRow
            dr(c_CHAIN_CODE) = "DUMMY"
            dr(c_CHAIN_NAME) = "DUMMY"
            dr(c_USER_CODE) = "DUMMY"
            dr(c_USER_NAME) = "DUMMY"
            dr(c_JOB_TIME_H) = "DUMMY"
            dr(c_JOB_TIME_M) = "DUMMY"
            dr(c_JOB_ID) = "DUMMY"
            dr(c_JOB_NAME) = "DUMMY"
            dr(c_JOB_PRINT) = "DUMMY"
            dr(c_JOB_FILE_OUT_PATH) = "DUMMY"
            schedulerDs.Tables(c_SCHEDULE_TABLE_NAME).Rows.Add(dr)

            '確定処理
            schedulerDs.AcceptChanges()

            'ファイル化
            schedulerDs.WriteXml(filePath)
            ' newFileFlag records that this run created the file. That is what allows
            ' schedulerInfoShift and SettingInfoShift to delete it when it ends up holding only
            ' the placeholder.
            Common.newFileFlag = True

            WriteLog("スケジューラファイル作成：[" & filePath & "]")
            WriteLog("スケジューラファイル作成終了")
        Catch ex As Exception
            Throw New Exception("スケジューラファイル作成エラー: CreateSchedulerFile" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '---------------------------------------------------------------
    '   机能      :   スケジューラーファイル情報処理メイン処理
    '   返り値    :   無し
    '   机能説明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Private Function mergeSchedulerFile(ByRef ds As DataSet, ByVal oldSchedulerFile As String, ByVal newSchedulerFile As String, ByVal oldFlag As Boolean) As Boolean
        Try
            Dim oldDs As DataSet = New DataSet
            Dim newDs As DataSet = New DataSet
            Dim resultDs As DataSet = New DataSet
            ' Both files are read whole. The new file already holds at least the placeholder row,
            ' because CreateSchedulerFile ran first.
            oldDs.ReadXml(oldSchedulerFile)
            newDs.ReadXml(newSchedulerFile)
            If oldFlag = True Then
                For Each dt As DataTable In oldDs.Tables
                    ' An empty filter returns every row of the table. Only rows whose SR column is
                    ' 1 are converted; a table without SR or TIME throws, and the whole merge
                    ' fails.
                    Dim drs() As DataRow = oldDs.Tables(dt.TableName).Select("")
                    For Each dr As DataRow In drs
                        If CType(dr(c_SR), String) = "1" Then
                            Dim drAdd As DataRow = ds.Tables(c_SCHEDULE_TABLE_NAME).NewRow
                            ' TIME is taken as HHMM text: 0930 gives hour 09 and minute 30. Names
                            ' are left empty, the job name is fixed to 受信 and printing to TRUE,
                            ' all stored as text in the untyped columns.
                            Dim timeString As String = CType(dr(c_TIME), String)
                            drAdd(c_CHAIN_CODE) = dr(c_SYA_CD)
                            drAdd(c_CHAIN_NAME) = String.Empty
                            drAdd(c_USER_CODE) = dr(c_TRI_CD)
                            drAdd(c_USER_NAME) = String.Empty
                            drAdd(c_JOB_TIME_H) = Mid(timeString, 1, 2)
                            drAdd(c_JOB_TIME_M) = Mid(timeString, 3, 2)
                            drAdd(c_JOB_ID) = dr(c_FIL_ID)
                            drAdd(c_JOB_NAME) = "受信"
                            drAdd(c_JOB_PRINT) = "TRUE"
                            drAdd(c_JOB_FILE_OUT_PATH) = String.Empty
                            ds.Tables(c_SCHEDULE_TABLE_NAME).Rows.Add(drAdd)
                        End If
                    Next
                    ' Accepting after each old table leaves ds with no pending changes before the
                    ' next table or the final merge.
                    ds.AcceptChanges()
                Next
            Else

                ' With oldFlag False, the old file's tables are merged as they are instead of
                ' being converted; both callers here pass True.
                ds.Merge(oldDs, True, MissingSchemaAction.AddWithKey)

            End If
            ' The new file's rows, including its DUMMY placeholder, are added after the converted
            ' ones. Tables read from XML carry no primary key, so Merge appends rows rather than
            ' matching them.
            ds.Merge(newDs, True, MissingSchemaAction.AddWithKey)
            oldDs = Nothing
            newDs = Nothing
        Catch ex As Exception
            Throw New Exception("スケジューラファイルマージ処理エラー: mergeSchedulerFile" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '---------------------------------------------------------------
    '   机能      :   ＡＣＭＳLite設定ファイル削除メイン処理
    '   返り値    :   無し
    '   机能説明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Private Function ChainSettingFileDelete() As Boolean
        Try
            Dim acmsUseFlag As Boolean = False
            Dim fileExistCheck As Boolean = False
            Dim chainSettingFilePath As String = String.Empty
            Dim iTERANv7Dir As String = GetInstallDirFromReg()
            iTERANv7Dir = Left(iTERANv7Dir, Len(iTERANv7Dir) - 1)
            iTERANv7Dir = Path.Combine(iTERANv7Dir, Common.CONF_DIR)
            Dim conf5Dir As String = Path.Combine(Common.workDirVersion(0), Common.CONF_DIR)
            chainSettingFilePath = Path.Combine(conf5Dir, c_Setting_DelFile_NAME)
            ' fileExistCheck records whether install 0's backup conf already held
            ' ACMSLiteWin7.xml.
            If File.Exists(chainSettingFilePath) Then
                fileExistCheck = True
            End If

            ' Each subfolder of install 0's backup conf is checked for a COMM_INFO.xml; the first
            ' one that useACMSLite accepts ends the search.
            For Each confLikeDirPath As String In Directory.GetDirectories(conf5Dir)
                Dim confLikeName As String = Path.GetFileName(confLikeDirPath)

                Dim commInfoPath As String = Path.Combine(Path.Combine(conf5Dir, confLikeName), c_COMM_INFO_FILE_NAME)
                If File.Exists(commInfoPath) Then
                    If useACMSLite(commInfoPath) Then
                        acmsUseFlag = True
                        Exit For
                    End If
                End If
            Next

            ' The file is deleted from the new install's conf only when some COMM_INFO.xml uses
            ' the JX_ACMS key and the old conf did not have the file. Any other case deletes
            ' nothing and returns False, as does an already absent file; key found and no old file
            ' gives a deletion and True.
            If acmsUseFlag = True AndAlso fileExistCheck = False Then
                chainSettingFilePath = Path.Combine(iTERANv7Dir, c_Setting_DelFile_NAME)
                If File.Exists(chainSettingFilePath) Then
                    WriteLog("[" & chainSettingFilePath & "]" & "削除開始")
                    ' The attribute is reset first, because File.Delete fails on a read-only file.
                    File.SetAttributes(chainSettingFilePath, FileAttributes.Normal)
                    File.Delete(chainSettingFilePath)
                    WriteLog("[" & chainSettingFilePath & "]" & "削除完了")
                Else
                    WriteLog("[ACMSLiteWin7.xml]はファイルが存在しないため削除不要")
                    Return False
                End If
            Else

                WriteLog("[ACMSLiteWin7.xml]は削除不要")
                Return False
            End If

            Return True
        Catch ex As Exception
            Throw New Exception("[ACMSLiteWin7.xml]ファイル削除処理エラー: ChainSettingFileDelete" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '---------------------------------------------------------------
    '   机能      :   ACMSLite使用有無チェック
    '   返り値    :   
    '   机能说明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Private Function useACMSLite(ByVal commInfoPath As String) As Boolean

        Try
            Dim Xmlds_chk As DataSet = New DataSet
            Dim drsChk As DataRow() = Nothing
            Dim useAcmsFlag As Boolean = False
            Try
                ' A file that cannot be read as XML, such as an empty one, is logged with error
                ' markers and counted as not using the key, instead of stopping the upgrade.
                Xmlds_chk.ReadXml(commInfoPath)
            Catch ex As Exception
                WriteLog("[" & commInfoPath & "]読み込みエラー：空ファイルまたは不正なファイル", True)
                Return False
            End Try

            ' Only the first table is examined: no tables, no rows or no KEY column all count as
            ' not in use.
            If Xmlds_chk.Tables.Count = 0 Then
                Return False
            End If

            If Xmlds_chk.Tables(0).Rows.Count = 0 Then
                Return False
            End If

            If Not Xmlds_chk.Tables(0).Columns.Contains(c_COMM_INFO_KEY) Then
                Return False
            End If

            ' Matches rows whose KEY equals JX_ACMS exactly. The logged figure is the number of
            ' matches, and one or more gives True.
            drsChk = Xmlds_chk.Tables(0).Select("KEY ='" & c_AcmsLite_Key & "'")
            WriteLog(commInfoPath + "[" + CType(drsChk.Length, String) + "]")
            If drsChk.Length > 0 Then
                useAcmsFlag = True
            End If

            Xmlds_chk.Dispose()
            Xmlds_chk = Nothing

            Return useAcmsFlag
        Catch ex As Exception
            Throw New Exception("ACMSLite設定確認処理エラー: useACMSLite" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '---------------------------------------------------------------
    '   机能      :   データベースファイルコピー処理
    '   返り値    :   成否
    '   机能说明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Public Function DatabaseShift() As Boolean
        Try
            Dim iTERANv7Dir As String = GetInstallDirFromReg()
            iTERANv7Dir = Left(iTERANv7Dir, Len(iTERANv7Dir) - 1)
            Dim mdbDir As String = Path.Combine(iTERANv7Dir, Common.MDB_DIR)

            ' Two installs: the database folders of install 1 and then install 0 are copied
            ' without ITERAN_MDB and ITTMR.xml at the top level. Other database files from install
            ' 0 therefore overwrite install 1's, and the new install's ITERAN_MDB is merged below
            ' rather than replaced by a copy.
            If Common.iTERANCount = 2 Then
                Dim oldMdbDir As String = Path.Combine(Common.workDirVersion(0), Common.MDB_DIR)
                Dim newMdbDir As String = Path.Combine(Common.workDirVersion(1), Common.MDB_DIR)

                ' The branch depends on install 1's version value. 0 merges into the new install's
                ' own ITERAN_MDB, and any other value builds that file from the two backups.
                If Common.valVersion(1) = 0 Then
                    '2系がＩＢＭ製の場合

                    '退避したデータの内容をコピーする
                    WriteLog("[" & newMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー開始")
                    CopyDirectory(newMdbDir, mdbDir, True)
                    WriteLog("[" & newMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー完了")
                    WriteLog("[" & oldMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー開始")
                    CopyDirectory(oldMdbDir, mdbDir, True)
                    WriteLog("[" & oldMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー完了")

                    'iteran.mdb
                    Dim iteranMDB_Old As String = Path.Combine(oldMdbDir, Common.ITERAN_MDB)
                    Dim iteranMDB_New As String = Path.Combine(newMdbDir, Common.ITERAN_MDB)
                    Dim iteranMDB_V7 As String = Path.Combine(mdbDir, Common.ITERAN_MDB)

                    '新_サーバー用マスタデータベース（サーバー）
                    If File.Exists(iteranMDB_New) Then
                        WriteLog("[" & iteranMDB_New & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理開始")
                        ' The new install's database is both the first source and the target, so
                        ' its tables decide which tables are merged. Its rows are read before
                        ' ClearMDBTable empties each table, then written back together with
                        ' install 1's rows.
                        MergeDB(iteranMDB_V7, iteranMDB_New, iteranMDB_V7)
                        WriteLog("[" & iteranMDB_New & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理完了")

                        '旧_サーバー用データベース（サーバー）
                        If File.Exists(iteranMDB_Old) Then
                            WriteLog("[" & iteranMDB_Old & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理開始")
                            ' A second pass folds install 0's database into the result of the
                            ' first pass in the same way.
                            MergeDB(iteranMDB_V7, iteranMDB_Old, iteranMDB_V7)
                            WriteLog("[" & iteranMDB_Old & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理完了")
                        End If
                    Else
                        '旧_サーバー用データベース（サーバー）
                        If File.Exists(iteranMDB_Old) Then
                            WriteLog("[" & iteranMDB_Old & "]" & "から" & "[" & iteranMDB_V7 & "]" & "へコピー開始")
                            ' Without an ITERAN_MDB from install 1, install 0's file simply
                            ' replaces the new install's. The read-only flag it may carry from the
                            ' backup is then cleared.
                            File.Copy(iteranMDB_Old, iteranMDB_V7, True)
                            File.SetAttributes(iteranMDB_V7, FileAttributes.Normal)
                            WriteLog("[" & iteranMDB_Old & "]" & "から" & "[" & iteranMDB_V7 & "]" & "へコピー完了")
                        End If
                    End If
                Else
                    '2系がＩＢＭ製以外の場合
                    WriteLog("[" & newMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー開始")
                    CopyDirectory(newMdbDir, mdbDir, True)
                    WriteLog("[" & newMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー完了")
                    WriteLog("[" & oldMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー開始")
                    CopyDirectory(oldMdbDir, mdbDir, True)
                    WriteLog("[" & oldMdbDir & "]" & "から" & "[" & mdbDir & "]" & "へコピー完了")

                    'iteran.mdb
                    Dim iteranMDB_Old As String = Path.Combine(oldMdbDir, Common.ITERAN_MDB)
                    Dim iteranMDB_New As String = Path.Combine(newMdbDir, Common.ITERAN_MDB)
                    Dim iteranMDB_V7 As String = Path.Combine(mdbDir, Common.ITERAN_MDB)
                    If File.Exists(iteranMDB_Old) Then
                        If File.Exists(iteranMDB_New) Then
                            WriteLog("[" & iteranMDB_Old & "]" & "＋" & "[" & iteranMDB_New & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理開始")
                            ' Here the table list comes from install 0's database and install 1's
                            ' rows are merged in. The new install's ITERAN_MDB only receives the
                            ' result: those tables are emptied and refilled, and any table that
                            ' install 0's database lacks is left as it is.
                            MergeDB(iteranMDB_Old, iteranMDB_New, iteranMDB_V7)
                            WriteLog("[" & iteranMDB_Old & "]" & "＋" & "[" & iteranMDB_New & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理完了")
                        Else
                            ' With only install 0's database present, it replaces the new
                            ' install's file. The branch below does the same with install 1's
                            ' database when install 0 has none; with neither, the file stays
                            ' untouched.
                            WriteLog("[" & iteranMDB_Old & "]" & "から" & "[" & iteranMDB_V7 & "]" & "へコピー開始")
                            File.Copy(iteranMDB_Old, iteranMDB_V7, True)
                            File.SetAttributes(iteranMDB_V7, FileAttributes.Normal)
                            WriteLog("[" & iteranMDB_Old & "]" & "から" & "[" & iteranMDB_V7 & "]" & "へコピー完了")
                        End If
                    Else
                        If File.Exists(iteranMDB_New) Then
                            WriteLog("[" & iteranMDB_New & "]" & "から" & "[" & iteranMDB_V7 & "]" & "へコピー開始")
                            File.Copy(iteranMDB_New, iteranMDB_V7, True)
                            File.SetAttributes(iteranMDB_V7, FileAttributes.Normal)
                            WriteLog("[" & iteranMDB_New & "]" & "から" & "[" & iteranMDB_V7 & "]" & "へコピー完了")
                        End If
                    End If
                End If
            ElseIf Common.iTERANCount = 1 Then

                ' One install with version value 0: the folder is copied without ITERAN_MDB, and
                ' the backup's ITERAN_MDB is merged into the new install's. iteranMDB_V5 and
                ' iteranMDB_V7 name the same file, so the new install's database provides both the
                ' table list and the target.
                If Common.valVersion(0) = 0 Then
                    'iTERANがＩＢＭ製の場合
                    Dim mdbDirV5 As String = Path.Combine(Common.workDirVersion(0), Common.MDB_DIR)

                    WriteLog("[" & mdbDirV5 & "]" & "から" & "[" & mdbDir & "]" & "へコピー開始")
                    CopyDirectory(mdbDirV5, mdbDir, True)
                    WriteLog("[" & mdbDirV5 & "]" & "から" & "[" & mdbDir & "]" & "へコピー完了")

                    'iteran.mdb
                    Dim iteranMDB_V5 As String = Path.Combine(mdbDir, Common.ITERAN_MDB)
                    Dim iteranMDB_Eco As String = Path.Combine(mdbDirV5, Common.ITERAN_MDB)
                    Dim iteranMDB_V7 As String = Path.Combine(mdbDir, Common.ITERAN_MDB)

                    If File.Exists(iteranMDB_Eco) Then
                        WriteLog("[" & iteranMDB_V5 & "]" & "＋" & "[" & iteranMDB_Eco & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理開始")
                        MergeDB(iteranMDB_V5, iteranMDB_Eco, iteranMDB_V7)
                        WriteLog("[" & iteranMDB_V5 & "]" & "＋" & "[" & iteranMDB_Eco & "]" & "＋" & "[" & iteranMDB_V7 & "]" & "マージ処理完了")
                    End If
                Else
                    Dim mdbDirV5 As String = Path.Combine(Common.workDirVersion(0), Common.MDB_DIR)

                    WriteLog("[" & mdbDirV5 & "]" & "から" & "[" & mdbDir & "]" & "へコピー開始")
                    ' Any other version copies the whole folder, ITERAN_MDB included, overwriting
                    ' the new install's database files.
                    CopyDirectory(mdbDirV5, mdbDir, False)
                    WriteLog("[" & mdbDirV5 & "]" & "から" & "[" & mdbDir & "]" & "へコピー完了")
                End If
            End If
            ' A count of 0 or above 2 copies nothing and still returns True.
            Return True
        Catch ex As Exception
            WriteLog("データベース更新エラー: DatabaseShift" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace, True)
            Common.ErrorFlag = True
            Return False
        End Try
    End Function

    '-------------------------------------------------
    '　機能：データベースファイルマージメイン処理
    '　返り値：なし
    '　機能説明：指定した2つのＤＢをマージする
    '　備考：最高でも2つのデータベースのマージ
    '-------------------------------------------------
    Private Function MergeDB(ByVal mergeDB1 As String, ByVal mergeDB2 As String, ByVal ImportDB As String) As Boolean
        ' Works table by table over the tables of mergeDB1. Each table is loaded, mergeDB2's table
        ' of the same name is merged in when it exists, then the table in ImportDB is emptied and
        ' refilled from the merged rows. Reading comes before clearing, which is what lets
        ' ImportDB be the same file as mergeDB1.
        Try
            'DataSet型変数宣言
            Dim MergeDS As DataSet

            'Tableリスト取得
            Dim tbArrayList As ArrayList = GetTableArray(mergeDB1)

            '【iTERAN】データベースマージ処理
            For tcnt As Integer = 0 To tbArrayList.Count - 1
                'マスタデータベースのテーブルデータセットを作成する
                MergeDS = GetMDBDataSet(mergeDB1, CType(tbArrayList(tcnt), String))

                ' サーバー用データベースのテーブルデータセットを作成する
                If ExistTable(mergeDB2, CType(tbArrayList(tcnt), String)) Then

                    ' Both sides are filled with their primary keys, so Merge matches rows by key.
                    ' Rows whose key only mergeDB2 has are added; with preserveChanges True, the
                    ' values loaded from mergeDB1 stay for keys both files hold. Tables without a
                    ' key get all of mergeDB2's rows appended.
                    Dim Serv_MergeDS As DataSet = GetMDBDataSet(mergeDB2, CType(tbArrayList(tcnt), String))
                    'データセットのマージ
                    MergeDS.Merge(Serv_MergeDS, True, MissingSchemaAction.AddWithKey)
                    Serv_MergeDS.Dispose()
                    Serv_MergeDS = Nothing
                End If

                'インポートＤＢクリア
                ClearMDBTable(ImportDB, CType(tbArrayList(tcnt), String))
                'インポートＤＢへマージ結果データを書き込む
                ImportDBMergeData(MergeDS, CType(tbArrayList(tcnt), String), ImportDB)

                MergeDS.Dispose()
                MergeDS = Nothing
            Next

            Return True
        Catch ex As Exception
            Throw New Exception("データベースマージメイン処理エラー: MergeDB" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '　機能：MJETテーブルオープン
    '-------------------------------------------------------------------
    Private Function GetTableArray(ByVal DB_Path As String) As ArrayList
        Dim tbArray As New ArrayList
        Try
            'ADOオブジェクト宣言
            Dim Conn3 As New OleDb.OleDbConnection

            '文字列型変数宣言
            Dim connstr3 As String

            'ADOオブジェクトへのセット
            connstr3 = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DB_Path
            Conn3.ConnectionString = connstr3
            Dim MDB As Database
            MDB = New DBEngineClass().OpenDatabase(DB_Path)

            'テーブル名をArrayListに格納
            For i As Integer = 0 To MDB.TableDefs.Count - 1
                ' Table names come from DAO's TableDefs. Names starting with MSys, the Jet system
                ' tables, are skipped, so they are never cleared or rewritten.
                If Not MDB.TableDefs(i).Name Like "MSys*" Then
                    tbArray.Add(MDB.TableDefs(i).Name)
                End If
            Next
            '接続クローズ
            Conn3.Close()
            Conn3.Dispose()

            'オブジェクトのクローズ
            MDB.Close()

            Return tbArray
        Catch ex As Exception
            Throw New Exception("テーブル名一覧取得エラー: GetTableArray" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '　機能：テーブルの全データをDataSetに保管
    '-------------------------------------------------------------------
    Private Function GetMDBDataSet(ByVal DB_Path As String, ByVal tbName As String) As DataSet

        'DataSet
        Dim DSet As New DataSet
        Try
            'ADOオブジェクト宣言
            Dim Conn3 As New OleDb.OleDbConnection
            Dim command3 As OleDb.OleDbCommand
            Dim Adapter3 As OleDb.OleDbDataAdapter

            '文字列型変数宣言
            Dim sql As String
            Dim connstr3 As String

            'ADOオブジェクトへのセット
            connstr3 = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DB_Path
            Conn3.ConnectionString = connstr3
            Dim MDB As Database
            MDB = New DBEngineClass().OpenDatabase(DB_Path)

            ' Brackets around the name let tables whose names contain spaces or reserved words be
            ' queried. The adapter opens and closes the connection itself during Fill.
            sql = "SELECT * FROM [" & tbName & "]"
            command3 = New OleDb.OleDbCommand(sql, Conn3)

            Adapter3 = New OleDb.OleDbDataAdapter(command3)
            ' AddWithKey brings the table's primary key into the DataSet, which the Merge in
            ' MergeDB needs to match rows.
            Adapter3.MissingSchemaAction = MissingSchemaAction.AddWithKey

            'MissingSchemaAction.AddWithKeyにすると、空データのテーブルの場合、スキーマを持たないデータセットになるのでエラー発生する。
            'ので、クリアする
            Adapter3.Fill(DSet, tbName)
            If DSet.Tables(tbName).Rows.Count = 0 Then
                DSet.Tables(tbName).Rows.Clear()
            End If

            '接続クローズ
            Conn3.Close()
            Conn3.Dispose()

            'オブジェクトのクローズ
            MDB.Close()

            Return DSet
        Catch ex As Exception
            Throw New Exception("MDBデータベースデータセット化エラー: GetMDBDataSet" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        Finally
            DSet.Dispose()
            DSet = Nothing
        End Try
    End Function

    '　機能：テーブル存在チェック
    '-------------------------------------------------------------------
    Private Function ExistTable(ByVal DB_Path As String, ByVal tbName As String) As Boolean

        'Adoオブジェクトの定義
        Dim Conn3 As OleDb.OleDbConnection
        Conn3 = New OleDb.OleDbConnection

        Dim MDB As Database = Nothing
        Dim MDBENGINEObj As DBEngine
        MDBENGINEObj = New DBEngineClass

        Try
            'ADOオブジェクトへのセット
            Dim connstr3 As String
            connstr3 = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DB_Path
            Conn3.ConnectionString = connstr3

            MDB = MDBENGINEObj.OpenDatabase(DB_Path)

            ' Compares every TableDefs name, system tables included, with the requested one and
            ' returns at the first match.
            For i As Integer = 0 To MDB.TableDefs.Count - 1
                If MDB.TableDefs(i).Name = tbName Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Throw New Exception("テーブル存在チェックエラー: ExistTable" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        Finally
            '接続クローズ
            Conn3.Close()
            Conn3.Dispose()
            MDB.Close()
        End Try
    End Function

    '　機能：マージ処理後データをインポートＤＢへ書き込む
    '-------------------------------------------------------------------
    Private Function ImportDBMergeData(ByVal dsMerge As DataSet, ByVal tbName As String, ByVal compDB_Path As String) As Boolean
        Try
            Dim NewDataSet As New DataSet
            Dim cnMerge As New OleDb.OleDbConnection
            Dim strMergeConn As String

            '接続文字列の組み立て
            strMergeConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & compDB_Path

            '接続オブジェクトに接続情報をセット
            cnMerge.ConnectionString = strMergeConn

            Dim SelectSQL As String
            '更新用SQL文
            SelectSQL = "SELECT * FROM [" & tbName & "]"

            Dim adocmd As New OleDb.OleDbCommand(SelectSQL, cnMerge)

            Dim da As New OleDb.OleDbDataAdapter(adocmd)
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey


            ' Filling from the target after ClearMDBTable yields an empty table that carries the
            ' target's columns and key; the merged rows are then added to it.
            da.Fill(NewDataSet, tbName)

            '↓更新及びインサートに使うDataTableオブジェクトの定義
            Dim MergeDt As DataTable = NewDataSet.Tables(tbName)

            '新しく書き込むデータテーブルを作成する。
            Dim cnt As Integer
            For cnt = 0 To dsMerge.Tables(tbName).Rows.Count - 1

                Dim wkDataRow As DataRow = MergeDt.NewRow()
                ' ItemArray copies values by position, so the merged table and the target table
                ' must list their columns in the same order. Each row is added as new, and the
                ' builder-generated Update turns every one into an INSERT: 12 merged rows produce
                ' 12 inserts.
                wkDataRow.ItemArray = dsMerge.Tables(tbName).Rows(cnt).ItemArray

                'テーブルに新しい行を追加
                MergeDt.Rows.Add(wkDataRow)
            Next

            'レコードの更新処理
            Dim cb As New OleDb.OleDbCommandBuilder(da)

            'データテーブルの内容をデータソースに反映
            da.Update(MergeDt)

            'Adoオブジェクトの解放
            cnMerge.Close()
            cnMerge.Dispose()
            cnMerge = Nothing

            MergeDt.Dispose()
            MergeDt = Nothing
            NewDataSet.Dispose()
            NewDataSet = Nothing
        Catch ex As Exception
            Throw New Exception("マージ処理後データＤＢインポートエラー: ImportDBMergeData" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '　機能：テーブルの全データを削除
    '-------------------------------------------------------------------
    Private Function ClearMDBTable(ByVal DB_Path As String, ByVal tbName As String) As Boolean
        Try
            Dim MDB As Database
            ' DELETE * is Jet's form for removing every row; it runs through DAO rather than
            ' OleDb, and the table's structure stays.
            MDB = New DBEngineClass().OpenDatabase(DB_Path)

            '全てのレコードを削除
            Dim str As String
            str = "DELETE * FROM [" + tbName + "]"

            MDB.Execute(str)

            'オブジェクトのクローズ
            MDB.Close()

            Return True
        Catch ex As Exception
            Throw New Exception("全テーブルの情報をクリアエラー: ClearMDBTable" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '---------------------------------------------------------------
    '   機能      :   ディレクトリーコピーメイン処理
    '   返り値    :   成否結果
    '   機能説明  :   
    '   備考      :   テンプレートフォルダのコピー
    '---------------------------------------------------------------
    Private Sub CopyDirectory(ByVal sourceDirPath As String, ByVal destDirPath As String, Optional ByVal withOutiteranFlag As Boolean = False)
        Try
            Dim thisDirName As String = Path.GetFileName(sourceDirPath)
            ' A missing source is not an error: the call returns quietly, so callers can pass
            ' backup folders that may not exist.
            If Not Directory.Exists(sourceDirPath) Then
                Return
            End If
            If Not Directory.Exists(destDirPath) Then
                Directory.CreateDirectory(destDirPath)
            Else
                ' An existing target has its read-only flags cleared through the whole tree, so
                ' the overwrites below do not fail.
                RemoveReadonlyAttribute(destDirPath)
            End If

            'コピー先のディレクトリにファイルをコピー
            For Each fn As String In Directory.GetFiles(sourceDirPath)
                Dim fi As String = Path.GetFileName(fn)
                ' withOutiteranFlag filters only the files directly in sourceDirPath. The
                ' recursive call below uses the default False, so subfolders are copied whole.
                If withOutiteranFlag Then
                    If Not fi = Common.ITERAN_MDB AndAlso Not fi = c_OLD_SCHEDULE_SET Then
                        File.Copy(fn, Path.Combine(destDirPath, fi), True)
                        File.SetAttributes(Path.Combine(destDirPath, fi), FileAttributes.Normal)
                    End If
                Else
                    ' Every file is overwritten when present and set to Normal, which also clears
                    ' hidden or system flags copied from the source.
                    File.Copy(fn, Path.Combine(destDirPath, fi), True)
                    File.SetAttributes(Path.Combine(destDirPath, fi), FileAttributes.Normal)
                End If
            Next
            '再帰的にディレクトリのコピーを行う
            For Each dir As String In Directory.GetDirectories(sourceDirPath)
                Dim di As String = Path.GetFileName(dir)
                ' A subfolder named 8080 directly under a folder named CONF_DIR goes through
                ' FileCopyForObvino instead, which keeps existing target files or merges them.
                ' Every other subfolder is copied recursively with overwrite.
                If thisDirName = Common.CONF_DIR AndAlso di = "8080" Then
                    Dim combinedPath As String = Path.Combine(destDirPath, "8080")
                    FileCopyForObvino(dir, combinedPath)
                Else
                    WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, di) & "]" & "へコピー開始")
                    CopyDirectory(dir, Path.Combine(destDirPath, di))
                    WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, di) & "]" & "へコピー完了")
                End If
            Next
        Catch ex As Exception
            Throw New Exception("ファイルのコピーエラー : CopyDirectory" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the files directly in sourceDirPath, none of its subfolders. A file missing from
    ''' the target is copied. A file already there is merged when its name starts with RPT or CF and
    ''' ends in .XML, ignoring case, and otherwise left untouched: rpt01.xml in both folders is
    ''' merged, while a setting.ini in both keeps the target's version.
    ''' </summary>
    Private Sub FileCopyForObvino(ByVal sourceDirPath As String, ByVal destDirPath As String)
        Try
            If Not Directory.Exists(destDirPath) Then
                Directory.CreateDirectory(destDirPath)
            End If
            WriteLog("田原屋対応：[" & sourceDirPath & "]" & "から" & "[" & destDirPath & "]" & "へコピー開始")

            'コピー先のディレクトリにファイルをコピー
            For Each fn As String In Directory.GetFiles(sourceDirPath)
                Dim fnBody As String = Path.GetFileName(fn)
                Dim fnExt As String = Path.GetExtension(fn)
                If File.Exists(Path.Combine(destDirPath, fnBody)) Then
                    If (fnBody.ToUpper Like "RPT*" OrElse fnBody.ToUpper Like "CF*") AndAlso fnExt.ToUpper = ".XML" Then
                        FileMergeProcForObvino(fn, Path.Combine(destDirPath, fnBody))
                    End If
                Else
                    File.Copy(fn, Path.Combine(destDirPath, fnBody), True)
                    File.SetAttributes(Path.Combine(destDirPath, fnBody), FileAttributes.Normal)
                End If
            Next
            WriteLog("田原屋対応：[" & sourceDirPath & "]" & "から" & "[" & destDirPath & "]" & "へコピー完了")
        Catch ex As Exception
            Throw New Exception("田原屋対応－設定情報ファイルのコピーエラー : FileCopyForObvino" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Source rows are merged first and the target's second. The duplicate check keeps the first
    ''' copy of each row, so the result lists the source rows followed by target rows not already
    ''' present, and then rewrites the target file; source A, B and target B, C give A, B, C.
    ''' </summary>
    Private Function FileMergeProcForObvino(ByVal sourceFilePath As String, ByVal destFilePath As String) As Boolean
        Try
            Dim sourceDs As DataSet = New DataSet
            Dim destDs As DataSet = New DataSet
            Dim mergedDs As DataSet = New DataSet
            WriteLog("田原屋対応：[" & sourceFilePath & "]" & "＋" & "[" & destFilePath & "]" & "マージ処理開始")

            sourceDs.ReadXml(sourceFilePath)
            destDs.ReadXml(destFilePath)
            mergedDs.Merge(sourceDs, True, MissingSchemaAction.AddWithKey)
            mergedDs.Merge(destDs, True, MissingSchemaAction.AddWithKey)
            ' Tables read from XML have no key, so Merge appends every row: a row that both files
            ' hold is kept once.
            For Each table As DataTable In mergedDs.Tables
                Dim entries As New ArrayList
                For Each row As DataRow In table.Select()
                    ' A row's identity is the tab-joined text of all its values, so two rows that
                    ' differ in only one value are both kept.
                    Dim entry As String = String.Join(vbTab, row.ItemArray)
                    If entries.Contains(entry) Then row.Delete() Else entries.Add(entry)
                Next
            Next
            mergedDs.AcceptChanges()
            ' Only data is written, without a schema, in the same form that ReadXml took it in.
            mergedDs.WriteXml(destFilePath)
            sourceDs = Nothing
            destDs = Nothing
            mergedDs = Nothing

            WriteLog("田原屋対応：[" & sourceFilePath & "]" & "＋" & "[" & destFilePath & "]" & "マージ処理完了")

        Catch ex As Exception
            Throw New Exception("田原屋対応－設定情報ファイルマージ処理エラー : FileMergeProcForObvino" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    '---------------------------------------------------------------
    '   机能      :   ファイル検索メイン処理
    '   返り値    :   検索結果
    '   机能説明  :   
    '   备考    : 
    '---------------------------------------------------------------
    Public Function GetFilesMostDeep(ByVal stRootPath As String, ByVal stPattern As String) As String()
        ' Collects the matching files of stRootPath, then those of every subfolder recursively, so
        ' parent entries come before children. Any error returns Nothing: the recursive caller
        ' skips a failing subfolder, while a failing root gives Nothing to the outside caller.
        Try
            Dim rtn As New System.Collections.Specialized.StringCollection

            For Each fn As String In IO.Directory.GetFiles(stRootPath, stPattern)
                rtn.Add(fn)
            Next

            For Each fi As String In IO.Directory.GetDirectories(stRootPath)
                Dim arr() As String = GetFilesMostDeep(fi, stPattern)
                If arr IsNot Nothing Then
                    rtn.AddRange(arr)
                End If
            Next

            ' With no matches, rtn.Count - 1 is -1, which gives a zero-length array rather than
            ' Nothing.
            Dim arrRtn(rtn.Count - 1) As String
            rtn.CopyTo(arrRtn, 0)

            Return arrRtn
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only read-only items are changed, but they are set to Normal, so their hidden or archive
    ''' flags go as well. Files in each folder are handled before the recursion into its subfolders,
    ''' and a missing folder throws.
    ''' </summary>
    Public Sub RemoveReadonlyAttribute(ByVal dirPath As String)
        Try
            Dim dirInfo As New System.IO.DirectoryInfo(dirPath)
            If (dirInfo.Attributes And _
                System.IO.FileAttributes.ReadOnly) _
                = System.IO.FileAttributes.ReadOnly Then
                dirInfo.Attributes = System.IO.FileAttributes.Normal
            End If
            For Each fi As System.IO.FileInfo In dirInfo.GetFiles()
                If (fi.Attributes And System.IO.FileAttributes.ReadOnly) _
                    = System.IO.FileAttributes.ReadOnly Then
                    fi.Attributes = System.IO.FileAttributes.Normal
                End If
            Next
            For Each di As String In System.IO.Directory.GetDirectories(dirPath)
                RemoveReadonlyAttribute(di)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success and 9 on any failure. The older pattern folder is optional and skipped
    ''' when absent, while the newer one must exist. The newer pattern is applied second, so for
    ''' files in both, its copy remains in the install, and the older pattern's copy is saved to
    ''' verup_Backup_Dir before being replaced.
    ''' </summary>
    Public Function PatternFileVersionUp() As Integer
        Try
            'ディレクトリの作成
            CreateVerupBackupDir()
            If Directory.Exists(Path.Combine(Common.AppPath, Common.PAT_FILE_DIR_OLD)) Then
                WriteLog("パターンファイル最新化処理開始（5系最新パターンファイル）")
                If PatternFileVersionUp(Common.PAT_FILE_DIR_OLD, verupOld_Backup_Dir) = False Then
                    WriteLog("パターンファイル最新化処理失敗（5系最新パターンファイル）")
                    Return 9
                End If
                WriteLog("パターンファイル最新化処理終了（5系最新パターンファイル）")
            Else
                WriteLog("パターンファイル最新化処理：[verupOld]が存在しないため5系最新パターンファイル最新化処理は行わない")
            End If

            WriteLog("パターンファイル最新化処理開始（7系最新パターンファイル）")
            If PatternFileVersionUp(Common.PAT_FILE_DIR_NEW, verup_Backup_Dir) = False Then
                WriteLog("パターンファイル最新化処理失敗（7系最新パターンファイル）")
                Return 9
            End If
            WriteLog("パターンファイル最新化処理終了（7系最新パターンファイル）")
            Return 0
        Catch ex As Exception
            WriteLog("パターンファイル最新化メイン処理エラー: PatternFileVersionUp" + vbCrLf + "Exception：" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace, True)
            Return 9
        End Try
    End Function


    ''' <summary>
    ''' Applies one pattern folder under Common.AppPath to the installed folders of the same names.
    ''' conf, rpt and xsd are updated only where subfolders already exist in the install, the
    ''' database folder only gains missing files, and any other folder is copied in full. Files
    ''' about to be overwritten are first saved under backupDir.
    ''' </summary>
    Private Function PatternFileVersionUp(ByVal dirName As String, ByVal backupDir As String) As Boolean
        Try
            Dim appDir As String = Common.AppPath
            Dim patternDir As String = Path.Combine(appDir, dirName)
            '書き換え対象ディレクトリ
            Dim rewriteDirs As New ArrayList(patternFileDirs)
            Dim iTERANv7Dir As String = GetInstallDirFromReg()
            iTERANv7Dir = Left(iTERANv7Dir, Len(iTERANv7Dir) - 1)

            If Not Directory.Exists(patternDir) Then
                WriteLog("パターンファイル最新化エラー：[" & dirName & "]ディレクトリが存在しません")
                Return False
            End If
            For Each oldDirPath As String In Directory.GetDirectories(patternDir)
                Dim newDirName As String = Path.GetFileName(oldDirPath)
                Dim newDirPath As String = Path.Combine(iTERANv7Dir, newDirName)
                Dim backupDirPath As String = Path.Combine(backupDir, newDirName)

                ' For conf, rpt and xsd, dirExistFlag True still writes every file at their top
                ' level, but skips any pattern subfolder the install lacks.
                If rewriteDirs.Contains(newDirName) Then
                    CopyDirectoryForVersionUp(oldDirPath, newDirPath, backupDirPath, True)
                ElseIf newDirName = Common.MDB_DIR Then
                    CopyDirectoryForMDBFileVersionUp(oldDirPath, newDirPath, backupDirPath)
                Else
                    WriteLog("[" & oldDirPath & "]" & "から" & "[" & newDirPath & "]" & "へコピー開始")
                    CopyDirectoryForVersionUp(oldDirPath, newDirPath, backupDirPath, False)
                    WriteLog("[" & oldDirPath & "]" & "から" & "[" & newDirPath & "]" & "へコピー完了")
                End If
            Next
            Return True
        Catch ex As Exception
            Throw New Exception("パターンファイル最新化処理エラー : PatternFileVersionUp" + vbCrLf + ex.Message.ToString + vbCrLf + ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the source into the target with overwrite. Before replacing a target file, it copies
    ''' that file to the same relative place under backupDir, so the backup holds exactly the files
    ''' that were replaced.
    ''' </summary>
    Private Sub CopyDirectoryForVersionUp(ByVal sourceDirPath As String, ByVal destDirPath As String, ByVal backupDir As String, ByVal dirExistFlag As Boolean)
        Try
            If Not Directory.Exists(sourceDirPath) Then
                Return
            End If
            If Not Directory.Exists(destDirPath) Then
                Directory.CreateDirectory(destDirPath)
            Else
                RemoveReadonlyAttribute(destDirPath)
            End If
            If Not Directory.Exists(backupDir) Then
                Directory.CreateDirectory(backupDir)
            Else
                RemoveReadonlyAttribute(backupDir)
            End If

            'コピー先のディレクトリにファイルをコピー
            For Each fn As String In Directory.GetFiles(sourceDirPath)
                Dim FilenameBody As String = Path.GetFileName(fn)
                'バックアップ処理
                If File.Exists(Path.Combine(destDirPath, FilenameBody)) Then
                    WriteLog("【バックアップ】[" & Path.Combine(destDirPath, FilenameBody) & "]" & "から" & "[" & Path.Combine(backupDir, FilenameBody) & "]" & "へコピー開始")
                    File.Copy(Path.Combine(destDirPath, FilenameBody), Path.Combine(backupDir, FilenameBody), True)
                    File.SetAttributes(Path.Combine(backupDir, FilenameBody), FileAttributes.Normal)
                    WriteLog("【バックアップ】[" & Path.Combine(destDirPath, FilenameBody) & "]" & "から" & "[" & Path.Combine(backupDir, FilenameBody) & "]" & "へコピー完了")
                End If
                WriteLog("[" & fn & "]" & "から" & "[" & Path.Combine(destDirPath, FilenameBody) & "]" & "へコピー開始")
                File.Copy(fn, Path.Combine(destDirPath, FilenameBody), True)
                File.SetAttributes(Path.Combine(destDirPath, FilenameBody), FileAttributes.Normal)
                WriteLog("[" & fn & "]" & "から" & "[" & Path.Combine(destDirPath, FilenameBody) & "]" & "へコピー完了")
            Next

            '再帰的にディレクトリのコピーを行う
            For Each dir As String In Directory.GetDirectories(sourceDirPath)
                Dim nextDirName As String = Path.GetFileName(dir)
                Dim backupDirPath As String = Path.Combine(backupDir, nextDirName)
                ' dirExistFlag is honoured only at the first level. The recursive calls pass
                ' False, so inside an existing subfolder everything is copied, deeper folders
                ' included.
                If dirExistFlag Then
                    If Directory.Exists(Path.Combine(destDirPath, nextDirName)) Then
                        WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, nextDirName) & "]" & "へコピー開始")
                        CopyDirectoryForVersionUp(dir, Path.Combine(destDirPath, nextDirName), backupDirPath, False)
                        WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, nextDirName) & "]" & "へコピー完了")
                    End If
                Else
                    WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, nextDirName) & "]" & "へコピー開始")
                    CopyDirectoryForVersionUp(dir, Path.Combine(destDirPath, nextDirName), backupDirPath, dirExistFlag)
                    WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, nextDirName) & "]" & "へコピー完了")
                End If
            Next
            ' backupDir was created up front; when nothing was saved into it and it has no
            ' subfolders left, it is removed again. Children are handled first, so their empty
            ' folders are already gone when the parent checks.
            If Directory.GetFiles(backupDir).Length = 0 AndAlso Directory.GetDirectories(backupDir).Length = 0 Then
                Directory.Delete(backupDir)
            End If
        Catch ex As Exception
            Throw New Exception("パターンファイル最新化ファイルコピーエラー : CopyDirectoryForVersionUp" + vbCrLf + ex.Message.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Top-level database files are copied only when the install lacks them, so existing databases
    ''' are never overwritten and need no backup. Subfolders go through CopyDirectoryForVersionUp
    ''' with overwrite and backup.
    ''' </summary>
    Private Sub CopyDirectoryForMDBFileVersionUp(ByVal sourceDirPath As String, ByVal destDirPath As String, ByVal backupDir As String)
        Try
            If Not Directory.Exists(sourceDirPath) Then
                Return
            End If
            If Not Directory.Exists(destDirPath) Then
                Directory.CreateDirectory(destDirPath)
            End If

            'コピー先のディレクトリにファイルをコピー
            For Each fn As String In Directory.GetFiles(sourceDirPath)
                Dim FilenameBody As String = Path.GetFileName(fn)

                'コピー先に存在しないファイルのみコピー
                If Not File.Exists(Path.Combine(destDirPath, FilenameBody)) Then
                    WriteLog("[" & fn & "]" & "から" & "[" & Path.Combine(destDirPath, FilenameBody) & "]" & "へコピー開始")
                    ' With overwrite False, File.Copy throws rather than overwrite if the file
                    ' appeared between the check and the copy.
                    File.Copy(fn, Path.Combine(destDirPath, FilenameBody), False)
                    File.SetAttributes(Path.Combine(destDirPath, FilenameBody), FileAttributes.Normal)
                    WriteLog("[" & fn & "]" & "から" & "[" & Path.Combine(destDirPath, FilenameBody) & "]" & "へコピー完了")
                End If
            Next

            '再帰的にディレクトリのコピーを行う
            For Each dir As String In Directory.GetDirectories(sourceDirPath)
                Dim nextDirName As String = Path.GetFileName(dir)
                WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, nextDirName) & "]" & "へコピー開始")
                CopyDirectoryForVersionUp(dir, Path.Combine(destDirPath, nextDirName), Path.Combine(backupDir, nextDirName), False)
                WriteLog("[" & dir & "]" & "から" & "[" & Path.Combine(destDirPath, nextDirName) & "]" & "へコピー完了")
            Next
        Catch ex As Exception
            Throw New Exception("ＭＤＢファイル最新化エラー : CopyDirectoryForMDBFileVersionUp" + vbCrLf + ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Creates verup_ plus a timestamp to the second under the work root, with one subfolder per
    ''' pattern folder name. The older pattern's backup folder is created only when that pattern
    ''' folder exists, matching the pass PatternFileVersionUp otherwise skips; both field values are
    ''' set either way.
    ''' </summary>
    Private Sub CreateVerupBackupDir()
        Try
            Dim backupRootDir As String = Path.Combine(Path.Combine(Mid(Path.GetTempPath, 1, 3), Common.UGBK_DIR), "verup_" + Format(Now(), "yyyyMMddHHmmss"))
            Dim oldBackupDir As String = Path.Combine(backupRootDir, Common.PAT_FILE_DIR_OLD)
            Dim newBackupDir As String = Path.Combine(backupRootDir, Common.PAT_FILE_DIR_NEW)

            If Not Directory.Exists(backupRootDir) Then
                Directory.CreateDirectory(backupRootDir)
                WriteLog("バージョンアップ用バックアップフォルダ作成：" & backupRootDir)
            End If
            If Directory.Exists(Path.Combine(Common.AppPath, Common.PAT_FILE_DIR_OLD)) AndAlso (Not Directory.Exists(oldBackupDir)) Then
                Directory.CreateDirectory(oldBackupDir)
                WriteLog("５系最新バージョンアップ用バックアップフォルダ作成：" & oldBackupDir)
            End If
            If Not Directory.Exists(newBackupDir) Then
                Directory.CreateDirectory(newBackupDir)
                WriteLog("７系最新バージョンアップ用バックアップフォルダ作成：" & newBackupDir)
            End If
            verupOld_Backup_Dir = oldBackupDir
            verup_Backup_Dir = newBackupDir

        Catch ex As Exception
            Throw New Exception("バージョンアップバックアップフォルダ作成エラー : CreateVerupBackupDir" + vbCrLf + ex.Message.ToString)
        End Try
    End Sub

End Class
