''' <summary>One host for the whole test run, as the desktop program holds one application and
''' ApConfig keeps its framework manager in shared state. Dialogs are closed as they open.</summary>
Friend Module TestHost
    Friend ReadOnly Host As ArcMapHost.Host = Start()

    Private Function Start() As ArcMapHost.Host
        ArcMapHost.Dialogs.CloseAfter = 0
        Return New ArcMapHost.Host()
    End Function
End Module
