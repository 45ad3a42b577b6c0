Public Class ResumeTests

    Private ReadOnly machine As New Machine

    ''' <summary>
    ''' An upgrade of JobTests.Install5 stopped in the settings merge, left as the program leaves it:
    ''' its own steps back the install up and write the status file, the old copy is uninstalled and
    ''' its folder deleted, and iTERAN／AE 7 is installed when asked.
    ''' </summary>
    Private Sub InterruptInSettingsMerge(ByVal newInstalled As Boolean)
        Dim oldFolder As String = JobTests.Install5(machine)
        Common.AppPath = machine.Media
        Common.iTERANCount = 1
        Common.InstallDir(0) = oldFolder & Path.DirectorySeparatorChar
        Common.strVersion(0) = "5.2.0"
        Common.valVersion(0) = 5
        Dim ugWork As New ClsUpGrade
        ugWork.initUpGrade()
        ugWork.CreateBackupDir()
        Assert.True(ugWork.BackupiTERAN())
        Registry.LocalMachine.DeleteSubKeyTree(Machine.UNINSTALL)
        Directory.Delete(oldFolder, True)
        If newInstalled Then Assert.Equal(0, New ClsInstall(ugWork).InstalliTERAN())
        Common.statusID = 9
        ugWork.WriteStatus("設定ファイルマージ処理開始")
        Machine.Restart()
    End Sub

    <Fact>
    Public Sub UpgradeStoppedInTheSettingsMergeGoesOnFromThere()
        InterruptInSettingsMerge(True)
        Assert.Equal(-1, MainSteps.RunCleanly(machine.Media))
        JobTests.AssertUpgraded(machine)
    End Sub

    <Fact>
    Public Sub ResumeStopsAndKeepsTheStatusWhenTheNewVersionIsNotInstalled()
        InterruptInSettingsMerge(False)
        Dim run As MainSteps.Run = MainSteps.RunAnswered(machine.Media)
        Assert.Equal(99, run.Code)
        Assert.Contains("iTERAN／AEがインストールされていません", run.Messages.Single())
        Assert.True(Common.ErrorFlag)
        Assert.Single(Machine.StatusFiles())
    End Sub

    <Fact>
    Public Sub StaleStatusIsDeletedAndNothingResumes()
        Dim ugWork As New ClsUpGrade
        ugWork.initUpGrade()
        Common.statusID = 15
        ugWork.WriteStatus("アップグレード完了")
        Machine.Restart()
        Assert.Equal(-1, MainSteps.RunCleanly(machine.Media))
        Assert.Empty(Machine.StatusFiles())

        Machine.Restart()
        ugWork = New ClsUpGrade
        ugWork.initUpGrade()
        ugWork.getStatusInfo()
        Assert.Equal(0, Common.statusID)
    End Sub

End Class
