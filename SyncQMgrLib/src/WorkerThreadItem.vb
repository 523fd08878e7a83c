Imports System.Threading
''' <summary>
''' The worker threads of the task queue: each sends one batch of requests to the file I/O
''' services (TaskQueueManager.AsyncSendRequests) and ends. How many run at once the queue decides
''' (MaxThreadPoolSize).
''' </summary>
Friend Class WorkerThreadItem
    Private Shared ReadOnly s_Threads As New List(Of Thread)

    ''' <summary>Sends Requests, one batch, on a thread of its own.</summary>
    Public Shared Sub StartTask(Requests As List(Of FileTaskRequest))
        Dim Worker As New Thread(Sub()
                                     Try
                                         TaskQueueManager.cTaskQueueManager.AsyncSendRequests(Requests)
                                     Finally
                                         SyncLock s_Threads
                                             s_Threads.Remove(Thread.CurrentThread)
                                         End SyncLock
                                     End Try
                                 End Sub) With {.IsBackground = True, .Name = "TaskQueueWorker"}
        SyncLock s_Threads
            s_Threads.Add(Worker)
        End SyncLock
        Worker.Start()
    End Sub

    ''' <summary>Waits up to 3 seconds for each running worker, and aborts those that don't end.</summary>
    Public Shared Sub TerminateAllThreads()
        Dim Workers As Thread()
        SyncLock s_Threads
            Workers = s_Threads.ToArray
        End SyncLock
        For Each Worker As Thread In Workers
            If Not Worker.Join(3000) Then Worker.Abort()
        Next
    End Sub
End Class
