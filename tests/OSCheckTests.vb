<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class OSCheckTests

    ' Stands in the Windows version through Mono's private Environment.os for the check alone.
    Private Shared Function CheckAs(ByVal os As OperatingSystem, ByVal check As ClsConfirm) As Integer
        Application.DoEvents()
        ' Swaps in the given OperatingSystem through Environment's private os field, and the
        ' Finally puts the real value back so later checks see this host again.
        Dim field As Reflection.FieldInfo = GetType(Environment).GetField("os", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim real As Object = field.GetValue(Nothing)
        field.SetValue(Nothing, os)
        Try
            Return check.installOSCheck()
        Finally
            field.SetValue(Nothing, real)
        End Try
    End Function

    <Fact>
    Public Sub ThisHostIsUnsupportedAndWindows10IsSupported()
        Dim check As New ClsConfirm
        ' On this host installOSCheck gives 9 and leaves OSID at 0; a Windows 10 version gives 0
        ' and sets OSID to 10.
        Assert.Equal(9, check.installOSCheck())
        Assert.Equal(0, Common.OSID)

        Assert.Equal(0, CheckAs(New OperatingSystem(PlatformID.Win32NT, New Version(10, 0)), check))
        Assert.Equal(10, Common.OSID)
    End Sub

    <Fact>
    Public Sub VistaWithoutServicePackNamesTheMissingSP1()
        Dim check As New ClsConfirm
        ' Vista, version 6.0 with no service pack, gives 1 and sets OSID to 3, and ErrMsg names
        ' the missing Service Pack 1.
        Assert.Equal(1, CheckAs(New OperatingSystem(PlatformID.Win32NT, New Version(6, 0)), check))
        Assert.Equal(3, Common.OSID)
        Assert.Contains("Service Pack 1", check.ErrMsg)
    End Sub

End Class
