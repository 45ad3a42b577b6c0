' Checks a Windows machine before an upgrade and records what it finds. Registry lookups under the
' Uninstall, .NET Framework and DataAccess keys answer whether programs and prerequisites are
' present, and installOSCheck maps the OS version to OSID. iTERANSituation drives the main path:
' GetiTERANInstallCount counts matching Uninstall entries, each install folder comes from the
' registry, the Program Files folder or a dialog, and GetVersion reads each folder's version from
' its config XML. The results go into shared values not declared in this class (iTERANCount,
' InstallDir, strVersion, valVersion), which DiskFreeSpaceSize and ReRunConfirm later read.
' Failures are reported as return codes, as text in ErrMsg, or as rethrown exceptions carrying the
' message and stack trace.
Option Strict On
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Data
Imports System.Management
Imports iteranInstallHelperVB.Common

Public Class ClsConfirm

    ''' <summary>
    ''' Failure text for the caller to show. DiskFreeSpaceSize and installOSCheck overwrite it only
    ''' when they fail. ReRunConfirm clears it first and then appends one line for each failed
    ''' check.
    ''' </summary>
    Public ErrMsg As String

    ''' <summary>
    ''' Walks every subkey of the HKLM Uninstall key and reads its DisplayName. The Like pattern
    ''' "*name*" makes this a substring test, so appName "Foo" matches "Foo Tools 2". Characters
    ''' such as ?, # or [ in appName act as pattern symbols. Any exception returns False, including
    ''' the one raised when OpenSubKey returns Nothing for a missing key.
    ''' </summary>
    Public Function InstallApp(ByVal appName As String) As Boolean
        Try
            Dim Path As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"

            For Each keyName As String In Registry.LocalMachine.OpenSubKey(Path, False).GetSubKeyNames()
                Dim dispName As String = CType(Registry.LocalMachine.OpenSubKey(Path & System.IO.Path.DirectorySeparatorChar & keyName, False).GetValue("DisplayName"), String)
                ' Entries without a DisplayName value, such as bare update keys, are skipped.
                If Not dispName Is Nothing Then
                    If dispName Like "*" & appName & "*" Then
                        Return True
                    End If
                End If
            Next keyName

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same scan as InstallApp, but with exact, case-sensitive string equality. ReRunConfirm calls
    ''' it with iteran or iteranAE, so a DisplayName with extra text does not count.
    ''' </summary>
    Public Function InstalliTERAN(ByVal appName As String) As Boolean
        Try
            Dim Path As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"

            For Each keyName As String In Registry.LocalMachine.OpenSubKey(Path, False).GetSubKeyNames()
                Dim dispName As String = CType(Registry.LocalMachine.OpenSubKey(Path & System.IO.Path.DirectorySeparatorChar & keyName, False).GetValue("DisplayName"), String)
                If Not dispName Is Nothing Then
                    If dispName = appName Then
                        Return True
                    End If
                End If
            Next keyName

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the NDP subkey from the version and returns True only when Install is nonzero and SP
    ''' is at least appSP. For example, appSP 1 with SP 2 gives True, and appSP 2 with SP 1 gives
    ''' False. A version other than the four listed leaves the path at the NDP root. Unlike the
    ''' other checks here, errors are rethrown inside a new exception.
    ''' </summary>
    Public Function DotNetFWInstall(ByVal version As Double, ByVal appSP As Integer, ByVal langPackFlag As Boolean) As Boolean
        Try
            ' レジストリKey、キー値名
            Dim Path As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP"
            Dim InstValueName As String = "Install"
            Dim SPValueName As String = "SP"

            Select Case version
                Case 1.1
                    Path = Path & "\v1.1.4322"
                Case 2.0
                    Path = Path & "\v2.0.50727"
                Case 3.0
                    Path = Path & "\v3.0"
                Case 3.5
                    Path = Path & "\v3.5"
            End Select

            ' The language flag moves the check to the 1041 subkey under the version key, so that
            ' key's own Install and SP values decide the result.
            If langPackFlag = True Then
                Path = Path & "\1041"
            End If

            ' 読み込み専用モードでレジストリキー（パス）を開く
            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(Path, False)
            If regKey Is Nothing Then
                Return False
            End If

            Dim InstVal As Integer
            Dim SPVal As Integer
            ' Install、SPレジストリ値取得
            InstVal = CType(regKey.GetValue(InstValueName), Integer)
            SPVal = CType(regKey.GetValue(SPValueName), Integer)
            regKey.Close()

            'Install値が0ならインストールされていない
            If InstVal = 0 Then
                Return False
            End If

            ' This is SPVal >= appSP, so an equal service pack is accepted.
            If Not appSP > SPVal Then
                Return True
            End If

            Return False

        Catch ex As Exception
            Throw New Exception(".NET Frameworkインストール確認エラー: DotNetFWInstall" & vbCrLf & ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Reads FullInstallVer under the DataAccess key. A missing key, a missing value or any
    ''' exception gives False.
    ''' </summary>
    Public Function MDACInstall() As Boolean
        Try
            ' MDACバージョン読み込み
            Dim path As String = "SOFTWARE\Microsoft\DataAccess"
            Dim valueName As String = "FullInstallVer"
            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(path, False)

            If regKey Is Nothing Then
                Return False
            End If

            ' FullInstallVerの値を読み込む
            Dim ver As String = DirectCast(regKey.GetValue(valueName, String.Empty), String)
            ' FullInstallVerが存在しない場合
            If ver = String.Empty Then
                Return False
            End If

            'バージョン確認
            If ver >= "2.60.6526.3" Then
                Return True
            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Counts Uninstall entries whose DisplayName exactly equals iteran or iteranAE. Each match's
    ''' UninstallString is stored in unInstallString in the order the registry lists the keys, at
    ''' the index equal to the count so far. Any exception, including one from writing into
    ''' unInstallString, returns 0 even if some slots were already written.
    ''' </summary>
    Public Function GetiTERANInstallCount() As Integer

        Try

            Dim Path As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"

            Dim targetKey As RegistryKey = Registry.LocalMachine.OpenSubKey(Path, False)
            Dim itCount As Integer = 0
            For Each keyName As String In targetKey.GetSubKeyNames()
                Dim targetSubKey As RegistryKey = Registry.LocalMachine.OpenSubKey(Path & System.IO.Path.DirectorySeparatorChar & keyName, False)
                Dim dispName As String = CType(targetSubKey.GetValue("DisplayName"), String)
                If Not dispName Is Nothing Then
                    If dispName = iteran OrElse dispName = iteranAE Then
                        unInstallString(itCount) = CType(targetSubKey.GetValue("UninstallString"), String)
                        itCount = itCount + 1
                    End If
                End If
                targetSubKey.Close()
            Next keyName
            targetKey.Close()

            Return itCount

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns 1 when no entry is found and 9 to abort: two entries with no registry folder, a
    ''' cancelled dialog, an unreadable version, or an installed copy newer than the bundled one. It
    ''' returns 8 when a single install has major 7 or above, and 0 to go on with the full upgrade.
    ''' It fills iTERANCount, InstallDir, strVersion and valVersion for later steps.
    ''' </summary>
    Public Function iTERANSituation(ByVal ugWork As ClsUpGrade) As Integer

        Try

            ' iTERANCount sets how many InstallDir, strVersion and valVersion slots the loops
            ' below and in DiskFreeSpaceSize and ReRunConfirm use.
            iTERANCount = GetiTERANInstallCount()

            ugWork.WriteLog("iTERANインストール数：" & iTERANCount, False)

            If iTERANCount = 0 Then
                Return 1
            End If

            ' The registry folder always takes slot 0. The TrimEnd further down allows for this
            ' value ending in a separator.
            InstallDir(0) = ugWork.GetInstallDirFromReg()
            If InstallDir(0) <> String.Empty Then
                ugWork.WriteLog("レジストリからインストールディレクトリ取得：" & InstallDir(0), False)
            End If

            ' With two entries and no registry folder, the single Program Files candidate cannot
            ' fill both slots, so the method aborts.
            If InstallDir(0) = String.Empty AndAlso iTERANCount = 2 Then
                ugWork.WriteLog("レジストリから情報取得できず", False)
                ugWork.WriteLog("エラー：3系以前のiTERANが2つインストールされている可能性があります", False)
                MsgBox("5系以上のiTERANバージョン情報を認識できませんでした" & vbCrLf & "アップグレードを中止します", MsgBoxStyle.Exclamation, "インストールフォルダ選択")
                Return 9
            End If

            ' The Program Files folder fills slot 0 when the registry gave nothing. Otherwise it
            ' fills slot 1 as the second install, unless it is the folder the registry gave. The
            ' dialog is shown when that folder fails SelectDirCheck or is the registry's.
            If InstallDir(0) = String.Empty OrElse iTERANCount = 2 Then

                Dim programFilesPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), iteran)
                ' The comparison ignores case and trailing separators. A registry value of
                ' "C:\Program Files\X\" therefore equals the candidate "C:\Program Files\X". When
                ' slot 0 is empty it trims to "" and never matches.
                If Directory.Exists(programFilesPath) AndAlso SelectDirCheck(programFilesPath) AndAlso _
                   Not programFilesPath.Equals(InstallDir(0).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                    If InstallDir(0) = String.Empty Then
                        InstallDir(0) = programFilesPath
                    Else
                        InstallDir(1) = programFilesPath
                    End If
                    ugWork.WriteLog("インストールディレクトリ取得：" & programFilesPath, False)
                Else

                    ' After OK this method assigns nothing itself. The log lines and the version
                    ' loop read InstallDir as the dialog leaves it.
                    Dim frmInstall As New frmInstallDir(ugWork)

                    ugWork.WriteLog("インストールフォルダ選択ダイアログ表示", False)

                    If frmInstall.ShowDialog() = DialogResult.OK Then
                        frmInstall.Dispose()
                        frmInstall = Nothing

                        ugWork.WriteLog("インストールフォルダ選択ダイアログ終了", False)
                        If iTERANCount = 2 Then
                            ugWork.WriteLog("ユーザ任意処理インストールディレクトリ取得：" & InstallDir(1), False)
                        Else
                            ugWork.WriteLog("ユーザ任意処理インストールディレクトリ取得：" & InstallDir(0), False)
                        End If
                    Else
                        ugWork.WriteLog("インストールフォルダ選択ダイアログの[中止]ボタン押下：ユーザ任意処理", False)
                        Return 9
                    End If
                End If
            End If

            '-----インストールバージョン取得-----
            For i As Integer = 0 To iTERANCount - 1
                ' Every counted install must give a version. One empty result aborts with 9 before
                ' any later slot is read.
                strVersion(i) = GetVersion(InstallDir(i))
                ugWork.WriteLog("バージョン取得：" & strVersion(i), False)
                If strVersion(i) = String.Empty Then
                    MsgBox("バージョン情報を認識できませんでした" & vbCrLf & "アップグレードを中止します", MsgBoxStyle.Exclamation, "インストールフォルダ選択")
                    ugWork.WriteLog("iTERAN.xmlからバージョン情報を取得できませんでした", False)
                    ugWork.WriteLog("取得できないiTERANインストールディレクトリ：" & InstallDir(i), False)
                    Return 9
                End If
                ' Only the first character becomes the major number. "7.2.1" gives 7, "10.0" gives
                ' 1, and "Not", which GetVersion returns for "1.0.0", is not numeric and gives 0.
                Dim strversionchar As String = Strings.Left(strVersion(i), 1)
                If IsNumeric(strversionchar) Then
                    valVersion(i) = Integer.Parse(strversionchar)
                Else
                    valVersion(i) = 0
                End If
            Next

            ' Only slot 0's major number decides. The bundled copy's version is read from the
            ' PAT_FILE_DIR_NEW folder under AppPath with the same XML lookup.
            If valVersion(0) >= 7 Then
                Dim verupPath As String = System.IO.Path.Combine(AppPath, PAT_FILE_DIR_NEW)
                Dim iTERANVerup As String = GetVersion(InstallDir(0))
                Dim verupVerup As String = GetVersion(verupPath)
                ' Versions made of numbers are compared part by part, so "7.10" is newer than
                ' "7.9". Any other text is compared as text. Equal versions do not abort.
                Dim installedVersion As Version = Nothing
                Dim bundledVersion As Version = Nothing
                ' Version.TryParse needs two to four numeric parts, so a one-part string such as
                ' "7" falls to the text branch. If the bundled XML is missing, its version is
                ' empty, and any non-empty installed version compares greater as text.
                If If(Version.TryParse(iTERANVerup, installedVersion) AndAlso Version.TryParse(verupVerup, bundledVersion), installedVersion > bundledVersion, iTERANVerup > verupVerup) Then
                    MsgBox("既に最新のiTERANがインストールされています" & vbCrLf & "アップグレードを中止します", MsgBoxStyle.Exclamation, "インストールバージョン確認")
                    ugWork.WriteLog("最新のiTERANインストール済み：バージョン[" & iTERANVerup & "]", False)
                    Return 9
                Else
                    ' A single install at major 7 or above returns 8. With two installs the full
                    ' path continues with 0.
                    If iTERANCount = 1 Then
                        ugWork.WriteLog("7系iTERANインストール済み：バージョン[" & iTERANVerup & "]", False)
                        ugWork.WriteLog("パターンファイル最新化処理のみ行う設定", False)
                        Return 8
                    Else
                        Return 0
                    End If
                End If
            Else
                Return 0
            End If

        Catch ex As Exception
            Throw New Exception("iTERAN状況確認エラー: iTERANSituation" & vbCrLf & ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Accepts a folder only when both the MDB_DIR and CONF_DIR subfolders exist and each holds its
    ''' expected file. iTERANSituation uses it to judge the Program Files candidate. Any exception
    ''' counts as rejection.
    ''' </summary>
    Private Function SelectDirCheck(ByVal dirPath As String) As Boolean
        Try

            Dim mdbPath As String = System.IO.Path.Combine(dirPath, MDB_DIR)
            Dim confPath As String = System.IO.Path.Combine(dirPath, CONF_DIR)
            Dim iteranmdb As String = System.IO.Path.Combine(mdbPath, ITERAN_MDB)
            Dim iteranxml As String = System.IO.Path.Combine(confPath, ITERAN_XML)

            If Not System.IO.Directory.Exists(mdbPath) Then
                Return False
            End If

            If Not System.IO.Directory.Exists(confPath) Then
                Return False
            End If

            If Not System.IO.File.Exists(iteranmdb) Then
                Return False
            End If

            If Not System.IO.File.Exists(iteranxml) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads CONF_DIR\ITERAN_XML under the root into a DataSet and takes the Value column of the
    ''' first iTeranConf row whose Kubun equals KEY_VERSION. A missing file, table or row, or a
    ''' parse error, gives an empty string, which callers treat as unreadable.
    ''' </summary>
    Public Function GetVersion(ByVal strRootPath As String) As String

        Try

            Dim confPath As String = System.IO.Path.Combine(System.IO.Path.Combine(strRootPath, CONF_DIR), ITERAN_XML)

            Dim strTable As String = "iTeranConf"

            Dim verStr As String = String.Empty

            If Not File.Exists(confPath) Then
                Return String.Empty
            End If

            Dim DS As New DataSet

            DS.ReadXml(confPath)

            Dim drArray() As DataRow = DS.Tables(strTable).Select("Kubun='" & KEY_VERSION & "'")

            If drArray.Length = 0 Then
                Return String.Empty
            End If

            verStr = drArray(0)("Value").ToString

            ' Only the exact text "1.0.0" is replaced. The caller's first-character parse then
            ' turns "Not" into major 0.
            If verStr = "1.0.0" Then
                verStr = "Not"
            End If

            DS.Dispose()

            Return verStr

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Needed space is the sum, over each counted install folder, of its size plus 500 MB, plus
    ''' v7_Install_Size. This is compared with the free space on the drive that holds the temp
    ''' folder. It needs InstallDir and iTERANCount already filled by iTERANSituation. On shortfall
    ''' it sets ErrMsg and returns False.
    ''' </summary>
    Public Function DiskFreeSpaceSize(ByVal ugWork As ClsUpGrade) As Boolean

        Try

            Dim needDiskSpace As Double = 0
            Dim DiskSpaceUnit As String = "MB"
            Dim workDrive As String = Path.GetTempPath

            ' The first two characters give a drive ID in the form WMI expects:
            ' "C:\Users\x\AppData\Local\Temp\" becomes "C:".
            workDrive = Mid(workDrive, 1, 2)

            For i As Integer = 0 To iTERANCount - 1
                needDiskSpace = needDiskSpace + GetDirSize(InstallDir(i))
                needDiskSpace = needDiskSpace + 500
            Next

            ' Each install adds its size plus 500 MB, and 150 MB is added once. For example,
            ' installs of 320.5 MB and 80 MB need 320.5+500+80+500+150 = 1550.5 MB.
            needDiskSpace = needDiskSpace + v7_Install_Size

            Dim freeDiskSpaceSize As Double = GetMainDiskFreeSpaceSize(workDrive)
            ugWork.WriteLog("必要な空き容量：" & needDiskSpace & " " & DiskSpaceUnit, False)
            ugWork.WriteLog("ディスクの空き容量[" & workDrive & "]：" & freeDiskSpaceSize & " " & DiskSpaceUnit, False)

            If needDiskSpace > freeDiskSpaceSize Then
                ' The shortfall message shows the need rounded up to the hundred. For example,
                ' 1550.5 rounds to 1600 and is then shown as 1.6 GB. Units are decimal, matching
                ' the /1000/1000 used for the free space.
                needDiskSpace = ToRoundUp(needDiskSpace, -2)

                If needDiskSpace > 1000 Then
                    DiskSpaceUnit = "GB"
                    needDiskSpace = needDiskSpace / 1000
                End If

                ErrMsg = "ディスクの整理をして十分な空き容量を確保してからアップグレードを実行してください" & vbCrLf _
                   & "作業ディスク:     " & workDrive & vbCrLf _
                   & "必要な空き容量：[" & needDiskSpace & " " & DiskSpaceUnit & "]"
                Return False
            End If

            Return True

        Catch ex As Exception

            ugWork.WriteLog("ディスク空き容量チェックエラー" & vbCrLf & _
                    "Exception：" & vbCrLf & ex.Message.ToString & vbCrLf & _
                    ex.StackTrace.ToString, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Queries WMI Win32_LogicalDisk for the given DeviceID and turns FreeSpace bytes into decimal
    ''' MB rounded to two places. For example, 52,345,678,901 bytes gives 52345.68. Errors are
    ''' rethrown, and DiskFreeSpaceSize catches them.
    ''' </summary>
    Private Function GetMainDiskFreeSpaceSize(ByVal strDrive As String) As Double

        Try
            Dim disk As ManagementObject = New ManagementObject("Win32_LogicalDisk.DeviceID=""" & strDrive & """")

            disk.Get()

            Return Math.Round(CDbl(disk.Properties("FreeSpace").Value) / 1000 / 1000, 2)

        Catch ex As Exception
            Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Converts the recursive byte total to decimal MB rounded to two places, so 320,500,000 bytes
    ''' gives 320.5. A bad path gives 0.
    ''' </summary>
    Private Function GetDirSize(ByVal dirPath As String) As Double
        Try

            Dim di As New System.IO.DirectoryInfo(dirPath)
            Dim size As Long = GetDirectorySize(di)

            Dim sizeMB As Double = Math.Round(size / 1000 / 1000, 2)
            Return sizeMB

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Adds up file lengths in this folder and, recursively, in every subfolder. An exception
    ''' anywhere inside one folder, such as access denied, makes that folder's whole subtree count
    ''' as 0, while its sibling folders are still counted.
    ''' </summary>
    Private Function GetDirectorySize(ByVal dirInfo As System.IO.DirectoryInfo) As Long
        Try

            Dim fileSize As Long = 0
            Dim fi As System.IO.FileInfo
            For Each fi In dirInfo.GetFiles()
                fileSize += fi.Length
            Next fi
            Dim di As System.IO.DirectoryInfo
            For Each di In dirInfo.GetDirectories()
                fileSize += GetDirectorySize(di)
            Next di
            Return fileSize

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Rounds away from zero at 10^-iDigits: ceiling for positive values, floor for zero or
    ''' negative ones. iDigits -2 rounds to hundreds, so 1234.5 gives 1300 and -1234.5 gives -1300.
    ''' Any exception returns the input unchanged.
    ''' </summary>
    Private Shared Function ToRoundUp(ByVal dValue As Double, ByVal iDigits As Integer) As Double

        Try

            Dim dCoef As Double = System.Math.Pow(10, iDigits)

            If dValue > 0 Then
                Return System.Math.Ceiling(dValue * dCoef) / dCoef
            Else
                Return System.Math.Floor(dValue * dCoef) / dCoef
            End If
        Catch ex As Exception
            Return dValue
        End Try
    End Function

    ''' <summary>
    ''' Takes the install folder from the registry through a new ClsUpGrade and drops its final
    ''' character, which expects a trailing separator. An empty value makes Left get length -1,
    ''' which throws, and the exception is rethrown wrapped. It returns True at the first subfolder
    ''' of the config folder whose CFTRN_XML file passes GetCommunicateSetting.
    ''' </summary>
    Public Function CommunicateSetting() As Boolean

        Try

            Dim ugWork As New ClsUpGrade
            Dim selectDir As String = ugWork.GetInstallDirFromReg()

            Dim confPath As String = System.IO.Path.Combine(Left(selectDir, Len(selectDir) - 1), CONF_DIR)

            Dim carName As String = String.Empty
            For Each carName In System.IO.Directory.GetDirectories(confPath)
                ' GetDirectories already returns full paths, and Path.Combine returns the second
                ' argument when it is rooted, so trnpath equals carName.
                Dim trnpath As String = System.IO.Path.Combine(confPath, carName)

                Dim xmlFile As String = String.Empty
                For Each xmlFile In System.IO.Directory.GetFiles(trnpath)
                    ' The file name must match CFTRN_XML exactly, including case.
                    If System.IO.Path.GetFileName(xmlFile) = CFTRN_XML Then
                        If GetCommunicateSetting(xmlFile) Then
                            Return True
                        End If
                    End If
                Next
            Next

            Return False

        Catch ex As Exception
            Throw New Exception("通信設定確認エラー: CommunicateSetting" & vbCrLf _
                 & ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try

    End Function

    ''' <summary>
    ''' True when the CFTRNConf table has at least one row whose CFTRN_KEY column equals the literal
    ''' '3'. A missing file, a missing table or any read error gives False.
    ''' </summary>
    Private Function GetCommunicateSetting(ByVal xmlPath As String) As Boolean

        Try
            Dim strTable As String = "CFTRNConf"

            'cftrn.xmlが存在しない場合
            If Not File.Exists(xmlPath) Then
                Return False
            End If

            Dim DS As New DataSet

            DS.ReadXml(xmlPath)

            Dim drArray() As DataRow = DS.Tables(strTable).Select(CFTRN_KEY & "='3'")

            'レコードがない場合
            If drArray.Length = 0 Then
                Return False
            End If

            DS.Dispose()

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Maps Win32NT major.minor to OSID: 5.0 gives 1, 5.1 gives 2, 6.0 gives 3, 6.1 gives 4, 6.2
    ''' gives 5, 6.3 gives 6 and 10.0 gives 10, each returning 0. Version 6.0 also needs service
    ''' pack 1 or later, or it returns 1 with ErrMsg set. Any other platform or version, or an
    ''' exception, sets OSID to 0 and returns 9.
    ''' </summary>
    Public Function installOSCheck() As Integer

        Try

            'インストールOSバージョンチェック
            Dim OS As OperatingSystem
            OS = System.Environment.OSVersion

            ' "Service Pack 2" becomes "2" and parses to 2. An empty or unparsable string gives 0.
            Dim checkStr As String = Replace(OS.ServicePack, "Service Pack ", "")
            Dim servicePack As Decimal = GetDecimalItem(checkStr)

            If OS.Platform = PlatformID.Win32NT Then
                If OS.Version.Major = 5 Then
                    Select Case OS.Version.Minor
                        Case 0
                            OSID = 1
                            Return 0
                        Case 1
                            OSID = 2
                            Return 0
                    End Select

                ElseIf OS.Version.Major = 6 Then

                    Select Case OS.Version.Minor
                        Case 0
                            OSID = 3
                            If servicePack >= 1 Then
                                Return 0
                            Else
                                ErrMsg = "[Windows Vista Service Pack 1] が適用されていません"
                                Return 1
                            End If
                        Case 1
                            OSID = 4
                            Return 0
                        Case 2
                            OSID = 5
                            Return 0
                        Case 3
                            OSID = 6
                            Return 0
                    End Select
                ElseIf OS.Version.Major = 10 Then

                    Select Case OS.Version.Minor
                        Case 0
                            OSID = 10
                            Return 0
                    End Select
                End If
            End If

            OSID = 0
            Return 9

        Catch ex As Exception
            OSID = 0
            Return 9
        End Try

    End Function

    ''' <summary>
    ''' Status 14 and above passes at once. Otherwise it checks that each counted install's backup
    ''' folder exists, then checks what the saved statusID implies about which entries should be
    ''' registered and which folders should still exist. It returns True only when no check added a
    ''' line to ErrMsg. It reads valVersion, InstallDir and iTERANCount as iTERANSituation left
    ''' them.
    ''' </summary>
    Public Function ReRunConfirm(ByVal ugWork As ClsUpGrade) As Boolean

        Try
            ErrMsg = String.Empty
            If statusID >= 14 Then
                Return True
            End If

            If Not iTERANCount = 0 Then
                If Not Directory.Exists(workDirVersion(0)) Then
                    ErrMsg += valVersion(0) & "系のiTERANバックアップが存在しません" & vbCrLf
                End If

                If iTERANCount = 2 AndAlso Not Directory.Exists(workDirVersion(1)) Then
                    ErrMsg += valVersion(1) & "系のiTERANバックアップが存在しません" & vbCrLf
                End If
            End If

            ' Statuses 10 to 13 need the iteranAE entry registered and GetInstallVersionFromReg to
            ' report 7.
            If statusID > 9 Then
                '中断したステータスが7系アップグレードの場合
                If InstalliTERAN(iteranAE) = False Then
                    ErrMsg += "iTERAN／AEがインストールされていません" & vbCrLf
                Else
                    If Not ugWork.GetInstallVersionFromReg = 7 Then
                        ErrMsg += "7系iTERAN／AEがインストールされていません" & vbCrLf
                    End If
                End If
            Else
                ' Statuses 0 or below add no status lines. Status 1 needs iteranAE registered.
                ' Statuses 2 and 3 need it absent with slot 0's folder still present. Statuses 4
                ' and 5 need the two-install case to have iteran registered and iteranAE absent.
                ' In the single-install case they check iteranAE absent when major is 5 or above,
                ' and iteran registered when it is below 5.
                Select Case statusID
                    Case 1
                        If InstalliTERAN(iteranAE) = False Then
                            ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされていません" & vbCrLf
                        End If
                    Case 2, 3
                        '2系統以上アップグレードはiTERAN／AEまで進んでいる場合
                        If InstalliTERAN(iteranAE) = True Then
                            ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされています" & vbCrLf
                        Else
                            If Not Directory.Exists(InstallDir(0)) Then
                                ErrMsg += valVersion(0) & "系iTERAN／AEフォルダが存在しません" & vbCrLf
                            End If
                        End If
                    Case 4, 5
                        '5cat系統数が2系統である場合、iTERAN／AE、iTERANの状況を確認
                        If iTERANCount = 2 Then
                            If InstalliTERAN(iteran) = False Then
                                ErrMsg += valVersion(1) & "系iTERANがインストールされていません" & vbCrLf
                            End If
                            If InstalliTERAN(iteranAE) = True Then
                                ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされています" & vbCrLf
                            End If
                        ElseIf iTERANCount = 1 Then
                            '5cat系統数が1系統である場合、iTERAN／AE、iTERANの状況を確認
                            If valVersion(0) >= 5 Then
                                If InstalliTERAN(iteranAE) = True Then
                                    ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされています" & vbCrLf
                                End If
                            Else
                                If InstalliTERAN(iteran) = False Then
                                    ErrMsg += valVersion(0) & "系iTERANがインストールされていません" & vbCrLf
                                End If
                            End If
                        End If
                    ' Statuses 6 and 7 need both entries unregistered, slot 0's folder gone and
                    ' slot 1's folder still present. Statuses 8 and 9, below, need both folders
                    ' gone. The single-install branches apply the same expectations to slot 0,
                    ' using iteranAE when major is 5 or above and iteran otherwise.
                    Case 6, 7
                        '2系統以上アップグレードの場合
                        If iTERANCount = 2 Then
                            'iTERAN／AEのインストール、ファルダの状況を確認
                            If InstalliTERAN(iteranAE) = True Then
                                ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされています" & vbCrLf
                            Else
                                If Directory.Exists(InstallDir(0)) Then
                                    ErrMsg += valVersion(0) & "系iTERAN／AEフォルダが存在します" & vbCrLf
                                End If
                            End If
                            'iTERANのインストール、ファルダの状況を確認
                            If InstalliTERAN(iteran) = True Then
                                ErrMsg += valVersion(1) & "系iTERANがインストールされています" & vbCrLf
                            Else
                                If Not Directory.Exists(InstallDir(1)) Then
                                    ErrMsg += valVersion(1) & "系iTERAN／AEフォルダが存在しません" & vbCrLf
                                End If
                            End If
                        ElseIf iTERANCount = 1 Then
                            '5cat系統数が1系統である場合、iTERAN／AE、iTERANの状況を確認
                            If valVersion(0) >= 5 Then
                                If InstalliTERAN(iteranAE) = True Then
                                    ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされています" & vbCrLf
                                Else
                                    If Not Directory.Exists(InstallDir(0)) Then
                                        ErrMsg += valVersion(0) & "系iTERAN／AEフォルダが存在しません" & vbCrLf
                                    End If
                                End If
                            Else
                                If InstalliTERAN(iteran) = True Then
                                    ErrMsg += valVersion(0) & "系iTERANがインストールされています" & vbCrLf
                                Else
                                    If Not Directory.Exists(InstallDir(0)) Then
                                        ErrMsg += valVersion(0) & "系iTERAN／AEフォルダが存在しません" & vbCrLf
                                    End If
                                End If
                            End If
                        End If
                    Case 8, 9
                        If iTERANCount = 2 Then
                            'iTERAN／AEのインストール、ファルダの状況を確認
                            If InstalliTERAN(iteranAE) = True Then
                                ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされています" & vbCrLf
                            Else
                                If Directory.Exists(InstallDir(0)) Then
                                    ErrMsg += valVersion(0) & "系iTERAN／AEフォルダが存在します" & vbCrLf
                                End If
                            End If
                            'iTERANのインストール、ファルダの状況を確認
                            If InstalliTERAN(iteran) = True Then
                                ErrMsg += valVersion(1) & "系iTERANがインストールされています" & vbCrLf
                            Else
                                If Directory.Exists(InstallDir(1)) Then
                                    ErrMsg += valVersion(1) & "系iTERAN／AEフォルダが存在します" & vbCrLf
                                End If
                            End If
                        ElseIf iTERANCount = 1 Then
                            '5cat系統数が1系統である場合、iTERAN／AE、iTERANの状況を確認
                            If valVersion(0) >= 5 Then
                                If InstalliTERAN(iteranAE) = True Then
                                    ErrMsg += valVersion(0) & "系iTERAN／AEがインストールされています" & vbCrLf
                                Else
                                    If Directory.Exists(InstallDir(0)) Then
                                        ErrMsg += valVersion(0) & "系iTERAN／AEフォルダが存在します" & vbCrLf
                                    End If
                                End If
                            Else
                                If InstalliTERAN(iteran) = True Then
                                    ErrMsg += valVersion(0) & "系iTERANがインストールされています" & vbCrLf
                                Else
                                    If Directory.Exists(InstallDir(0)) Then
                                        ErrMsg += valVersion(0) & "系iTERAN／AEフォルダが存在します" & vbCrLf
                                    End If
                                End If
                            End If
                        End If
                End Select
            End If

            If ErrMsg = String.Empty Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception("アップグレード再開確認エラー" & vbCrLf _
                   & ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Opens the v4\Full key and returns True only when its Release value is at least 393295. A
    ''' missing key, a missing or unparsable Release (parsed as 0) or any exception returns False,
    ''' and every path logs its outcome.
    ''' </summary>
    Public Function checkFrameWork4Reg(ByVal ugWork As ClsUpGrade) As Boolean

        '.NETFW4関連変数の初期化
        Dim dotNetFW4_ReleaseVer As Decimal = 0
        Dim dotNetFW4_ReleaseVerCheck As Decimal = 393295
        Dim dotNetFW4Key As RegistryKey
        Try
            dotNetFW4Key = Microsoft.Win32.Registry.LocalMachine
            dotNetFW4Key = dotNetFW4Key.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", False)

            If IsNothing(dotNetFW4Key) Then
                ugWork.WriteLog(".NET Framework 4系インストールなし", False)
                ugWork.WriteLog(".NET Framework 4.6インストール必要", False)
                Return False
            Else
                dotNetFW4_ReleaseVer = GetDecimalItem(dotNetFW4Key.GetValue("Release"))
                ugWork.WriteLog(".NET Framework インストールReleaseバージョン：" & dotNetFW4_ReleaseVer, False)
                ugWork.WriteLog(".NET Framework 必要Releaseバージョン：" & dotNetFW4_ReleaseVerCheck, False)
                If dotNetFW4_ReleaseVer < dotNetFW4_ReleaseVerCheck Then
                    dotNetFW4Key.Close()
                    ugWork.WriteLog(".NET Framework 4.6インストール必要", False)
                    Return False
                Else
                    dotNetFW4Key.Close()
                    ugWork.WriteLog(".NET Framework 4.6インストール不要", False)
                    Return True
                End If
            End If

        Catch ex As Exception
            ugWork.WriteLog(".NET Framework 4系インストールなし（取得時異常）", False)
            ugWork.WriteLog(".NET Framework 4.6インストール必要", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts a value through its string form with Decimal.TryParse. DBNull, Nothing, unparsable
    ''' text and exceptions all give 0, so a registry DWORD such as 393295 parses directly.
    ''' </summary>
    Private Function GetDecimalItem(ByVal obj As Object) As Decimal
        Try
            Dim ret As Decimal = 0

            If IsDBNull(obj) Then
                Return 0
            ElseIf Decimal.TryParse(CStr(obj), ret) Then
                Return ret
            Else
                Return 0
            End If

        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class
