Imports System.Threading

'客户端的任务：启动 PCL、更新卡片与剪贴板选择、更新
Public Class ClientTests

    <Fact>
    Public Sub StartDownloadsAndStartsPCLWithNoUpdate()
        ' Latest version 6 with no indexes: the log must report no update and the homepage must
        ' gain no card.
        ClientRun.Serve(6, {})
        Using Client As New ClientRun
            Directory.CreateDirectory(Client.Folder & "minecraft")
            Client.Start()
            ' ClientRun copies no PCL.exe, so its presence here, with the missing-file toast
            ' below, shows the client fetched it.
            Assert.True(File.Exists(Client.Folder & "PCL.exe"))
            Assert.True(Directory.Exists(Client.Folder & ".minecraft"))
            Assert.DoesNotContain("<!--Update-->", File.ReadAllText(Client.Folder & "PCL/Custom.xaml"))
            Client.ClosePCL()
            ' Output is complete only after this wait, which is why the toast is checked
            ' afterwards.
            Assert.Equal(0, Client.WaitExit())
            Assert.Contains("找不到 PCL 文件", Client.Output())
            Assert.Contains("[Update] 最新版本：6，无更新", Client.Log())
            Assert.Contains("[Launcher] PCL 已退出", Client.Log())
        End Using
    End Sub

    <Fact>
    Public Sub SkipChoiceIsStoredAndTheCardRemovedOnTheNextStart()
        ' A skipped version of 0 lets the served version 7 be offered.
        WriteReg("SystemSkippedVersion", "0")
        ClientRun.Serve(7, {"mods/a.txt"})
        Using Client As New ClientRun
            Client.Start()
            Dim Codes As String() = Client.Codes()
            Assert.Equal(3, Codes.Distinct.Count)
            ' Clipboard text that is not one of the codes must raise no dialog within 1.5 seconds.
            ClientRun.SetClip("no code")
            Thread.Sleep(1500)
            Assert.Empty(ClientRun.Windows("^OK$"))
            ' The third code is the skip choice: after OK, version 7 is stored as skipped.
            ClientRun.SetClip(Codes(2))
            ClientRun.Answer("OK")
            Assert.Equal("7", ReadReg("SystemSkippedVersion"))
            Client.ClosePCL()
            Assert.Equal(0, Client.WaitExit())

            ' A second start in the same folder must leave the card off the homepage.
            Client.Start()
            Assert.Empty(Client.Codes())
            Client.ClosePCL()
            Assert.Equal(0, Client.WaitExit())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateWhenClosedRunsOncePCLIsClosed()
        WriteReg("SystemSkippedVersion", "0")
        ' Server paths under PCL-Client/ hold the new content for the same relative path in the
        ' client folder.
        ClientRun.Serve(7, {"mods/a.txt"}, "PCL-Client/mods/a.txt", "new")
        Using Client As New ClientRun
            Directory.CreateDirectory(Client.Folder & "mods")
            File.WriteAllText(Client.Folder & "mods/a.txt", "old")
            Client.Start()
            ' The first code defers the update; while PCL runs the file must stay old, and only
            ' after it closes is it replaced.
            ClientRun.SetClip(Client.Codes()(0))
            ClientRun.Answer("OK")
            Thread.Sleep(1000)
            Assert.Equal("old", File.ReadAllText(Client.Folder & "mods/a.txt"))
            Client.ClosePCL()
            Assert.Equal(0, Client.WaitExit())
            Assert.Equal("new", File.ReadAllText(Client.Folder & "mods/a.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateNowAppliesTheChangesOfEveryIndex()
        WriteReg("SystemSkippedVersion", "0")
        ' Versions 7 and 8 list five paths; 3 changes are expected, which fits mods/a.txt counting
        ' once and ../escape.txt, which leads outside the client folder, being left out.
        ClientRun.Serve(8, {"mods/a.txt" & vbLf & "removed.txt" & vbLf & "../escape.txt", "mods/a.txt" & vbLf & "config/new.txt"},
                        "PCL-Client/mods/a.txt", "new", "PCL-Client/config/new.txt", "added", "escape.txt", "outside")
        Using Client As New ClientRun
            Directory.CreateDirectory(Client.Folder & "mods")
            File.WriteAllText(Client.Folder & "mods/a.txt", "old")
            File.WriteAllText(Client.Folder & "removed.txt", "gone")
            Client.Start()
            ' The second code updates at once: the client exits on its own, with no ClosePCL.
            ClientRun.SetClip(Client.Codes()(1))
            ClientRun.Answer("OK")
            Assert.Equal(0, Client.WaitExit())
            Assert.Contains("共有 3 个更改", Client.Log())
            Assert.Equal("new", File.ReadAllText(Client.Folder & "mods/a.txt"))
            Assert.Equal("added", File.ReadAllText(Client.Folder & "config/new.txt"))
            ' removed.txt is listed but not served, so it is deleted; the old mods/a.txt is kept
            ' in the backup under the client's temp folder.
            Assert.False(File.Exists(Client.Folder & "removed.txt"))
            Assert.False(File.Exists(Client.Folder & "../escape.txt"))
            Assert.False(File.Exists(Client.Folder & "Apply.bat"))
            Assert.Equal("old", File.ReadAllText(Client.Temp & "Pixel/Client/Backup/mods/a.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateIsAbortedAndRestoredWhenAFileFails()
        WriteReg("SystemSkippedVersion", "0")
        '下载失败：缓存中留有同名的文件夹
        ClientRun.Serve(7, {"conf" & vbLf & "removed.txt"}, "PCL-Client/conf", "new")
        Using Client As New ClientRun
            File.WriteAllText(Client.Folder & "conf", "old")
            File.WriteAllText(Client.Folder & "removed.txt", "kept")
            ' A folder named conf in the cache blocks the download of conf, and answering No to
            ' the following dialog ends the update with both files as they were.
            Directory.CreateDirectory(Client.Temp & "Pixel/Client/Cache/conf")
            Client.Start()
            ClientRun.SetClip(Client.Codes()(1))
            ClientRun.Answer("OK")
            ClientRun.Answer("No")
            Client.WaitExit()
            Assert.Equal("old", File.ReadAllText(Client.Folder & "conf"))
            Assert.True(File.Exists(Client.Folder & "removed.txt"))
        End Using
        '应用失败：文件夹所在处是文件
        ClientRun.Serve(7, {"config/a.txt" & vbLf & "mods/a.txt" & vbLf & "removed.txt"}, "PCL-Client/config/a.txt", "new", "PCL-Client/mods/a.txt", "new")
        Using Client As New ClientRun
            ' config is a file where config/a.txt needs a folder, so applying fails with exit code
            ' 2, and mods/a.txt and removed.txt are left or put back as before.
            File.WriteAllText(Client.Folder & "config", "old")
            Directory.CreateDirectory(Client.Folder & "mods")
            File.WriteAllText(Client.Folder & "mods/a.txt", "old")
            File.WriteAllText(Client.Folder & "removed.txt", "kept")
            Client.Start()
            ClientRun.SetClip(Client.Codes()(1))
            ClientRun.Answer("OK")
            Assert.Equal(2, Client.WaitExit())
            Assert.Equal("old", File.ReadAllText(Client.Folder & "mods/a.txt"))
            Assert.True(File.Exists(Client.Folder & "removed.txt"))
        End Using
    End Sub

End Class
