Imports System.Data
Imports System.Reflection

''' <summary>
''' A clean machine for one test, as a new process of the program would find it: its own
''' registry, ComSpec and ProgramFiles, no backup folder, the program's module state at its
''' start values, and an installation media folder of stand-in programs.
''' </summary>
Friend Class Machine

    Public Const UNINSTALL As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
    Public Const ITERAN_KEY As String = "SOFTWARE\EVRIFEN\ITERAN"
    Public Shared ReadOnly BackupRoot As String = Path.Combine(Mid(Path.GetTempPath(), 1, 3), "iTERAN_Backup")
    Private Shared ReadOnly runRoot As String = Path.Combine(Path.GetTempPath(), "iteran-tests-" & Process.GetCurrentProcess().Id)
    Private Shared machines As Integer

    Public ReadOnly Root As String
    Public ReadOnly Media As String
    Public ReadOnly ProgramFiles As String

    Public Sub New()
        machines += 1
        Root = Path.Combine(runRoot, CStr(machines))
        Media = Path.Combine(Root, "media")
        ProgramFiles = Path.Combine(Root, "Program Files")
        Dim system As String = Path.Combine(Root, "system32")
        Directory.CreateDirectory(Media)
        Directory.CreateDirectory(system)
        UseRegistry(Path.Combine(Root, "registry"))
        Environment.SetEnvironmentVariable("ComSpec", Path.Combine(system, "cmd.exe"))
        Environment.SetEnvironmentVariable("ProgramFiles", ProgramFiles)
        If Directory.Exists(BackupRoot) Then Directory.Delete(BackupRoot, True)

        Dim standIn As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Machine).Assembly.CodeBase).LocalPath), "WindowsPrograms.exe")
        For Each name As String In {"cmd.exe", "MsiExec.exe"}
            File.Copy(standIn, Path.Combine(system, name))
        Next
        For Each name As String In {"NDP46-KB3045560-Web.exe", "CRRedist2008_x86.msi", "SetCACert.exe", "iTERAN_AE_Setup.msi"}
            File.Copy(standIn, Path.Combine(Media, name))
        Next

        Restart()
    End Sub

    ''' <summary>The program's module state at its start values, as a new process of it begins.</summary>
    Public Shared Sub Restart()
        Common.iTERANCount = 0
        Common.statusID = 0
        Common.installMode = 0
        Common.InstallDir = New String(1) {}
        Common.strVersion = New String(1) {}
        Common.valVersion = New Integer(1) {}
        Common.workDirVersion = New String(1) {}
        Common.unInstallString = New String(1) {}
        Common.BMSLicense = Nothing
        Common.BMSDate = Nothing
        Common.SchedulerErrFlag = False
        Common.newFileFlag = False
    End Sub

    ''' <summary>
    ''' Mono keeps each registry key it has opened in a table, with the values it read then, so a
    ''' test process would not see what the stand-in programs write from their own processes. A
    ''' table that finds nothing makes every open read the key afresh, as Windows does. The store
    ''' moves to this machine's folder, for this process and the programs it starts.
    ''' </summary>
    Private Class KeysReadAfresh
        Inherits Hashtable

        Default Public Overrides Property Item(ByVal key As Object) As Object
            Get
                Return Nothing
            End Get
            Set(ByVal value As Object)
                MyBase.Item(key) = value
            End Set
        End Property
    End Class

    Private Shared Sub UseRegistry(ByVal store As String)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", store)
        Dim keyHandler As Type = GetType(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        keyHandler.GetField("machine_store", flags).SetValue(Nothing, store)
        CType(keyHandler.GetField("key_to_handler", flags).GetValue(Nothing), Hashtable).Clear()
        keyHandler.GetField("dir_to_handler", flags).SetValue(Nothing, New KeysReadAfresh)
    End Sub

    Public Sub SetValues(ByVal keyPath As String, ParamArray namesAndValues() As Object)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(keyPath)
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            key.SetValue(CStr(namesAndValues(i)), namesAndValues(i + 1))
        Next
        key.Close()
    End Sub

    Public Function Value(ByVal keyPath As String, ByVal name As String) As Object
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath)
        Return If(key Is Nothing, Nothing, key.GetValue(name))
    End Function

    ''' <summary>The display names of the products in the Uninstall key.</summary>
    Public Function Products() As String()
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(UNINSTALL)
        If key Is Nothing Then Return New String() {}
        Return key.GetSubKeyNames().Select(Function(name) CStr(Value(UNINSTALL & "\" & name, "DisplayName"))).ToArray()
    End Function

    ''' <summary>An installed copy: the registrations and a folder with conf\iTeran.xml, mdb\iteran.mdb, rpt and xsd.</summary>
    Public Function Install(ByVal displayName As String, ByVal version As String, ByVal folder As String) As String
        Dim product As String = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        SetValues(UNINSTALL & "\" & product, "DisplayName", displayName, "UninstallString", "MsiExec.exe /I" & product)
        SetValues(ITERAN_KEY, "INSTALL_DIR", folder & Path.DirectorySeparatorChar, "INSTALL_VERSION", version)
        WriteVersion(folder, version)
        WriteFile(Path.Combine(folder, "mdb", "iteran.mdb"), "db " & version)
        Directory.CreateDirectory(Path.Combine(folder, "rpt"))
        Directory.CreateDirectory(Path.Combine(folder, "xsd"))
        Return product
    End Function

    Public Shared Sub WriteVersion(ByVal folder As String, ByVal version As String)
        WriteTable(Path.Combine(folder, "conf", "iTeran.xml"), "iTeranConf", {"Kubun", "Value"}, {"VERSION", version})
    End Sub

    Public Shared Sub WriteFile(ByVal filePath As String, ByVal text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, text)
    End Sub

    ''' <summary>An XML file of one table, as DataSet.WriteXml writes it.</summary>
    Public Shared Sub WriteTable(ByVal filePath As String, ByVal tableName As String, ByVal columns() As String, ParamArray rows()() As String)
        Dim table As New DataTable(tableName)
        For Each column As String In columns
            table.Columns.Add(column)
        Next
        For Each row As String() In rows
            table.Rows.Add(row)
        Next
        Dim ds As New DataSet
        ds.Tables.Add(table)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        ds.WriteXml(filePath)
    End Sub

    Public Shared Function ReadTable(ByVal filePath As String) As DataTable
        Dim ds As New DataSet
        ds.ReadXml(filePath)
        Return ds.Tables(0)
    End Function

    ''' <summary>The status files that would turn the next run into a resume.</summary>
    Public Shared Function StatusFiles() As String()
        Return Directory.GetFiles(BackupRoot, "upStatus_*")
    End Function

End Class
