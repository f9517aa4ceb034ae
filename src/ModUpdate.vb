Imports System.Net
Imports System.Threading

Public Module ModUpdate

    '最新版本
    Public LatestVerNum As Integer = 0

    '是否为最新版本
    Public Function IsLatest() As Boolean
        ' Any failure while fetching makes this report "latest", so a network error never starts
        ' an update.
        Try
            '获取最新版本
            If LatestVerNum = 0 Then
                LatestVerNum = GetLatest()
                '对比版本号
                Log($"[Update] 最新版本：{LatestVerNum}，{If(LatestVerNum <= VersionCode, "无更新", "有更新")}")
            End If
            ' An equal or older remote number counts as up to date. For example, remote 8 with
            ' VersionCode 8 returns True, and remote 9 returns False.
            If LatestVerNum <= VersionCode Then Return True
            Return False
        Catch
            '默认返回无更新
            Return True
        End Try
    End Function

    '获取最新版本号
    Public Function GetLatest() As Integer
        ' Fetches the number only while the cache is still 0, so IsLatest and Update share one
        ' download.
        Try
            '获取最新版本
            If LatestVerNum = 0 Then LatestVerNum = Val(NetGetCode("https://updates.example/PCL-Client-API/latest.txt"))
            Return LatestVerNum
        Catch ex As Exception
            Throw New Exception("获取最新版本时出错。", ex)
        End Try
    End Function

#Region "自动更新"

    '自动更新
    Public Sub Update()
        Try
            Log($"[Update] 开始更新")
            Dim LatestNumber As Integer = GetLatest()

            '重命名 .minecraft
            RenameDirectory(Path & ".minecraft", "minecraft")

            '获取更改索引
            Dim FileIndex As String = ""
            Log("[Update] 开始更新步骤 1：获取更改索引")
            ' Index files start at 7 and run up to the latest number inclusive. Their lines are
            ' joined into one list of relative paths. For example, latest 9 fetches 7.txt, 8.txt
            ' and 9.txt.
            For i As Integer = 7 To LatestNumber
                '添加文件
                FileIndex &= NetGetCode($"https://updates.example/PCL-Client-API/update/{i}.txt") & vbCrLf
            Next
            '分析更改索引
            Log("[Update] 开始更新步骤 2：分析更改")
            '创建文件缓存文件夹
            CreateDirectory(PathTemp)
            '写入更改索引
            IO.File.WriteAllText(PathTemp & "FileIndex.tmp", FileIndex)
            '读取重复的文件行并删除
            Dim index As String() = ArrayNoDouble(IO.File.ReadAllLines(PathTemp & "FileIndex.tmp"))
            ' Each entry must still resolve inside the install folder, the Backup folder and the
            ' Cache folder. An entry such as "..\x" is dropped before anything is copied or
            ' deleted.
            index = index.Where(Function(Entry) IsInsideFolder(Path, Entry) AndAlso
                                                IsInsideFolder(PathTemp & "Backup\", Entry) AndAlso
                                                IsInsideFolder(PathTemp & "Cache\", Entry)).ToArray()
            ' Recovery reads this list, so it must be set before the first file is backed up.
            BakFileIndex = index
            Log($"[Update] 更改分析已完成，共有 {index.Count} 个更改")

            '备份原版本
            Log("[Update] 开始更新步骤 3：备份原版本")
            For Each i As String In index
                ' Only files that already exist are backed up. Recovery restores those copies and
                ' leaves files that had no earlier version alone.
                If IO.File.Exists(Path & i) Then
                    '创建备份文件夹
                    CreateDirectory(GetPathFromFullPath(PathTemp & "Backup\" & i))
                    '如果有旧版的话，就先删除
                    DeleteFile(PathTemp & "Backup\" & i)
                    '复制原文件
                    IO.File.Copy(Path & i, PathTemp & "Backup\" & i)
                End If
            Next

            Log("[Update] 开始更新步骤 4：下载")
            '结束 PCL2 进程
            KillProcess("PCL", LauncherPath)
            '创建更新锁
            CreateFile(Path & "PCL\update.lock")
            Log("[Update] 所有 PCL 进程已被强制结束")
            '更新缓存文件
            Dim RNotFound As New ArrayList
            ' Only the "remaining" count is changed under Lock; this flag is written directly by
            ' the workers. The download wait checks it once every download is done.
            Dim DownloadFailed As Boolean = False
            Dim ModifiedNumber As Integer = index.Count
            ' Lets at most five downloads run at once. Each work item takes a slot before
            ' downloading and releases it in Finally.
            Dim WorkThreads As New Semaphore(5, 5)
            Dim Lock As Object = New Object
            For Each File As String In index
                Try
                    '替换地址中的斜杠
                    File = File.Replace("/", "\")
                    '删除旧的缓存文件
                    DeleteFile(PathTemp & "Cache\" & File)
                    '创建缓存文件夹
                    CreateDirectory(GetPathFromFullPath(PathTemp & "Cache\" & File))
                    ' The work item captures this iteration's File, already converted to
                    ' backslashes. The backslashes are turned back into slashes for the download
                    ' URL.
                    ThreadPool.QueueUserWorkItem(
                    Sub()
                        Try
                            WorkThreads.WaitOne()
                            Log($"[Update] 资源 {File} 下载状态：开始下载")
                            My.Computer.Network.DownloadFile("https://updates.example/PCL-Client/" & File.Replace("\", "/"), PathTemp & "Cache\" & File)
                            Log($"[Update] 资源 {File} 下载状态：完成，剩余 {ModifiedNumber}")
                        Catch wex As WebException
                            ' The 404 status is spotted in the exception text. A missing file is
                            ' not treated as a failure; it is noted as removed from the new
                            ' version.
                            If wex.ToString.Contains("(404)") Then
                                SyncLock Lock
                                    RNotFound.Add(File)
                                End SyncLock
                                Log($"[Update] 资源 {File} 下载状态：被删除，剩余 {ModifiedNumber}")
                            Else
                                DownloadFailed = True
                                Log(wex, "下载文件时出错", LogLevel.Silent, True)
                                Log($"[Update] 资源 {File} 下载状态：失败，剩余 {ModifiedNumber}")
                            End If
                        Catch ex As Exception
                            DownloadFailed = True
                            Log(ex, "下载文件时出错", LogLevel.Feedback, True)
                            Log($"[Update] 资源 {File} 下载状态：失败，剩余 {ModifiedNumber}")
                        Finally
                            ' Every queued download lowers the counter exactly once, whether it
                            ' succeeded, was missing or failed. This is what lets the wait loop
                            ' below finish.
                            SyncLock Lock
                                ModifiedNumber -= 1
                            End SyncLock
                            WorkThreads.Release()
                        End Try
                    End Sub
                    )
                Catch ex As Exception
                    Log(ex, "资源排队失败", LogLevel.Feedback, True)
                End Try
            Next
            '等待下载完成
            While ModifiedNumber > 0
                Thread.Sleep(500)
            End While
            If DownloadFailed Then Throw New Exception("部分资源下载失败")

            '开始更新文件
            Log("[Update] 开始更新步骤 5：应用更改")
            Dim NeedRestart As Boolean = False
            For Each File As String In index
                Try
                    '不处理已被删除的文件
                    If RNotFound.Contains(File) Then Continue For
                    '修改更新地址
                    File = File.Replace("/", "\")

                    '如果是自己，那么放到下一版本的本体，然后要求执行备用的 BAT 完成更新
                    If File = "Plain Craft Launcher 2.exe" Then
                        '删除旧的新版本
                        DeleteFile(Path & "New.exe")
                        '复制新版本
                        IO.File.Copy(PathTemp & "Cache\" & File, Path & "New.exe")
                        '需要重启
                        NeedRestart = True
                        Continue For
                    End If

                    '常规文件，不要进行普通复制，因为普通复制不会处理 文件夹 -> 文件 的情况
                    '删除旧版
                    DeleteFile(Path & File)
                    ' The old file is deleted first and the parent folder created. The cached copy
                    ' is then copied only if it was actually downloaded.
                    IO.Directory.CreateDirectory(GetPathFromFullPath(Path & File))
                    '复制新版
                    If IO.File.Exists(PathTemp & "Cache\" & File) Then _
                        IO.File.Copy(PathTemp & "Cache\" & File, Path & File)
                    '隐藏 PCL.exe 文件
                    If File = "PCL.exe" Then HideFile(Path & File)
                Catch ex As Exception
                    Log(ex, "应用更改失败", LogLevel.Silent, True)
                    Log("[Update] 应用更改失败，即将恢复并中止更新")
                    ' Any failure while applying puts the backed-up files back and ends the
                    ' program with a failure code. The remaining files are not processed.
                    Recovery()
                    EndProgram(ExitCode.Fail)
                End Try
            Next
            '删除新版本中已被移除的文件
            For Each FileRemoved As String In RNotFound
                FileRemoved = FileRemoved.Replace("/", "\")
                ' Files that the server answered with 404 are removed from the install folder
                ' after the new files are in place.
                If IO.File.Exists(Path & FileRemoved) Then IO.File.Delete(Path & FileRemoved)
            Next

            ' The batch file waits one second so this process can exit. It then deletes the
            ' running executable and renames New.exe to that executable's file name.
            If NeedRestart Then
                '生成 BAT 文件以拷贝更新
                IO.File.WriteAllText(Path & "Apply.bat", "@echo off" & vbCrLf &
                     "timeout /t 1" & vbCrLf &
                     $"del ""{PathWithName}"" /f /q" & vbCrLf &
                     $"ren ""{Path}New.exe"" ""{GetFileNameFromPath(PathWithName)}""" & vbCrLf &
                     "exit")
                Log("[Update] 需要使用 bat 程序应用更改，即将提前结束更新")
            End If
            '删除更新锁，但不删除文件夹与缓存
            If IO.File.Exists(Path & "PCL\update.lock") Then IO.File.Delete(Path & "PCL\update.lock")
            '使用 BAT 程序覆盖文件
            If NeedRestart Then ShellBack(Path & "Apply.bat", "", True)
            '退出
            EndProgram(ExitCode.Success)
        Catch ex As Exception
            Log(ex, "更新时出错", LogLevel.Feedback, True)
            Log("[Update] 更新失败，即将恢复并中止更新")
            Recovery()
        End Try
        Log("[Update] 更新已完成，即将退出程序")
        EndProgram(ExitCode.Success)
    End Sub

    '判断相对路径拼接到文件夹后是否仍位于该文件夹内
    Private Function IsInsideFolder(BaseFolder As String, RelativePath As String) As Boolean
        Try
            ' Slashes are normalised, trailing separators trimmed and exactly one added back. For
            ' example, base "C:\A" becomes "C:\A\", so "C:\AB\f" is not counted as inside.
            Dim BaseFull As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(BaseFolder), ".", BaseFolder).Replace("\", "/")).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
            ' GetFullPath resolves ".." segments, so the prefix check sees where the joined path
            ' really points.
            Dim TargetFull As String = IO.Path.GetFullPath((BaseFolder & RelativePath).Replace("\", "/"))
            Return TargetFull.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase)
        Catch
            ' Any path GetFullPath rejects, such as one with invalid characters, is treated as
            ' outside.
            Return False
        End Try
    End Function

    '恢复之前所作的更改
    Public Sub Recovery()
        Try
            ShowNotice("Pixel World 客户端", "更新失败！正在撤销更改...")
            '删除更新锁
            DeleteFile(Path & "PCL\update.lock")
            ' Only entries that have a copy in Backup are put back. Each one deletes the current
            ' file first and then copies the backup over it.
            For Each i As String In BakFileIndex
                '恢复原版本
                If IO.File.Exists(PathTemp & "Backup\" & i) Then
                    '创建文件夹
                    IO.Directory.CreateDirectory(GetPathFromFullPath(Path & i))
                    '如果有旧版的话，就先删除
                    If IO.File.Exists(Path & i) Then IO.File.Delete(Path & i)
                    '复制原文件
                    IO.File.Copy(PathTemp & "Backup\" & i, Path & i)
                End If
            Next
        Catch
            ' A second failure during restore is only logged, so Recovery never throws to its
            ' caller.
            Log($"[Update] 恢复更改时再次出错，即将中止更新")
        End Try
    End Sub

    '获取更新日志
    Public Function GetUpdateLog(ByVal OldVer As Integer) As String
        Dim Index As Integer = 0
        Dim Help As Integer = 0
        Dim NewFeatures As New ArrayList
        Dim Optimize As Integer = 0
        Dim Bug As Integer = 0
        ' Adds up the changes of every version from OldVer through VersionCode inclusive. Only
        ' versions 4 to 8 add anything.
        For i As Integer = OldVer To VersionCode
            Select Case i
                ' For example, OldVer 7 with VersionCode 8 gives three new features, 2 homepage
                ' changes, 1 help change, 3 optimisations and 8 bug fixes.
                Case 4
                    Index += 1
                    Help += 0
                    NewFeatures.Add("允许客户端在后台自动更新")
                    Optimize += 0
                    Bug += 1

                Case 5
                    Index += 1
                    Help += 2
                    Optimize += 2
                    Bug += 1

                Case 6
                    Index += 0
                    Help += 0
                    Optimize += 0
                    Bug += 1

                Case 7
                    Index += 0
                    Help += 1
                    NewFeatures.Add("自动更新前，在右下角弹出通知")
                    NewFeatures.Add("更新后进行提示，并弹出更新日志")
                    Optimize += 1
                    Bug += 2
                Case 8
                    Index += 2
                    Help += 0
                    NewFeatures.Add("首次启动客户端时，弹出欢迎对话框")
                    Optimize += 2
                    Bug += 6
                Case 9
                    Continue For
            End Select
        Next
        Dim Text As New System.Text.StringBuilder()
        ' New features come first as "- " lines, then a blank line, then one line per non-zero
        ' counter.
        For Each Feature In NewFeatures
            Text.Append($"- ")
            Text.Append(Feature)
            Text.Append(vbCrLf)
        Next
        Text.Append(vbCrLf)
        If Index <> 0 Then Text.Append($"修改了 {Index} 次主页；{vbCrLf}")
        If Help <> 0 Then Text.Append($"修改了 {Help} 次帮助文档；{vbCrLf}")
        If Optimize <> 0 Then Text.Append($"进行了 {Optimize} 项优化；{vbCrLf}")
        If Bug <> 0 Then Text.Append($"修复了 {Bug} 个 Bug；{vbCrLf}")
        Text.Append("详情请见完整更新日志。")
        Return Text.ToString()
    End Function

#End Region

End Module
