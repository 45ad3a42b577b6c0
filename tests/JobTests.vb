Public Class JobTests

    <Fact>
    Public Sub FreshInstallRegistersThePrerequisitesAndTheApplication()
        Dim machine As New Machine
        Using person As New Person
            Dim run As MainSteps.Run = MainSteps.RunAfterOSCheck(machine.Media)
            Assert.Equal(1, run.Situation)
            Assert.Equal(0, run.Code)
            Assert.Empty(person.Messages)
        End Using
        Assert.Equal(393295, machine.Value("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release"))
        Assert.Contains("Crystal Reports Basic Runtime for Visual Studio 2008", machine.Products())
        Assert.Contains("iTERAN／AE", machine.Products())
        Assert.True(Directory.Exists(Path.Combine(machine.ProgramFiles, "iTERAN")))
    End Sub

End Class
