Imports DorveZa

Public Class LauncherTests
    <Fact>
    Public Sub LaunchPassesEachArgumentInItsPlace()
        Dim Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        Dim Launcher As New clsLauncher With {.FennotraPvxPath = StubsFolder(), .FennotraINIPath = "/etc/app.ini\",
            .WorkingDirectory = Work, .FennotraAppName = "My""App", .FennotraUser = "usr", .UserPwd = "", .Argument = "opt",
            .WaitForExit = True}
        Launcher.Launch()
        ' The expected list shows the trailing backslash dropped from the INI path, the quote
        ' dropped from the app name, and the empty password kept as its own empty entry in sixth
        ' place.
        Assert.Equal({"-MN", "/etc/app.ini", "MyApp", "-arg", "usr", "", "opt"}, File.ReadAllLines(Path.Combine(Work, "SbbWin.args")))
    End Sub
End Class
