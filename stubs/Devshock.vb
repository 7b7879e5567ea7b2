' Stand-in for Devshock.Tool (a third-party thread pool library that can't be had here): it hands
' on to System.Threading.ThreadPool.
Namespace Devshock.Tool
    Public Class ThreadPoolManager
        Public Shared Sub SetMaxThreads(ByVal WorkerThreads As Integer, ByVal CompletionPortThreads As Integer)
            System.Threading.ThreadPool.SetMaxThreads(WorkerThreads, CompletionPortThreads)
        End Sub
    End Class
End Namespace
