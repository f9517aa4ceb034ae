Imports System.Threading

' Runs the built client as the user does, in a folder of its own, against the stand-in server's folder
' (STUB_WWW) and the X display that tests/run.sh starts; answers it through the clipboard and its dialogs.
Public Class ClientRun
    Implements IDisposable

    Public Shared ReadOnly Www As String = Environment.GetEnvironmentVariable("STUB_WWW")
    Public ReadOnly Folder As String = NewFolder() & "/app/"
    ''' <summary>
    ''' Handed to the client as TMPDIR, so what it writes to its temporary folder can be checked
    ''' here.
    ''' </summary>
    Public ReadOnly Temp As String = NewFolder() & "/"
    Private Proc As Process
    Private Reader As Task(Of String)

    Public Sub New()
        Dim Build As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        Directory.CreateDirectory(Folder & "PCL")
        ' Only the client and its homepage file are copied; PCL.exe is left out, so a run starts
        ' without the launcher.
        File.Copy(Build & "Plain Craft Launcher 2.exe", Folder & "Plain Craft Launcher 2.exe")
        File.Copy(Build & "PCL/Custom.xaml", Folder & "PCL/Custom.xaml")
    End Sub

    Public Shared Function NewFolder() As String
        Return Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
    End Function

    '服务器上的最新版本、更改索引（从 7 起）与文件
    Public Shared Sub Serve(Latest As Integer, Indexes As String(), ParamArray Files As String())
        Directory.CreateDirectory(Www & "/PCL-Client-API/update")
        File.WriteAllText(Www & "/PCL-Client-API/latest.txt", Latest)
        ' Index i is written as version i + 7: Serve(8, {x, y}) gives update/7.txt and
        ' update/8.txt.
        For i = 0 To Indexes.Length - 1
            File.WriteAllText($"{Www}/PCL-Client-API/update/{i + 7}.txt", Indexes(i))
        Next
        ' Files alternates relative path and content, so steps go by two; an odd count throws at
        ' the last path.
        For i = 0 To Files.Length - 1 Step 2
            Directory.CreateDirectory(IO.Path.GetDirectoryName(Www & "/" & Files(i)))
            File.WriteAllText(Www & "/" & Files(i), Files(i + 1))
        Next
    End Sub

    Public Sub Start()
        Dim Info As New ProcessStartInfo("mono", $"""{Folder}Plain Craft Launcher 2.exe""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Info.EnvironmentVariables("TMPDIR") = Temp
        Proc = Process.Start(Info)
        ' Standard output is read from the start, so a full pipe cannot stall the client; Output
        ' waits on this task.
        Reader = Proc.StandardOutput.ReadToEndAsync()
        Assert.True(WaitFor(Function() Windows("^PCL$").Length > 0), "PCL 窗口未出现")
        Thread.Sleep(2000)
    End Sub

    Public Function WaitExit() As Integer
        Assert.True(Proc.WaitForExit(60000), "客户端未退出")
        ' The untimed overload also waits for redirected output to reach its end, which the timed
        ' one above does not.
        Proc.WaitForExit()
        Return Proc.ExitCode
    End Function

    '客户端的标准输出（通知），于其退出后
    Public Function Output() As String
        Return Reader.Result
    End Function

    Public Sub ClosePCL()
        Run("pkill", $"-f ""{Folder}PCL.exe""")
    End Sub

    Public Function Log() As String
        Return File.ReadAllText(Folder & "PCL/Client1.log")
    End Function

    '主页卡片中的三个剪贴板代码
    Public Function Codes() As String()
        ' Digits of each EventData attribute, in file order; empty once the card is gone.
        Return Text.RegularExpressions.Regex.Matches(File.ReadAllText(Folder & "PCL/Custom.xaml"), "EventData=""(\d+)""").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Public Shared Sub SetClip(Text As String)
        ' xclip keeps running to hold the selection, so its output goes to /dev/null, letting
        ' Run's read end.
        Run("sh", $"-c ""printf %s '{Text}' | xclip -selection clipboard >/dev/null 2>&1""")
    End Sub

    Public Shared Function Windows(Name As String) As String()
        Return Run("xdotool", $"search --onlyvisible --name '{Name}'").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    '点击对话框的按钮
    Public Shared Sub Answer(Button As String)
        ' A dialog's button is found as a visible window named exactly its text; it is clicked at
        ' 5,5 and must then vanish.
        Assert.True(WaitFor(Function() Windows($"^{Button}$").Length > 0), $"没有 {Button} 按钮")
        Run("xdotool", $"mousemove --window {Windows($"^{Button}$")(0)} 5 5 click 1")
        Assert.True(WaitFor(Function() Windows($"^{Button}$").Length = 0), "对话框未关闭")
    End Sub

    Public Shared Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 30) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        ' The condition is checked before the deadline, so one already true returns at once; it is
        ' then polled every 200 ms.
        Do Until Condition()
            If Date.Now > Until Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    Public Shared Function Run(FileName As String, Args As String) As String
        Using p = Process.Start(New ProcessStartInfo(FileName, Args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim Text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Text
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The client is killed if still running, then any launcher run from this folder is closed
        ' too.
        If Proc IsNot Nothing AndAlso Not Proc.HasExited Then Proc.Kill()
        ClosePCL()
    End Sub
End Class
