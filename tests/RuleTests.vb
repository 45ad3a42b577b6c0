''' <summary>
''' The rules that the install and upgrade jobs rest on. Each test gets a machine with a backup of
''' a 5-series install at workDirVersion(0) and a new install named by INSTALL_DIR, as the upgrade
''' has them when it reaches its settings and pattern steps.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Each test gets its own Machine, and it must stay the first field, because the backup and
    ''' installed initializers below read machine.Root and machine.ProgramFiles, and field
    ''' initializers run in declaration order.
    ''' </summary>
    Private ReadOnly machine As New Machine
    Private ReadOnly backup As String = Path.Combine(machine.Root, "backup", "iTERANver5.2.0")
    Private ReadOnly installed As String = Path.Combine(machine.ProgramFiles, "iTERAN")
    Private ReadOnly ugWork As New ClsUpGrade

    ''' <summary>
    ''' Common is shared, so every test rewrites the fields the settings and pattern steps read: one
    ''' old install of version 5 whose files are taken from the backup folder. initUpGrade runs only
    ''' after they are set.
    ''' </summary>
    Public Sub New()
        Machine.WriteVersion(backup, "5.2.0")
        Machine.WriteVersion(installed, "7.0.0")
        ' The registry value ends in a separator, as InstallDir entries do elsewhere, so the new
        ' install resolves to the installed folder.
        machine.SetValues(Machine.ITERAN_KEY, "INSTALL_DIR", installed & Path.DirectorySeparatorChar)
        Common.AppPath = machine.Media
        Common.DirSep = CStr(Path.DirectorySeparatorChar)
        Common.iTERANCount = 1
        Common.valVersion(0) = 5
        Common.workDirVersion(0) = backup
        ugWork.initUpGrade()
    End Sub

    ''' <summary>
    ''' The 4-series install lives in its own folder, apart from the 5-series backup the constructor
    ''' made, and the media carries 7.1.0, so the full run takes the 4-series upgrade path.
    ''' </summary>
    <Fact>
    Public Sub FourSeriesUpgradeTurnsReceiveTimesIntoSchedules()
        Dim oldFolder As String = Path.Combine(machine.Root, "old", "iTERAN")
        machine.Install("iTERAN", "4.5.0", oldFolder)
        ' The ITTMR rows differ in SR: the row with "1" yields a schedule and the row with "0"
        ' does not, so exactly one SCHEDULE_SET row is expected.
        Machine.WriteTable(Path.Combine(oldFolder, "conf", "ITTMR.xml"), "ITTMR", {"SR", "TIME", "SYA_CD", "TRI_CD", "FIL_ID"},
                           {"1", "0930", "S01", "T01", "F01"}, {"0", "1200", "S02", "T02", "F02"})
        Machine.WriteVersion(Path.Combine(machine.Media, "verup"), "7.1.0")
        Assert.Equal(0, MainSteps.RunCleanly(machine.Media))
        Dim conf As String = Path.Combine(installed, "conf")
        Assert.False(File.Exists(Path.Combine(conf, "ITTMR.xml")))
        Assert.DoesNotContain("iTERAN", machine.Products())
        Dim schedule As Data.DataRow = Machine.ReadTable(Path.Combine(conf, "SCHEDULE_SET.xml")).Rows.Cast(Of Data.DataRow)().Single()
        ' TIME "0930" is split into hour "09" and minute "30". SYA_CD, TRI_CD and FIL_ID become
        ' the chain, user and job codes, and the job name is always 受信.
        Assert.Equal({"S01", "T01", "09", "30", "F01", "受信"},
                     {schedule("CHAIN_CODE"), schedule("USER_CODE"), schedule("JOB_TIME_H"), schedule("JOB_TIME_M"), schedule("JOB_ID"), schedule("JOB_NAME")})
    End Sub

    ''' <summary>
    ''' The same SettingInfoShift runs twice on one machine. The keep case must come first, since
    ''' the JX_ACMS case deletes the file it checks.
    ''' </summary>
    <Fact>
    Public Sub ACMSLiteSettingIsDeletedOnlyWhenTheOldCommunicationUsedIt()
        Dim commInfo As String = Path.Combine(backup, "conf", "0001", "COMM_INFO.xml")
        Dim chainSetting As String = Path.Combine(installed, "conf", "ACMSLiteWin7.xml")
        Machine.WriteFile(chainSetting, "<ACMSLite />")
        Machine.WriteTable(commInfo, "PROTOCOL", {"KEY"}, {"JX_OTHER"})
        Assert.True(ugWork.SettingInfoShift())
        Assert.True(File.Exists(chainSetting))

        Machine.WriteTable(commInfo, "PROTOCOL", {"KEY"}, {"JX_ACMS"})
        Assert.True(ugWork.SettingInfoShift())
        Assert.False(File.Exists(chainSetting))
    End Sub

    ''' <summary>
    ''' Files in conf\8080 are merged one by one. RPT01.xml gets its rows combined: the row both
    ''' copies share appears once, then the old-only row, then the new-only row. A file in both
    ''' folders that is not merged as a table keeps the new text. A file only in the old folder is
    ''' copied across.
    ''' </summary>
    <Fact>
    Public Sub Conf8080IsMergedFileByFile()
        Dim oldDir As String = Path.Combine(backup, "conf", "8080")
        Dim newDir As String = Path.Combine(installed, "conf", "8080")
        Machine.WriteTable(Path.Combine(oldDir, "RPT01.xml"), "RPT", {"NO"}, {"both"}, {"old"})
        Machine.WriteTable(Path.Combine(newDir, "RPT01.xml"), "RPT", {"NO"}, {"both"}, {"new"})
        Machine.WriteFile(Path.Combine(oldDir, "other.txt"), "old")
        Machine.WriteFile(Path.Combine(newDir, "other.txt"), "new")
        Machine.WriteFile(Path.Combine(oldDir, "CF02.xml"), "old only")
        Assert.True(ugWork.SettingInfoShift())
        Assert.Equal({"both", "old", "new"}, Machine.ReadTable(Path.Combine(newDir, "RPT01.xml")).Rows.Cast(Of Data.DataRow)().Select(Function(r) CStr(r("NO"))))
        Assert.Equal("new", File.ReadAllText(Path.Combine(newDir, "other.txt")))
        Assert.Equal("old only", File.ReadAllText(Path.Combine(newDir, "CF02.xml")))
    End Sub

    ''' <summary>
    ''' One verup tree holds each kind of pattern content. A conf subfolder is refreshed only where
    ''' the install already has it. An existing database is kept and a new one is added. Other
    ''' folders are copied with their subfolders. The rpt file is taken from verup, not from
    ''' verupOld.
    ''' </summary>
    <Fact>
    Public Sub PatternFilesRefreshExistingSettingFoldersAddDatabasesAndCopyOtherFolders()
        Dim verup As String = Path.Combine(machine.Media, "verup")
        Directory.CreateDirectory(Path.Combine(installed, "conf", "0001"))
        Machine.WriteFile(Path.Combine(installed, "mdb", "iteran.mdb"), "data")
        Machine.WriteFile(Path.Combine(verup, "conf", "0001", "CF01.xml"), "pattern")
        Machine.WriteFile(Path.Combine(verup, "conf", "0002", "CF01.xml"), "pattern")
        Machine.WriteFile(Path.Combine(verup, "mdb", "iteran.mdb"), "empty")
        Machine.WriteFile(Path.Combine(verup, "mdb", "added.mdb"), "added")
        Machine.WriteFile(Path.Combine(verup, "tools", "sub", "tool.ini"), "tool")
        Machine.WriteFile(Path.Combine(machine.Media, "verupOld", "rpt", "r.rpt"), "5-series")
        Machine.WriteFile(Path.Combine(verup, "rpt", "r.rpt"), "7-series")

        Assert.Equal(0, ugWork.PatternFileVersionUp())
        Assert.Equal("pattern", File.ReadAllText(Path.Combine(installed, "conf", "0001", "CF01.xml")))
        Assert.False(Directory.Exists(Path.Combine(installed, "conf", "0002")))
        Assert.Equal("data", File.ReadAllText(Path.Combine(installed, "mdb", "iteran.mdb")))
        Assert.Equal("added", File.ReadAllText(Path.Combine(installed, "mdb", "added.mdb")))
        Assert.Equal("tool", File.ReadAllText(Path.Combine(installed, "tools", "sub", "tool.ini")))
        Assert.Equal("7-series", File.ReadAllText(Path.Combine(installed, "rpt", "r.rpt")))
    End Sub

    ''' <summary>
    ''' Clearing INSTALL_DIR leaves no install to find, so the run takes the fresh-install situation
    ''' 1. With the .NET web installer gone, it stops with 50 before anything is installed.
    ''' </summary>
    <Fact>
    Public Sub InstallStopsWith50WhenTheNetInstallerIsMissing()
        File.Delete(Path.Combine(machine.Media, "NDP46-KB3045560-Web.exe"))
        machine.SetValues(Machine.ITERAN_KEY, "INSTALL_DIR", "")
        Dim run As MainSteps.Run = MainSteps.RunAnswered(machine.Media)
        Assert.Equal(1, run.Situation)
        Assert.Equal(50, run.Code)
        Assert.Contains(".NET Framework 4.6がインストールされていなかった", run.Messages.Single())
        Assert.True(Common.ErrorFlag)
        Assert.Empty(machine.Products())
    End Sub

    <Fact>
    Public Sub InstallStopsWith99WhenTheNetInstallerLeavesTheFrameworkMissing()
        Dim installer As String = Path.Combine(machine.Media, "NDP46-KB3045560-Web.exe")
        ' The installer becomes a shell script that exits without installing anything, and chmod
        ' makes it runnable on this host. The framework is therefore still missing afterwards,
        ' which gives code 99.
        File.WriteAllText(installer, "#!/bin/sh" & vbLf)
        Process.Start("chmod", "+x """ & installer & """").WaitForExit()
        machine.SetValues(Machine.ITERAN_KEY, "INSTALL_DIR", "")
        Dim run As MainSteps.Run = MainSteps.RunAnswered(machine.Media)
        Assert.Equal(99, run.Code)
        Assert.Contains(".NET Framework 4.6をインストールしたため", run.Messages.Single())
        Assert.Empty(machine.Products())
    End Sub

End Class
