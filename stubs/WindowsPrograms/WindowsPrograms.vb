' Stand-in for the Windows programs that the installer runs and whose traces it reads: cmd.exe,
' MsiExec.exe, the .NET Framework 4.6 web installer, the Crystal Reports runtime package, the
' certificate import and the iTERAN／AE setup package. None of them exists on this machine.
' This one program does what the installer reads afterwards, and nothing more; what it does
' follows the file name it was started under, so copies of it under those names make up the
' installation media folder and the folder that ComSpec names.
Imports System.Data
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32

Module WindowsPrograms

    Private Const UNINSTALL_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
    Private Const CRYSTAL_GUID As String = "{00000000-0000-0000-0000-00000C2008A1}"
    Private Const ITERAN_AE_GUID As String = "{00000000-0000-0000-0000-0000000AE700}"
    Private Const ITERAN_AE_VERSION As String = "7.0.0"
    ' The exit code of Windows Installer for a product that is not installed.
    Private Const UNKNOWN_PRODUCT As Integer = 1605

    Function Main(ByVal args() As String) As Integer
        Dim self As String = Environment.GetCommandLineArgs()(0)
        Select Case Path.GetFileName(self).ToLowerInvariant()
            Case "cmd.exe"
                Return RunCommand(Path.GetDirectoryName(self), args)
            Case "msiexec.exe"
                Return RemoveProduct(args)
            Case "ndp46-kb3045560-web.exe"
                Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                key.SetValue("Release", 393295, RegistryValueKind.DWord)
                key.Close()
                Return 0
            Case "crredist2008_x86.msi"
                RegisterProduct(CRYSTAL_GUID, "Crystal Reports Basic Runtime for Visual Studio 2008")
                Return 0
            Case "setcacert.exe"
                Return 0
            Case "iteran_ae_setup.msi"
                Return InstallApplication()
        End Select
        Console.Error.WriteLine("not a program this stand-in plays: " & self)
        Return 1
    End Function

    ' cmd /c <program> <arguments>: the program is looked up beside cmd.exe, as Windows finds
    ' MsiExec.exe in its system folder.
    Private Function RunCommand(ByVal systemDir As String, ByVal args() As String) As Integer
        If args.Length < 2 OrElse Not args(0).Equals("/c", StringComparison.OrdinalIgnoreCase) Then
            Return 1
        End If
        Dim rest(args.Length - 3) As String
        Array.Copy(args, 2, rest, 0, rest.Length)
        Dim info As New ProcessStartInfo(Path.Combine(systemDir, args(1)), String.Join(" ", rest))
        info.UseShellExecute = False
        Dim proc As Process = Process.Start(info)
        proc.WaitForExit()
        Return proc.ExitCode
    End Function

    ' MsiExec /x{GUID}: removes the product's Uninstall registration.
    Private Function RemoveProduct(ByVal args() As String) As Integer
        For Each arg As String In args
            If arg.StartsWith("/x", StringComparison.OrdinalIgnoreCase) Then
                Dim product As String = arg.Substring(2)
                Dim uninstall As RegistryKey = Registry.LocalMachine.OpenSubKey(UNINSTALL_KEY, True)
                If uninstall Is Nothing OrElse Array.FindIndex(uninstall.GetSubKeyNames(), _
                        Function(name) name.Equals(product, StringComparison.OrdinalIgnoreCase)) < 0 Then
                    Return UNKNOWN_PRODUCT
                End If
                uninstall.DeleteSubKeyTree(product)
                uninstall.Close()
                Return 0
            End If
        Next
        Return UNKNOWN_PRODUCT
    End Function

    Private Sub RegisterProduct(ByVal product As String, ByVal displayName As String, Optional ByVal uninstallString As String = Nothing)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(UNINSTALL_KEY & "\" & product)
        key.SetValue("DisplayName", displayName)
        If uninstallString IsNot Nothing Then
            key.SetValue("UninstallString", uninstallString)
        End If
        key.Close()
    End Sub

    ' Installs iTERAN／AE 7 into %ProgramFiles%\iTERAN\: its version file, an empty database and
    ' the report and schema folders, with its registrations.
    Private Function InstallApplication() As Integer
        Dim installDir As String = Path.Combine(Environment.GetEnvironmentVariable("ProgramFiles"), "iTERAN") & Path.DirectorySeparatorChar
        For Each folder As String In New String() {"conf", "mdb", "rpt", "xsd"}
            Directory.CreateDirectory(Path.Combine(installDir, folder))
        Next
        Dim conf As New DataTable("iTeranConf")
        conf.Columns.Add("Kubun")
        conf.Columns.Add("Value")
        conf.Rows.Add("VERSION", ITERAN_AE_VERSION)
        Dim ds As New DataSet
        ds.Tables.Add(conf)
        ds.WriteXml(Path.Combine(Path.Combine(installDir, "conf"), "iTeran.xml"))
        File.WriteAllBytes(Path.Combine(Path.Combine(installDir, "mdb"), "iteran.mdb"), New Byte() {})

        RegisterProduct(ITERAN_AE_GUID, "iTERAN／AE", "MsiExec.exe /I" & ITERAN_AE_GUID)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\EVRIFEN\ITERAN")
        key.SetValue("INSTALL_DIR", installDir)
        key.SetValue("INSTALL_VERSION", ITERAN_AE_VERSION)
        key.Close()
        Return 0
    End Function

End Module
