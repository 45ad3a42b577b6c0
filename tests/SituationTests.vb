''' <summary>
''' The stops in ClsConfirm.iTERANSituation, and the install-folder dialog it shows when the
''' registry names no folder and Program Files\iTERAN is not an install.
''' </summary>
Public Class SituationTests

    Private ReadOnly machine As New Machine
    Private ReadOnly folder5 As String = Path.Combine(machine.Root, "old", "iTERAN5")
    Private ReadOnly folder4 As String = Path.Combine(machine.Root, "old", "iTERAN4")

    ''' <summary>Runs to a stop, with the folder dialog answered by the entries given, and returns the messages shown.</summary>
    Private Function RunToStop(ParamArray folderEntries() As String) As List(Of String)
        ' Every stop this class checks ends in situation 9 with code 1.
        Dim run As MainSteps.Run = MainSteps.RunAnswered(machine.Media, folderEntries)
        Assert.Equal(9, run.Situation)
        Assert.Equal(1, run.Code)
        Return run.Messages
    End Function

    <Fact>
    Public Sub TwoInstallsWithoutInstallDirStop()
        machine.Install("iTERAN／AE", "5.2.0", folder5)
        machine.Install("iTERAN", "4.5.0", folder4)
        machine.SetValues(Machine.ITERAN_KEY, "INSTALL_DIR", "")
        ' Two installs and no INSTALL_DIR leave no single 5-series install to pick, so the run
        ' stops before asking for a folder.
        Assert.StartsWith("5系以上のiTERANバージョン情報を認識できませんでした", RunToStop().Single())
    End Sub

    <Fact>
    Public Sub InstallWithoutVersionStops()
        machine.Install("iTERAN／AE", "5.2.0", folder5)
        ' The version row has a Kubun that the version lookup does not accept, so the install is
        ' found but its version is not.
        Machine.WriteTable(Path.Combine(folder5, "conf", "iTeran.xml"), "iTeranConf", {"Kubun", "Value"}, {"OTHER", "5.2.0"})
        Assert.StartsWith("バージョン情報を認識できませんでした", RunToStop().Single())
    End Sub

    <Fact>
    Public Sub InstallNewerThanTheMediaStops()
        machine.Install("iTERAN／AE", "7.2.0", folder5)
        Machine.WriteVersion(Path.Combine(machine.Media, "verup"), "7.1.0")
        ' The install at 7.2.0 is newer than the 7.1.0 on the media, so there is nothing to
        ' upgrade to.
        Assert.StartsWith("既に最新のiTERANがインストールされています", RunToStop().Single())
    End Sub

    <Fact>
    Public Sub FolderDialogRefusesEmptyMissingAndForeignFoldersAndStopsWhenAborted()
        machine.Install("iTERAN／AE", "5.2.0", folder5)
        machine.SetValues(Machine.ITERAN_KEY, "INSTALL_DIR", "")
        Dim empty As String = Path.Combine(machine.Root, "empty")
        Directory.CreateDirectory(empty)
        ' The dialog is answered four times. An empty entry, a missing path and a folder lacking
        ' both conf and mdb are each refused with a message, and Nothing aborts. The empty
        ' folder's message names both absent subfolders together.
        Dim messages As List(Of String) = RunToStop("", Path.Combine(machine.Root, "missing"), empty, Nothing)
        Assert.Equal(4, messages.Count)
        Assert.StartsWith("iTERANインストールフォルダが入力されていません", messages(0))
        Assert.StartsWith("入力されたフォルダは存在しません", messages(1))
        Assert.Contains("[" & Path.Combine(empty, "conf") & "]フォルダが存在しません", messages(2))
        Assert.Contains("[" & Path.Combine(empty, "mdb") & "]フォルダが存在しません", messages(2))
        Assert.StartsWith("アップグレードを中止します", messages(3))
        ' After the abort no install folder has been recorded, whether InstallDir(0) was left
        ' Nothing or empty.
        Assert.Equal(String.Empty, If(Common.InstallDir(0), String.Empty))
    End Sub

    <Fact>
    Public Sub FolderChosenInTheDialogBecomesTheInstallAndTheUpgradeGoesOn()
        Dim folder As String = JobTests.Install5(machine)
        machine.SetValues(Machine.ITERAN_KEY, "INSTALL_DIR", "")
        ' The folder entered in the dialog is stored unchanged as InstallDir(0). The upgrade then
        ' runs to the end and removes that old folder, as in a registry-found upgrade.
        Assert.Equal(0, MainSteps.RunCleanly(machine.Media, folder))
        Assert.Equal(folder, Common.InstallDir(0))
        Assert.False(Directory.Exists(folder))
        JobTests.AssertUpgraded(machine)
    End Sub

    ''' <summary>
    ''' The registry names the Program Files folder, which this host gives as "", so its iTERAN
    ''' folder is "iTERAN" in the working folder.
    ''' </summary>
    <Fact>
    Public Sub SecondFolderIsAskedForAndMustNotBeTheOneAlreadyFound()
        Dim workingFolder As String = Environment.CurrentDirectory
        Directory.CreateDirectory(machine.ProgramFiles)
        ' The registry path here is relative, so the working folder is moved to Program Files for
        ' the relative iTERAN install to resolve there. The Finally block restores it for later
        ' tests.
        Environment.CurrentDirectory = machine.ProgramFiles
        Try
            machine.Install("iTERAN", "4.5.0", folder4)
            machine.Install("iTERAN／AE", "5.2.0", "iTERAN")
            Dim ugWork As New ClsUpGrade
            ugWork.initUpGrade()
            ' The dialog is answered first with the already-found folder, which is refused with
            ' one message, and then with the 4-series folder, which becomes the second install.
            ' valVersion ends as {5, 4}.
            Using person As New Person("iTERAN", folder4)
                Assert.Equal(0, New ClsConfirm().iTERANSituation(ugWork))
                Assert.StartsWith("入力されたフォルダはバージョン5のインストールフォルダです", person.Messages.Single())
            End Using
        Finally
            Environment.CurrentDirectory = workingFolder
        End Try
        Assert.Equal(folder4, Common.InstallDir(1))
        Assert.Equal({5, 4}, Common.valVersion)
    End Sub

End Class
