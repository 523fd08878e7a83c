Imports System.Threading
Imports ZendaTec
Imports DorleTra
Imports MELRADEXComServiceSetLib
Friend Class JrnlRequestItem
    Implements IDisposable
    ''' <summary>
    ''' Starts unsignaled, so waiters block until the request completes.
    ''' </summary>
    Friend Property CompletionEvent As ManualResetEvent = New ManualResetEvent(False)
    Friend Ex As MELRADEXException = Nothing
    Private m_RequestId As Guid
    Friend ReadOnly Property RequestId As Guid
        Get
            RequestId = m_RequestId
        End Get
    End Property
    Friend Property ResponseReq As ResponseToRequest
    Friend Property ResponseQuery As ResponseQueryJournal

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If CompletionEvent IsNot Nothing Then
                    ' WaitOne(0) tests the signal without blocking. A fired event is disposed
                    ' here. An unfired one may still be set by the completing side, so it is
                    ' handed to ComServiceSet instead of being disposed under that caller.
                    If CompletionEvent.WaitOne(0) Then
                        CompletionEvent.Dispose()
                    Else
                        Call ComServiceSet.OrphanManualResetEvent(CompletionEvent)
                    End If
                    ' Cleared so that code checking for Nothing skips the released event.
                    CompletionEvent = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Sub New(RequestId As Guid)
        m_RequestId = RequestId
    End Sub

End Class
