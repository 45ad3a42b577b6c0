''' <summary>
''' Holds the installer-wide state shared between forms and workers as public module fields: install
''' folders and versions in two-slot arrays, error and install flags, job counters, status values
''' and the log and status writers. Constants name the prerequisite components, their installer
''' files and the folder and file names inside an installation. Fields start at their default
''' values, except the flags set to False, so callers fill them before reading. The installation
''' folder dialog reads and writes slots 0 and 1 of the folder array.
''' </summary>
Module Common

    Public AppPath As String
    Public DirSep As String
    Public OSID As Integer
    Public ErrorFlag As Boolean = False
    Public SchedulerErrFlag As Boolean = False
    Public iTERANCount As Integer                       'iTERAN個数
    Public newFileFlag As Boolean = False             'パターンファイルのＩｄｆファイル存在フラグ False:なし
    Public InstFlag35 As Boolean                        'DotNet2.0SP1インストールフラグ
    Public InstFlag35Lang As Boolean                    'DotNet2.0SP1日本語インストールフラグ

    ''' <summary>
    ''' Each of these arrays declares upper bound 1, so it has two slots, 0 and 1. The folder dialog
    ''' treats slot 0 as empty when it is Nothing or an empty string, because VB's = compares
    ''' Nothing as empty.
    ''' </summary>
    Public InstallDir(1) As String
    Public strVersion(1) As String
    Public valVersion(1) As Integer
    Public workDirVersion(1) As String
    Public unInstallString(1) As String
    Public CommonErrorMsg As String
    Public BMSLicense As String
    Public BMSDate As String

    Public _JOB_COUNT As Integer                        '総処理数
    Public jobCounter As Integer                        '処理中カウント


    Public Const v7_Install_Size As Double = 150
#Region "パス関連"

#Region "アプリケーション"
    ''' <summary>
    ''' This names the product in titles, messages and its Uninstall registration. It is also the
    ''' folder name appended to Program Files, where the checks and the folder dialog look first.
    ''' </summary>
    Public Const iteran As String = "iTERAN"
    Public Const iteranAE As String = "iTERAN／AE"
    Public Const df35 As String = "Microsoft .NET Framework 3.5 SP1"
    Public Const df35Ja As String = "Microsoft .NET Framework 3.5 Language Pack SP1"
    Public Const MDAC_APP As String = "MDAC 2.6"
    Public Const CA_CERT_APP As String = "通信用中間証明書"
    Public Const CryRepoRuntime As String = "Crystal Reports Runtime"
    Public Const CryRepoRuntimeRegName As String = "Crystal Reports Basic Runtime for Visual Studio 2008"

#End Region

#Region "インストールパス関連"

    'インストーラ起動時の固定文字
    Public Const COMM_ARGS As String = "/q"
    'パス文字列の定数
    Public Const MDB_DIR As String = "mdb"
    Public Const CONF_DIR As String = "conf"
    Public Const RPT_DIR As String = "rpt"
    Public Const XSD_DIR As String = "xsd"
    Public Const ACMSLITENEO_DIR As String = "ACMSLiteNeo"
    Public Const SETTINGS_DIR As String = "Settings"
    Public Const ETC_DIR As String = "etc"
    Public Const PAT_FILE_DIR_OLD As String = "verupOld"
    Public Const PAT_FILE_DIR_NEW As String = "verup"
    Public Const ITERAN_XML As String = "iTeran.xml"
    Public Const ITERAN_MDB As String = "iteran.mdb"
    Public Const KEY_VERSION As String = "VERSION"
    Public Const UGBK_DIR As String = "iTERAN_Backup"
    Public Const VER_DIR As String = "iTERANver"
    Public Const CFTRN_XML As String = "CFTRN.xml"
    Public Const CFTRN_KEY As String = "CF010_PRT_NO"
#End Region

#End Region

#Region "処理ステータス"
    Public newiTERANVersion As String
    Public statusID As Integer
    Public statusString As String
    Public installMode As Integer

#Region "処理タイトル"
    ''' <summary>
    ''' The first five titles reuse the application constants above, and the next three wrap iteran.
    ''' Renaming those constants therefore renames these titles.
    ''' </summary>
    Public Const TITLE_MDAC As String = MDAC_APP
    Public Const TITLE_DF35 As String = df35
    Public Const TITLE_CRYREPO_RUNTIME As String = CryRepoRuntime
    Public Const TITLE_CA_CERT As String = CA_CERT_APP
    Public Const TITLE_iTERAN As String = iteranAE
    Public Const TITLE_iTERAN_BK As String = "旧" & iteran & "バックアップ"
    Public Const TITLE_iTERAN_UNINSTALL As String = "旧" & iteran & "アンインストール"
    Public Const TITLE_NEW_iTERAN_INSTALL As String = "新" & iteran & "インストール"
    Public Const TITLE_SETTING_FILE As String = "設定ファイルマージ"
    Public Const TITLE_DB_MERGE As String = "DBデータマージ"
    Public Const TITLE_PAT_FILE_NEW As String = "パターンファイル最新化"
    Public Const TITLE_DF46 As String = "Microsoft .NET Framework 4.6"
#End Region

#Region "アプリケーションパス"
    Public Const _DF_35_EXE As String = "dotnetfx35.exe"
    Public Const _DF_35_JA_EXE As String = "dotnetfx35langpack_x86ja.exe"
    Public Const _ITERAN_7x_MSI As String = "iTERAN_AE_Setup.msi"
    Public Const _SETCA_EXE As String = "SetCACert.exe"
    Public Const _CRYSTAL_REPORTS_MSI = "CRRedist2008_x86.msi"
    Public Const _MDAC_EXE As String = "mdac_typ.exe"
    Public Const _INSTALL_HELPER_VC As String = "iteranInstallHelper.exe"
    Public Const _VERUP_EXE As String = "verup.exe"
    Public Const _VERUP_OLD_EXE As String = "verupOld.exe"
    Public Const _DF_46_EXE = "NDP46-KB3045560-Web.exe"
#End Region

#End Region

    ''' <summary>
    ''' Nothing here opens these writers, so each stays Nothing until it is assigned.
    ''' </summary>
    Public swLog As IO.StreamWriter
    Public swStatus As IO.StreamWriter

End Module
