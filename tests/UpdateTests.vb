'在本进程中调用的更新规则
Public Class UpdateTests

    Public Sub New()
        ' xUnit builds a new instance per test, so each gets a fresh Path with a PCL folder.
        Path = ClientRun.NewFolder() & "/"
        Directory.CreateDirectory(Path & "PCL")
    End Sub

    <Fact>
    Public Sub RecoveryRestoresTheBackup()
        ' PathTemp is shared state, so it is pointed at a fresh folder and put back in Finally
        ' even if an assertion fails.
        Dim Saved As String = PathTemp
        PathTemp = ClientRun.NewFolder() & "/"
        Try
            Directory.CreateDirectory(PathTemp & "Backup/mods")
            Directory.CreateDirectory(Path & "mods")
            File.WriteAllText(PathTemp & "Backup/mods/r.txt", "old")
            File.WriteAllText(Path & "mods/r.txt", "broken")
            ' Recovery is given the one backed-up path to copy back over the broken file.
            BakFileIndex = {"mods/r.txt"}
            Recovery()
            Assert.Equal("old", File.ReadAllText(Path & "mods/r.txt"))
        Finally
            PathTemp = Saved
        End Try
    End Sub

    <Fact>
    Public Sub UpdateLogSumsTheVersionsSinceTheOldOne()
        Assert.Equal("- 允许客户端在后台自动更新" & vbCrLf & vbCrLf & "修改了 2 次主页；" & vbCrLf & "修改了 2 次帮助文档；" & vbCrLf &
                     "进行了 2 项优化；" & vbCrLf & "修复了 3 个 Bug；" & vbCrLf & "详情请见完整更新日志。", GetUpdateLog(4))
    End Sub

    <Fact>
    Public Sub UpdateInfoRemoveKeepsTheHomepage()
        ' Only the line holding the update marker goes; the other lines stay in order.
        File.WriteAllLines(Path & "PCL/Custom.xaml", {"<!--Update--><local:MyCard />", "<TextBlock Text=""Home"" />", "<TextBlock Text=""End"" />"})
        UpdateInfoRemove()
        Assert.Equal({"<TextBlock Text=""Home"" />", "<TextBlock Text=""End"" />"}, File.ReadAllLines(Path & "PCL/Custom.xaml"))
    End Sub

    <Fact>
    Public Sub KillProcessEndsTheProcessesUnderThePathGiven()
        ' The copy puts the executable under Path, so KillProcess must end it within 5 seconds.
        ClientRun.Run("cp", $"/bin/sleep ""{Path}sleep""")
        Using Proc As Process = Process.Start(Path & "sleep", "60")
            KillProcess("sleep", Path)
            Assert.True(Proc.WaitForExit(5000))
        End Using
    End Sub

End Class
