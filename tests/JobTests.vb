Public Class JobTests

    <Fact>
    Public Sub FreshInstallRegistersThePrerequisitesAndTheApplication()
        Dim machine As New Machine
        ' With no product registered, the situation is 1, so the run is an install in mode 0
        ' through InstallFrm.runInstall.
        Assert.Equal(1, MainSteps.RunCleanly(machine.Media))
        Assert.Equal(393295, machine.Value("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release"))
        Assert.Contains("Crystal Reports Basic Runtime for Visual Studio 2008", machine.Products())
        Assert.Contains("iTERAN／AE", machine.Products())
        Assert.True(Directory.Exists(Path.Combine(machine.ProgramFiles, "iTERAN")))
    End Sub

    ''' <summary>
    ''' An iTERAN／AE 5.2.0 with a BMS licence, settings, reports, schemas and one other folder,
    ''' and media pattern files that replace a report and add a database file. Returns its folder.
    ''' </summary>
    Friend Shared Function Install5(ByVal machine As Machine) As String
        Dim folder As String = Path.Combine(machine.Root, "old", "iTERAN")
        machine.Install("iTERAN／AE", "5.2.0", folder)
        machine.SetValues(Machine.ITERAN_KEY, "BMS_LICENSE_KEY", "BMS-KEY-1", "BMS_LICENSE_DATE", "20260101")
        Machine.WriteFile(Path.Combine(folder, "conf", "0001", "CF001.xml"), "settings")
        Machine.WriteFile(Path.Combine(folder, "rpt", "report.rpt"), "old report")
        Machine.WriteFile(Path.Combine(folder, "xsd", "schema.xsd"), "schema")
        Machine.WriteFile(Path.Combine(folder, "comm", "comm.ini"), "comm")
        ' The media verup folder carries version 7.1.0, a report that replaces the old report.rpt,
        ' and a database file the old install lacks.
        Machine.WriteVersion(Path.Combine(machine.Media, "verup"), "7.1.0")
        Machine.WriteFile(Path.Combine(machine.Media, "verup", "rpt", "report.rpt"), "new report")
        Machine.WriteFile(Path.Combine(machine.Media, "verup", "mdb", "pattern.mdb"), "pattern")
        Return folder
    End Function

    ''' <summary>What an upgrade of Install5 leaves in the new install.</summary>
    Friend Shared Sub AssertUpgraded(ByVal machine As Machine)
        Dim installed As String = Path.Combine(machine.ProgramFiles, "iTERAN")
        Assert.Equal("settings", File.ReadAllText(Path.Combine(installed, "conf", "0001", "CF001.xml")))
        Assert.Equal("schema", File.ReadAllText(Path.Combine(installed, "xsd", "schema.xsd")))
        Assert.Equal("comm", File.ReadAllText(Path.Combine(installed, "comm", "comm.ini")))
        Assert.Equal("db 5.2.0", File.ReadAllText(Path.Combine(installed, "mdb", "iteran.mdb")))
        Assert.Equal("7.1.0", New ClsConfirm().GetVersion(installed))
        Assert.Equal("new report", File.ReadAllText(Path.Combine(installed, "rpt", "report.rpt")))
        Assert.Equal("pattern", File.ReadAllText(Path.Combine(installed, "mdb", "pattern.mdb")))
        ' Single demands exactly one verup_ backup folder, and it holds the report the media
        ' overwrote.
        Dim saved As String = Directory.GetDirectories(Machine.BackupRoot, "verup_*").Single()
        Assert.Equal("old report", File.ReadAllText(Path.Combine(saved, "verup", "rpt", "report.rpt")))
        ' No upStatus_ file may remain, or the next run would resume instead of asking the
        ' situation.
        Assert.Empty(Machine.StatusFiles())
    End Sub

    <Fact>
    Public Sub UpgradeOf5SeriesBacksUpUninstallsInstallsAndCarriesEverythingOver()
        Dim machine As New Machine
        Dim oldFolder As String = Install5(machine)
        ' A 5-series install gives situation 0, which still goes through runInstall, in mode 1.
        Assert.Equal(0, MainSteps.RunCleanly(machine.Media))
        Dim backup As String = Directory.GetDirectories(Machine.BackupRoot, "upGrade_*").Single()
        Assert.True(File.Exists(Path.Combine(backup, "iTERANver5.2.0", "comm", "comm.ini")))
        Assert.False(Directory.Exists(oldFolder))
        Assert.Single(machine.Products(), "iTERAN／AE")
        AssertUpgraded(machine)
        Assert.Equal("BMS-KEY-1", machine.Value(Machine.ITERAN_KEY, "BMS_LICENSE_KEY"))
        Assert.Equal("20260101", machine.Value(Machine.ITERAN_KEY, "BMS_LICENSE_DATE"))
    End Sub

    <Fact>
    Public Sub SevenSeriesRefreshAppliesThePatternFiles()
        Dim machine As New Machine
        Dim installed As String = Path.Combine(machine.ProgramFiles, "iTERAN")
        machine.Install("iTERAN／AE", "7.0.0", installed)
        Machine.WriteVersion(Path.Combine(machine.Media, "verup"), "7.1.0")
        Machine.WriteFile(Path.Combine(machine.Media, "verup", "rpt", "new.rpt"), "new report")
        Assert.Equal(8, MainSteps.RunCleanly(machine.Media))
        Assert.Equal(393295, machine.Value("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release"))
        Assert.Equal("7.1.0", New ClsConfirm().GetVersion(installed))
        Assert.Equal("new report", File.ReadAllText(Path.Combine(installed, "rpt", "new.rpt")))
        Assert.Empty(Machine.StatusFiles())
    End Sub

End Class
