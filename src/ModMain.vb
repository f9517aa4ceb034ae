Imports Microsoft.Toolkit.Uwp.Notifications
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text
Imports System.Web
Imports System.Threading

Partial Public Module ModMain

#Region "全局变量"
    ''' <summary>
    ''' Constant version values that LogInit writes into the first lines of every new log file.
    ''' </summary>
    Public Const VersionCode As Integer = 6
    Public Const VersionName As String = "1.2.7"
    Public Const LauncherName As String = "PCL.exe"
    ''' <summary>
    ''' Application base folder. Every path below is built by appending directly to it, so those
    ''' paths assume it ends with a separator.
    ''' </summary>
    Public Path As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
    ''' <summary>
    ''' Full path of the running executable, built as the base folder followed by the application
    ''' name.
    ''' </summary>
    Public PathWithName As String = Path & AppDomain.CurrentDomain.SetupInformation.ApplicationName
    ''' <summary>
    ''' Per-user temporary folder for this client, under the system temp path.
    ''' </summary>
    Public PathTemp As String = System.IO.Path.GetTempPath & "Pixel\Client\"
    ''' <summary>
    ''' Expected location of the PCL executable, right beside this program. StartProgram downloads
    ''' it here when it is missing.
    ''' </summary>
    Public LauncherPath As String = Path & LauncherName
    ''' <summary>
    ''' Set elsewhere once the launcher has ended. WaitForClip returns "" when it sees this, and the
    ''' update-watch loop in StartUpdateWatch stops on it.
    ''' </summary>
    Public LauncherEnded As Boolean = False
    ''' <summary>
    ''' Read only after the update-watch loop ends, to choose between running ModUpdate.Update and
    ''' simply exiting with Success.
    ''' </summary>
    Public CanUpdate As Boolean = False
    ''' <summary>
    ''' The main form instance, created when the module is first initialised.
    ''' </summary>
    Public FrmMain As New FormMain()
#End Region

#Region "结束程序"
    ''' <summary>
    ''' Process return values. EndProgram logs the name and passes the numeric value to
    ''' Environment.Exit.
    ''' </summary>
    Public Enum ExitCode
        Success = 0
        Exception = 1
        Fail = 2
    End Enum

    ''' <summary>
    ''' Logs the exit code by its enum name, then ends the whole process with that code.
    ''' </summary>
    Public Sub EndProgram(ByVal exitCode As ExitCode)
        Log("[System] 程序已退出，返回值：" & GetStringFromEnum(exitCode))
        Environment.Exit(exitCode)
    End Sub

    ''' <summary>
    ''' Kills the current process outright, so the End statement after Kill is normally never
    ''' reached.
    ''' </summary>
    Public Sub EndForce()
        Log("[System] 程序已强制退出")
        Process.GetCurrentProcess.Kill()
        End
    End Sub
#End Region

#Region "获取UUID"
    ''' <summary>
    ''' Counter behind GetUUID. It starts at 0, so the first id handed out is 1.
    ''' </summary>
    Private uuid As Long = 0
    ''' <summary>
    ''' Returns 1, 2, 3, … on successive calls. The thread helpers append it to thread names, e.g.
    ''' "UpdateWatcher #3".
    ''' </summary>
    Public Function GetUUID() As Long
        uuid += 1
        Return uuid
    End Function
#End Region

    ''' <summary>
    ''' Shared lock object so that log lines written from several threads don't interleave in
    ''' Client1.log.
    ''' </summary>
    Private LogLock As New Object

    ''' <summary>
    ''' One shared generator used by RandomInteger for the update codes.
    ''' </summary>
    Private ReadOnly Random As New Random
    Public LauncherStartTime As Date

#Region "获取时间"
    ''' <summary>
    ''' Time stamp with milliseconds, used as the prefix of every log line.
    ''' </summary>
    Public Function GetTime() As String
        Return DateTime.Now.ToString("HH:mm:ss.fff")
    End Function
#End Region

#Region "判断是否获得管理员权限"
    ''' <summary>
    ''' True when the current Windows identity is in the built-in Administrators role.
    ''' </summary>
    Public Function IsAdmin() As Boolean
        Dim identity As WindowsIdentity
        identity = WindowsIdentity.GetCurrent()
        Dim principal As WindowsPrincipal
        principal = New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function
#End Region

#Region "关闭进程"
    ''' <summary>
    ''' Kills every process with the given name whose executable path starts with exePath. With the
    ''' default "" every process of that name matches, because every string starts with "".
    ''' </summary>
    Public Sub KillProcess(ByVal ProcessName As String, Optional ByVal exePath As String = "")
        For Each proc As Process In Process.GetProcessesByName(ProcessName)
            If proc.MainModule.FileName.StartsWith(exePath) Then proc.Kill()
        Next
    End Sub
#End Region

#Region "更新"
    ''' <summary>
    ''' The three codes last generated by StartPCL. StartUpdateWatch compares clipboard text against
    ''' them to tell which update button was pressed.
    ''' </summary>
    Private UpdateInt1, UpdateInt2, UpdateInt3 As Integer

    ''' <summary>
    ''' Inserts a single-line update card at the top of Custom.xaml, tagged with the
    ''' &lt;!--Update--&gt; marker. Each button's EventData is one of the three codes, so pressing a
    ''' button copies that code to the clipboard.
    ''' </summary>
    Public Sub UpdateInfoAdd(ByVal int1 As Integer, ByVal int2 As Integer, ByVal int3 As Integer)
        Log("[Homepage] 添加更新提示")
        ' If a card is already present, UpdateInfoRemove strips it and the loop reads the file
        ' again. The new card is therefore written only once no marked line remains, which leaves
        ' at most one card in the file.
        Do
            Dim all As String = File.ReadAllText(Path & "PCL\Custom.xaml")
            If all.Contains("<!--Update-->") = False Then
                ' The card is prepended with a line break after it, so the whole card sits on one
                ' line that carries the marker. That lets UpdateInfoRemove delete it line by line.
                File.WriteAllText(Path & "PCL\Custom.xaml", String.Format("<!--Update--><local:MyCard Title=""更新提示"" Margin=""0,0,0,15""><StackPanel Margin=""25,40,23,15""><TextBlock Margin=""0,0,0,4"" TextWrapping=""Wrap"" Text=""客户端有新版本。"" /><StackPanel Orientation=""Horizontal"" HorizontalAlignment=""Center""><local:MyButton Margin=""5,3,0,10"" Width=""120"" Height=""35"" HorizontalAlignment=""Left"" Padding=""13,0,13,0"" ColorType=""Highlight"" Text=""关闭时更新"" EventType=""复制文本"" EventData=""{0}"" ToolTip=""关闭客户端后更新"" /><local:MyButton Margin=""5,3,0,10"" Width=""120"" Height=""35"" HorizontalAlignment=""Left"" Padding=""13,0,13,0"" Text=""立刻更新"" EventType=""复制文本"" EventData=""{1}"" ToolTip=""现在立刻更新"" /><local:MyButton Margin=""5,3,0,10"" Width=""120"" Height=""35"" HorizontalAlignment=""Left"" Padding=""13,0,13,0"" Text=""跳过该版本"" EventType=""复制文本"" EventData=""{2}"" /></StackPanel></StackPanel></local:MyCard>", int1, int2, int3) & vbCrLf & all)
                Log("[Homepage] 当前没有更新提示，已添加")
                Exit Do
            Else
                UpdateInfoRemove()
                Log("[Homepage] 当前已有更新提示")
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Deletes every line of Custom.xaml that contains the &lt;!--Update--&gt; marker, leaving the
    ''' other lines in their original order.
    ''' </summary>
    Public Sub UpdateInfoRemove()
        Log("[Homepage] 删除更新提示")
        Dim _Custom As String() = File.ReadAllLines(Path & "PCL\Custom.xaml")
        ' Walks backwards through the lines. Each hit rebuilds the array without any line equal to
        ' the marked one, so duplicate copies of that line go at once.
        For i = _Custom.Length - 1 To 0 Step -1
            If _Custom(i).Contains("<!--Update-->") Then
                _Custom = _Custom.Where(Function(s) s <> _Custom(i)).ToArray()
            End If
        Next
        File.WriteAllLines(Path & "PCL\Custom.xaml", _Custom)
    End Sub
#End Region

#Region "启动 PCL"
    ''' <summary>
    ''' Entry path for starting PCL. Any failure, including one rethrown by StartPCL, ends up in the
    ''' Crash log level, which shows a dialog and then exits.
    ''' </summary>
    Public Sub StartProgram()
        Try
            ' A folder named "minecraft" is renamed to ".minecraft". RenameDirectory first deletes
            ' any existing ".minecraft", so the renamed folder replaces it.
            If Directory.Exists(Path & "minecraft") Then
                RenameDirectory(Path & "minecraft", ".minecraft")
            End If
            If File.Exists(LauncherPath) Then
                StartPCL()
            Else
                Log("[Launcher] 未找到 PCL 文件")
                ShowNotice("找不到 PCL 文件", "正在下载 PCL，请勿重复开启客户端！")
                ' The download runs synchronously on this thread. StartPCL is reached only after
                ' the file has been fully written.
                My.Computer.Network.DownloadFile("https://launcher.example/PCL-Client/PCL.exe", LauncherPath)
                Log("[Launcher] PCL 下载完成")
                StartPCL()
            End If
        Catch ex As Exception
            Log(ex, "启动 PCL 时出错", LogLevel.Crash)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the PCL executable, decides whether to offer an update, and starts the LauncherWatcher
    ''' thread. Errors are wrapped and rethrown so that StartProgram reports them.
    ''' </summary>
    Public Sub StartPCL()
        Try
            If File.Exists(LauncherPath) = False Then
                Throw New FileNotFoundException("找不到 PCL 文件", LauncherPath)
            End If
            ' IsHidden throws when the file is missing, which is why existence is checked first.
            If IsHidden(LauncherPath) = False Then
                HideFile(LauncherPath)
            End If
            ' An update is offered only when ModUpdate reports a newer version that is also above
            ' the version stored in the registry as skipped. "0" is the default when nothing has
            ' been skipped yet.
            Dim NeedUpdate As Boolean = Not ModUpdate.IsLatest() AndAlso ModUpdate.GetLatest() > Val(ReadReg("SystemSkippedVersion", "0"))
            If NeedUpdate Then
                ' Draws three 9-digit codes until all three differ. This way a given clipboard
                ' value maps to exactly one button choice.
                Do
                    UpdateInt1 = RandomInteger(100000000, 999999999)
                    UpdateInt2 = RandomInteger(100000000, 999999999)
                    UpdateInt3 = RandomInteger(100000000, 999999999)
                    If UpdateInt1 <> UpdateInt2 AndAlso UpdateInt1 <> UpdateInt3 AndAlso UpdateInt2 <> UpdateInt3 Then Exit Do
                Loop
                UpdateInfoAdd(UpdateInt1, UpdateInt2, UpdateInt3)
                ModMain.StartUpdateWatch()
            Else
                ' With no update to offer, any card left in Custom.xaml from an earlier run is
                ' removed.
                UpdateInfoRemove()
            End If
            ModMain.RunInNewThread(AddressOf ModMain.LauncherWatcher, "LauncherWatcher", ThreadPriority.Normal)
        Catch ex As Exception
            Throw New Exception("启动 PCL 时出错", ex)
        End Try
    End Sub

#End Region

#Region "更新监控"
    ''' <summary>
    ''' Runs on an STA thread because the Windows Forms clipboard used by GetClipboard needs one.
    ''' The loop blocks in WaitForClip until the clipboard changes or the launcher ends.
    ''' </summary>
    Public Sub StartUpdateWatch()
        RunInStaThread(
            Sub()
                Dim UpdateWhenClosed As Boolean = False
                Dim ClipText As String = ""
                Dim Choice As Integer = 0
                ' Each pass reads one clipboard change. When the launcher ends, WaitForClip
                ' returns "", which matches no code, and the loop then exits.
                Do Until LauncherEnded
                    ClipText = WaitForClip()
                    ' Codes map to choices: UpdateInt1 means update after close, UpdateInt2 means
                    ' update now, and UpdateInt3 means skip. Any other clipboard text gives 0 and
                    ' is ignored.
                    If ClipText = CStr(UpdateInt1) Then
                        Choice = 1
                    ElseIf ClipText = CStr(UpdateInt2) Then
                        Choice = 2
                    ElseIf ClipText = CStr(UpdateInt3) Then
                        Choice = 3
                    Else
                        Choice = 0
                    End If
                    If Choice <> 0 Then
                        Log(String.Format("[Homepage] 剪贴板返回：{0} ({1})", ClipText, Choice))
                        Select Case Choice
                            Case 1
                                ' Only sets a flag. The loop keeps watching until LauncherEnded,
                                ' and the flag is acted on afterwards.
                                UpdateWhenClosed = True
                                MsgBox("将在客户端关闭后更新。", MsgBoxStyle.OkOnly, "提示")
                            Case 2
                                MsgBox("已开始更新！", MsgBoxStyle.OkOnly, "提示")
                                ModUpdate.Update()
                                Exit Do
                            Case 3
                                ' Stores the latest version number as skipped, so the comparison
                                ' in StartPCL stops offering it on later starts.
                                WriteReg("SystemSkippedVersion", ModUpdate.LatestVerNum)
                                MsgBox("已跳过该版本。", MsgBoxStyle.OkOnly, "提示")
                        End Select
                    End If
                    ' WaitForClip compares against a snapshot taken on entry. Copying the same
                    ' code twice in a row therefore registers only once, because the clipboard
                    ' text does not change between the two copies.
                    Thread.Sleep(100)
                Loop
                ' Reached once the launcher has ended or an immediate update has started. The
                ' close-time update runs only when the flag was set and CanUpdate allows it,
                ' otherwise the program exits with Success.
                If UpdateWhenClosed Then
                    If CanUpdate Then
                        ModUpdate.Update()
                    Else
                        EndProgram(ExitCode.Success)
                    End If
                End If
            End Sub, "UpdateWatcher", ThreadPriority.Normal)
    End Sub
#End Region

#Region "执行文件"
    ''' <summary>
    ''' Starts a process with the default start settings and returns it. When wait is True, the call
    ''' returns only after the process exits. Start failures are wrapped with a generic message.
    ''' </summary>
    Public Function Shell(ByVal filePath As String, Optional ByVal args As String = "", Optional ByVal wait As Boolean = False) As Process
        Try
            Log(String.Format("[System] 执行外部命令：""{0}"" {1}", filePath, args))
            Dim p As New Process
            p.StartInfo.FileName = filePath
            p.StartInfo.Arguments = args
            p.Start()
            If wait = True Then
                p.WaitForExit()
            End If
            Return p
        Catch ex As Exception
            Throw New Exception("运行程序出错", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as Shell, but asks for no window and a minimized window style, for commands run in the
    ''' background.
    ''' </summary>
    Public Function ShellBack(ByVal filePath As String, Optional ByVal args As String = "", Optional ByVal wait As Boolean = False) As Process
        Try
            Log(String.Format("[System] 后台执行外部命令：""{0}"" {1}", filePath, args))
            Dim p As New Process
            p.StartInfo.FileName = filePath
            p.StartInfo.Arguments = args
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            p.Start()
            If wait = True Then
                p.WaitForExit()
            End If
            Return p
        Catch ex As Exception
            Throw New Exception("后台运行程序出错", ex)
        End Try
    End Function
#End Region

#Region "线程"
    ''' <summary>
    ''' Wraps the action so that interrupt and abort exceptions end the thread silently. Any other
    ''' exception is logged at Feedback level, which shows a dialog offering to open the feedback
    ''' page.
    ''' </summary>
    Public Function RunInNewThread(ByVal [Action] As System.Action, ByVal Name As String, Optional ByVal Priority As ThreadPriority = ThreadPriority.Normal) As Thread
        Dim uuid As Long = GetUUID()
        Dim newThread As New Thread(Sub()
                                        Try
                                            [Action]()
                                        Catch ex As ThreadInterruptedException

                                        Catch ex As ThreadAbortException

                                        Catch ex As Exception
                                            Log(ex, String.Format("线程执行失败 ({0})", Name), LogLevel.Feedback)
                                        End Try
                                    End Sub) With {.Name = Name & " #" & uuid, .Priority = Priority}
        newThread.Start()
        Log(String.Format("[Thread] 线程 {0} ({1}) 已开始运行", Name, uuid))
        Return newThread
    End Function

    ''' <summary>
    ''' Same wrapping as RunInNewThread, but the apartment state is set to STA. That setting has to
    ''' happen before Start to take effect.
    ''' </summary>
    Public Function RunInStaThread(ByVal [Action] As System.Action, ByVal Name As String, Optional ByVal Priority As ThreadPriority = ThreadPriority.Normal) As Thread
        Dim uuid As Long = GetUUID()
        Dim newThread As New Thread(Sub()
                                        Try
                                            [Action]()
                                        Catch ex As ThreadInterruptedException

                                        Catch ex As ThreadAbortException

                                        Catch ex As Exception
                                            Log(ex, String.Format("线程执行失败 ({0})", Name), LogLevel.Feedback)
                                        End Try
                                    End Sub) With {.Name = Name & " #" & uuid, .Priority = Priority}
        newThread.TrySetApartmentState(ApartmentState.STA)
        newThread.Start()
        Log(String.Format("[Thread] STA 线程 {0} ({1}) 已开始运行", Name, uuid))
        Return newThread
    End Function
#End Region

#Region "发送通知"
    ''' <summary>
    ''' Shows a Windows toast with the title and content as two text lines, using background
    ''' activation. Failures are rethrown wrapped.
    ''' </summary>
    Public Sub ShowNotice(ByVal title As String, ByVal content As String)
        Try
            Dim builder = New ToastContentBuilder()
            builder.AddText(title)
            builder.AddText(content)
            builder.SetBackgroundActivation()
            builder.Show()
        Catch ex As Exception
            Throw New Exception("发送通知出错。", ex)
        End Try
    End Sub
#End Region

#Region "剪贴板"
    ''' <summary>
    ''' Sets the clipboard text on a separate thread. If the clipboard is busy, it retries up to 5
    ''' more times, 20 ms apart, before showing a message box. A successful set reaches Exit Do
    ''' directly.
    ''' </summary>
    Public Sub SetClipboard(ByVal Text As String)
        RunInNewThread(Sub()
                           Dim failCount = 0
                           Do
                               Try
                                   ' The clipboard is cleared first, so no earlier content in
                                   ' other formats remains next to the new text.
                                   My.Computer.Clipboard.Clear()
                                   My.Computer.Clipboard.SetText(Text)
                               Catch ex As Exception
                                   failCount += 1
                                   If failCount <= 5 Then
                                       Thread.Sleep(20)
                                       Continue Do
                                   Else
                                       Log(ex, "可能由于剪贴板被其他程序占用，文本复制失败", LogLevel.Msgbox)
                                   End If
                               End Try
                               Exit Do
                           Loop
                       End Sub, "ClipboardSet")
    End Sub

    ''' <summary>
    ''' Returns the clipboard text, or "" when the clipboard holds no text.
    ''' </summary>
    Public Function GetClipboard() As String
        Dim Text As String = ""
        If My.Computer.Clipboard.ContainsText Then
            Text = My.Computer.Clipboard.GetText
        End If
        Return Text
    End Function

    ''' <summary>
    ''' Blocks until the clipboard text differs from its value at entry, checking every 500 ms, and
    ''' returns the new text. Returns "" as soon as LauncherEnded is set.
    ''' </summary>
    Public Function WaitForClip() As String
        Dim Text As String = GetClipboard()
        Do
            If LauncherEnded Then Return ""
            If GetClipboard() <> Text Then
                Return GetClipboard()
            End If
            Thread.Sleep(500)
        Loop
    End Function
#End Region

#Region "获取异常具体信息"
    ''' <summary>
    ''' Builds a readable report from an exception chain: the distinct messages joined with "Caused
    ''' by:", filtered stack lines, the innermost type name, and, for recognised causes, a hint
    ''' placed first.
    ''' </summary>
    Public Function GetExceptionDetail(ByVal Ex As Exception, Optional ByVal ShowAllTrace As Boolean = False) As String
        '获取错误最内层原因
        If Ex Is Nothing Then Return "无可用错误信息！"
        ' The innermost exception decides the hint and the type line, since it is usually the real
        ' cause behind wrapped exceptions.
        Dim InnestEx = Ex
        Do Until InnestEx.InnerException Is Nothing
            InnestEx = InnestEx.InnerException
        Loop
        '获取所有 Message 与 StackTrace
        Dim MsgList As New List(Of String)
        Dim TraceList As New List(Of String)
        Do Until Ex Is Nothing
            ' Normalises line breaks: CRLF and LF first become CR, doubled CRs collapse to one,
            ' and every CR then becomes CRLF. Messages from different sources then print alike.
            MsgList.Add(Ex.Message.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).Replace(vbCr & vbCr, vbCr).Replace(vbCr, vbCrLf))
            If Ex.StackTrace IsNot Nothing Then
                For Each TraceEntry In Ex.StackTrace.Split(vbCrLf)
                    ' Unless ShowAllTrace is set, only frames whose text contains "main" in any
                    ' case are kept. The Replace calls strip any CR or LF left in each entry after
                    ' the split.
                    If ShowAllTrace OrElse TraceEntry.ToLower.Contains("main") Then
                        TraceList.Add(TraceEntry.Replace(vbCr, String.Empty).Replace(vbLf, String.Empty))
                    End If
                Next
            End If
            Ex = Ex.InnerException
        Loop
        ' Distinct drops repeated messages, e.g. when a wrapper reuses its inner exception's text,
        ' and keeps the first occurrence of each.
        MsgList = MsgList.Distinct.ToList
        Dim MsgText As String = Join(MsgList, vbCrLf & "Caused by: ")
        Dim TraceText As String = If(TraceList.Count > 0, vbCrLf & Join(TraceList, vbCrLf), "")
        '获取出错原因
        Dim HelpInfo As String = Nothing
        Dim IsSEH As Boolean = TypeOf InnestEx Is TypeLoadException OrElse TypeOf InnestEx Is MissingMethodException OrElse TypeOf InnestEx Is NotImplementedException
        If IsSEH OrElse TypeOf InnestEx Is TypeInitializationException Then
            HelpInfo = "程序运行环境存在问题。请尝试重新安装 .NET Framework 4.8 然后再试。"
        ElseIf TypeOf InnestEx Is UnauthorizedAccessException Then
            HelpInfo = "程序的权限不足。请尝试以管理员身份运行程序。"
        ElseIf TypeOf InnestEx Is OutOfMemoryException Then
            HelpInfo = "你的电脑运行内存不足。请在关闭一部分不需要的程序后再试。"
        ElseIf TypeOf InnestEx Is COMException Then
            HelpInfo = "由于操作系统或显卡存在问题，导致出现错误。请尝试重启程序。"
        ElseIf {"远程主机强迫关闭了", "远程方已关闭传输流", "未能解析此远程名称", "由于目标计算机积极拒绝", "操作已超时", "操作超时", "服务器超时", "连接超时"}.Any(Function(s) MsgText.Contains(s)) Then
            HelpInfo = "你的网络环境不佳，导致难以连接到服务器。请检查网络，多重试几次，或尝试使用 VPN。"
        End If
        ' The type line is left out for plain System.Exception, because that name adds nothing.
        Dim ExType As String = If(InnestEx.GetType().FullName = "System.Exception", "", vbCrLf & "错误类型：" & InnestEx.GetType().FullName)
        '汇总信息
        If HelpInfo Is Nothing Then
            Return MsgText & TraceText & ExType
        Else
            ' With a hint, the first message leads, followed by the hint and a separator line. In
            ' the detailed list below, the first message is replaced by a header so it is not
            ' printed twice.
            Dim FullMsg As String = MsgList.First & vbCrLf & HelpInfo & vbCrLf & "————————————" & vbCrLf
            MsgList(0) = "详细错误信息："
            Return FullMsg & Join(MsgList, vbCrLf & "Caused by: ") & TraceText & ExType
        End If
    End Function
#End Region

#Region "将枚举值转换为字符串"
    ''' <summary>
    ''' Returns the member name of an enum value, e.g. ExitCode.Fail gives "Fail".
    ''' </summary>
    Public Function GetStringFromEnum(ByVal EnumData As [Enum]) As String
        Return [Enum].GetName(EnumData.[GetType](), EnumData)
    End Function
#End Region

#Region "数组处理"
    ''' <summary>
    ''' Removes duplicates while keeping the first occurrence of each value in its original order.
    ''' Each item is checked against the list so far.
    ''' </summary>
    Public Function ArrayNoDouble(ByVal arr As String()) As String()
        Dim templist As New List(Of String)
        For Each item In arr
            If templist.Contains(item) = False Then
                templist.Add(item)
            End If
        Next
        Return templist.ToArray
    End Function
#End Region

#Region "列表值合并"

    ''' <summary>
    ''' Joins items with the separator, writing no separator before the first item. A Nothing item
    ''' adds nothing but still gets its separator, so {"a", Nothing, "b"} with "," gives "a,,b".
    ''' </summary>
    Public Function Join(ByVal List As IEnumerable, ByVal Split As String) As String
        Dim result As New StringBuilder
        Dim IsFirst As Boolean = True
        For Each Item In List
            If IsFirst Then
                IsFirst = False
            Else
                result.Append(Split)
            End If
            If Item IsNot Nothing Then
                result.Append(Item)
            End If
        Next
        Return result.ToString
    End Function
#End Region

#Region "获取路径"
    ''' <summary>
    ''' Returns the folder part, including its trailing separator, and accepts both \ and /. For
    ''' "C:\a\b.txt" the last separator is at index 4, so Left takes 5 characters and gives "C:\a\".
    ''' A path that already ends with a separator is returned as is.
    ''' </summary>
    Public Function GetPathFromFullPath(ByVal path As String) As String
        If path.Contains("\") = False And path.Contains("/") = False Then Throw New FileFormatException("不包含路径：" & path)
        If path.EndsWith("\") Or path.EndsWith("/") Then Return path
        Dim str As String = Left(path, path.LastIndexOfAny({"\"c, "/"c}) + 1)
        If str = "" Then Throw New FileFormatException("不包含路径：" & path)
        Return str
    End Function
#End Region

#Region "获取文件名"

    ''' <summary>
    ''' Returns the text after the last \ or /, with any query string cut off. For "C:\a\b.jar?x=1"
    ''' the last separator is at index 4, Mid starts at 1-based position 6, giving "b.jar?x=1" and
    ''' then "b.jar".
    ''' </summary>
    Public Function GetFileNameFromPath(ByVal path As String) As String
        If path.EndsWith("\") Or path.EndsWith("/") Then Throw New FileFormatException("不包含文件名：" & path)
        If path.Contains("\") = False And path.Contains("/") = False Then Return path
        Dim str As String = Mid(path, path.LastIndexOfAny({"\"c, "/"c}) + 2)
        If str.Contains("?") Then str = Left(str, str.LastIndexOf("?"))
        If str = "" Then Throw New FileFormatException("不包含文件名：" & path)
        Return str
    End Function
#End Region

#Region "文件操作"
    ''' <summary>
    ''' Reads the file's attributes and tests the Hidden bit. Each kind of failure is rethrown as
    ''' the same exception type with the path added to the message.
    ''' </summary>
    Public Function IsHidden(ByVal path As String) As Boolean
        Try
            Return (File.GetAttributes(path) And FileAttributes.Hidden) = FileAttributes.Hidden
        Catch ex As ArgumentException
            Throw New ArgumentException("文件路径不合法：" & path, ex)
        Catch ex As FileNotFoundException
            Throw New FileNotFoundException("找不到文件：" & path, ex)
        Catch ex As DirectoryNotFoundException
            Throw New DirectoryNotFoundException("找不到路径：" & GetPathFromFullPath(path), ex)
        Catch ex As Exception
            Throw New Exception("判断文件是否被隐藏时出错：" & path, ex)
        End Try
    End Function

    Public Sub HideFile(ByVal path As String)
        Try
            ' SetAttributes replaces the file's whole attribute set, so after this the file has
            ' only Hidden and any other flags are cleared.
            File.SetAttributes(path, FileAttributes.Hidden)
        Catch ex As ArgumentException
            Throw New ArgumentException("文件路径不合法：" & path, ex)
        Catch ex As FileNotFoundException
            Throw New FileNotFoundException("找不到文件：" & path, ex)
        Catch ex As DirectoryNotFoundException
            Throw New DirectoryNotFoundException("找不到路径：" & GetPathFromFullPath(path), ex)
        Catch ex As Exception
            Throw New Exception("判断文件是否被隐藏时出错：" & path, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty file only if none exists. Dispose releases the handle right away, so the
    ''' file can be opened again immediately, e.g. by Log.
    ''' </summary>
    Public Sub CreateFile(ByVal filePath As String)
        Try
            If File.Exists(filePath) = False Then
                File.Create(filePath).Dispose()
            End If
        Catch ex As UnauthorizedAccessException
            Throw New UnauthorizedAccessException(String.Format("创建文件出错（{0}）。", filePath), ex)
        Catch ex As Exception
            Throw New Exception(String.Format("创建文件出错（{0}）。", filePath), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renames within the source folder. If newName looks like a full path containing ":\", only
    ''' its file name is used. Nothing happens when the source does not exist, and File.Move fails
    ''' if the target already exists.
    ''' </summary>
    Public Sub RenameFile(ByVal filePath As String, ByVal newName As String)
        Try
            If newName.Contains(":\") Then newName = GetFileNameFromPath(newName)
            If File.Exists(filePath) Then
                File.Move(filePath, GetPathFromFullPath(filePath) & newName)
            End If
        Catch ex As UnauthorizedAccessException
            Throw New UnauthorizedAccessException(String.Format("重命名文件出错（{0} -> {1}）。", filePath, newName), ex)
        Catch ex As Exception
            Throw New Exception(String.Format("重命名文件出错（{0} -> {1}）。", filePath, newName), ex)
        End Try
    End Sub

    Public Sub RenameDirectory(ByVal dirPath As String, ByVal newName As String)
        Try
            ' The last character of dirPath is dropped before taking the parent folder. With a
            ' trailing separator, that keeps the folder itself from being returned as its own
            ' parent. For "C:\app\minecraft", dropping the "t" still gives "C:\app\" and the
            ' target "C:\app\.minecraft\".
            Dim newPath As String = GetPathFromFullPath(dirPath.Substring(0, dirPath.Length - 1)) & newName & "\"
            If Directory.Exists(dirPath) Then
                ' An existing target folder is deleted with all its contents first, because
                ' Directory.Move cannot overwrite it.
                If Directory.Exists(newPath) Then Directory.Delete(newPath, True)
                Directory.Move(dirPath, newPath)
            End If
        Catch ex As UnauthorizedAccessException
            Throw New UnauthorizedAccessException(String.Format("重命名文件夹出错（{0} -> {1}）。", dirPath, newName), ex)
        Catch ex As Exception
            Throw New Exception(String.Format("重命名文件夹出错（{0} -> {1}）。", dirPath, newName), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deleting a missing file is a no-op. Only real delete failures are rethrown with the path.
    ''' </summary>
    Public Sub DeleteFile(ByVal filePath As String)
        Try
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        Catch ex As UnauthorizedAccessException
            Throw New UnauthorizedAccessException(String.Format("删除文件出错（{0}）。", filePath), ex)
        Catch ex As Exception
            Throw New Exception(String.Format("删除文件出错（{0}）。", filePath), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing if the folder exists. Directory.CreateDirectory also creates any missing parent
    ''' folders.
    ''' </summary>
    Public Sub CreateDirectory(ByVal directoryPath As String)
        Try
            If Directory.Exists(directoryPath) = False Then
                Directory.CreateDirectory(directoryPath)
            End If
        Catch ex As UnauthorizedAccessException
            Throw New UnauthorizedAccessException(String.Format("创建文件夹出错（{0}）。", directoryPath), ex)
        Catch ex As Exception
            Throw New Exception(String.Format("创建文件夹出错（{0}）。", directoryPath), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the size in bytes of a web resource or a local file, or -1 on any failure after
    ''' logging it at Feedback level. The "http" prefix test also covers "https".
    ''' </summary>
    Public Function GetFileSize(ByVal url As String) As Long
        If url.StartsWith("http") Then
            Try
                Dim wReq As WebRequest = WebRequest.Create(url)
                ' A HEAD request fetches only the headers, so the Content-Length value is read
                ' without downloading the body.
                wReq.Method = "HEAD"
                Dim Response As WebResponse = wReq.GetResponse()
                Dim ContentLength = Response.Headers.Get("Content-Length")
                Response.Close()
                Dim FileSize As Long = -1 '当获取失败时返回 -1
                ' A missing or non-numeric Content-Length makes TryParse fail. The thrown
                ' exception is caught just below, so the caller still gets -1.
                If Long.TryParse(ContentLength, FileSize) = False Then
                    Throw New Exception(String.Format("获取网络文件大小失败（{0}）", url))
                End If
                Return FileSize
            Catch ex As Exception
                Log(ex, "获取网络文件大小失败", LogLevel.Feedback)
                Return -1
            End Try
        Else
            Try
                Return New IO.FileInfo(url).Length
            Catch ex As Exception
                Log(ex, "获取本地文件大小失败", LogLevel.Feedback)
                Return -1
            End Try
        End If
    End Function
#End Region

#Region "写入注册表"
    ''' <summary>
    ''' Writes a string value under a fixed subkey of the current user's registry hive, creating the
    ''' subkey when it does not exist yet.
    ''' </summary>
    Public Sub WriteReg(ByVal key As String, ByVal value As String)
        Try
            Dim Path As String = "Software\Pixel\PCL"
            Dim regkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Path, True)
            If regkey Is Nothing Then regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Path)
            regkey.SetValue(key, value)
            regkey.Close()
        Catch ex As Exception
            Throw New Exception(String.Format("写入注册表 ({0}) 失败。", key), ex)
        End Try
    End Sub
#End Region

#Region "读取注册表"
    ''' <summary>
    ''' Reads a value from the same subkey that WriteReg uses. When the subkey or the value is
    ''' absent, defaultValue is returned, e.g. "0" for the skipped version checked in StartPCL.
    ''' </summary>
    Public Function ReadReg(ByVal key As String, Optional ByVal defaultValue As String = "") As String
        Try
            Dim Path As String = "Software\Pixel\PCL"
            Dim value As String = defaultValue
            Dim regkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Path, True)
            If regkey IsNot Nothing Then
                value = regkey.GetValue(key, defaultValue)
                regkey.Close()
            End If
            Return value
        Catch ex As Exception
            Throw New Exception(String.Format("读取注册表 ({0}) 失败。", key), ex)
        End Try
    End Function
#End Region

#Region "创建随机数"
    ''' <summary>
    ''' Returns an integer from min to max, both inclusive. For 100000000 to 999999999 the span is
    ''' 900000000. NextDouble in [0,1) scales to 0…899999999, which after adding min always gives 9
    ''' digits.
    ''' </summary>
    Public Function RandomInteger(ByVal min As Integer, ByVal max As Integer) As Integer
        Return Math.Floor((max - min + 1) * Random.NextDouble()) + min
    End Function
#End Region

#Region "启动器通行证"
    Public Arg As String
#End Region

#Region "Backup"
    Public BakFileIndex As String()
#End Region

#Region "日志系统"

    ''' <summary>
    ''' How Log(ex, …) reports an error: Silent writes only to the log, Msgbox shows the detail,
    ''' Feedback also offers the feedback page, and Crash does the same and then exits.
    ''' </summary>
    Public Enum LogLevel
        Silent
        Msgbox
        Feedback
        Crash
    End Enum

    ''' <summary>
    ''' Keeps five log generations. Client5 is deleted, then files are renamed from 4 down to 1 so
    ''' each target is already free, and a fresh Client1.log is created for this run.
    ''' </summary>
    Public Sub LogInit()
        Try
            CreateDirectory(Path & "PCL\")
            DeleteFile(Path & "PCL\Client5.log")
            For num = 4 To 1 Step -1
                RenameFile($"{Path}PCL\Client{num}.log", $"Client{num + 1}.log")
            Next
            CreateFile($"{Path}PCL\Client1.log")
            Log("[Start] 此为 Pixel World 客户端日志，请 PCL2 开发者忽略！")
            Log($"[Start] 程序版本：{VersionName} ({VersionCode})")
        Catch ex As UnauthorizedAccessException
            ' Lacking rights to the log folder is fatal: the user is told to run as administrator
            ' and the process exits.
            MsgBox("客户端权限不足，请尝试右键，以管理员身份运行。")
            EndProgram(ExitCode.Exception)
        Catch ex As Exception
            ' outputLog is False, so the failure is shown and the program ends without first
            ' trying to write it to a log that may not be usable.
            Log(ex, "程序初始化出错", LogLevel.Crash, False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one time-stamped line to Client1.log under LogLock. A write failure is shown in a
    ''' message box instead of being thrown to the caller.
    ''' </summary>
    Public Sub Log(ByVal content As String)
        Try
            Dim ContentText As String = $"[{GetTime()}] {content}"
            SyncLock LogLock
                Using w As New StreamWriter(Path & "PCL\Client1.log", True)
                    w.WriteLine(ContentText)
                    w.Close()
                End Using
            End SyncLock
        Catch ex As Exception
            MsgBox(GetExceptionDetail(ex), , "输出日志出错")
        End Try
    End Sub

    ''' <summary>
    ''' Formats the exception once with GetExceptionDetail. When outputLog is set, it always writes
    ''' it to the log before the level decides what the user sees.
    ''' </summary>
    Public Sub Log(ByVal ex As Exception, ByVal desc As String, Optional ByVal level As LogLevel = LogLevel.Msgbox, Optional ByVal outputLog As Boolean = True)
        Dim d As String = GetExceptionDetail(ex)
        If outputLog Then Log($"{desc}：{d}")
        Select Case level
            Case LogLevel.Silent
                ' Silent writes the detail line itself, whatever outputLog is, and shows no
                ' dialog.
                Log($"{desc}：{d}")
            Case LogLevel.Msgbox
                MsgBox(d, , "错误：" & desc)
            Case LogLevel.Feedback
                If MsgBox(d + vbCrLf + vbCrLf + "是否提交反馈？如果不反馈，这个问题可能永远无法解决！", vbYesNo Or vbCritical, "错误：" & desc) = vbYes Then
                    Feedback()
                End If
            Case LogLevel.Crash
                If MsgBox(d + vbCrLf + vbCrLf + "是否提交反馈？如果不反馈，这个问题可能永远无法解决！", vbYesNo Or vbCritical, "错误：" & desc) = vbYes Then
                    Feedback()
                End If
                ' After the dialog, Crash always ends the process with the Exception code,
                ' whichever button was pressed.
                EndProgram(ExitCode.Exception)
        End Select
    End Sub

    ''' <summary>
    ''' Opens the issue page by passing its web address to Shell, without waiting.
    ''' </summary>
    Public Sub Feedback()
        Shell("https://support.example/PCL-Client/issues", , False)
    End Sub

#End Region

End Module
