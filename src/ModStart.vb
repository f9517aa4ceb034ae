Partial Public Module ModMain

#Region "启动"
    Public Sub Main()
        LogInit()
        StartProgram()
    End Sub
#End Region

#Region "PCL 监控"
    Public Sub LauncherWatcher()
        Log("[Launcher] 启动 PCL")
        ' Shell waits here (third argument True) until PCL exits, so both flags below are set only
        ' afterwards.
        Shell(LauncherPath, , True)
        Log("[Launcher] PCL 已退出")
        CanUpdate = True
        LauncherEnded = True
    End Sub
#End Region

End Module
