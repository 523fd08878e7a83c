''' <summary>The events the watcher waits on, by their place in its wait list.</summary>
Friend Enum EnumWaitEvents
    WorkIsReady = 0
    CompletedRequestIsReady = 1
    QueueJrnlAddisReady = 2
End Enum
