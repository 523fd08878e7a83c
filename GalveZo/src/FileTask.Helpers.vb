Imports System.Threading
Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon

Partial Friend Class FileTask

    ''' <summary>How many blocks may arrive ahead of the one a copy block task waits for.</summary>
    Friend Shared s_MaxOutOfSequence As Integer = 256

    ''' <summary>Closes the wait handles of a group of asynchronous sends and forgets them.</summary>
    Private Sub ReleaseWaitHandles(ByVal WaitHandles As List(Of WaitHandle))
        If WaitHandles Is Nothing Then Return
        For Each Handle As WaitHandle In WaitHandles
            Handle.Close()
        Next
        WaitHandles.Clear()
    End Sub

    ''' <summary>The progress of a SQL Server backup or restore: the job is still active.</summary>
    Private Sub SQLProgressEventHandler(ByVal sender As Object, ByVal e As Microsoft.SqlServer.Management.Smo.PercentCompleteEventArgs)
        JobState.LastJobReference = Date.UtcNow
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SQL Server operation {e.Percent}% complete", True, True)
    End Sub

    ''' <summary>Called while a SQL Server backup or restore runs: the job is still active, and a cancelled task stops it.</summary>
    Private Sub SQLActivityCheckHandler()
        JobState.LastJobReference = Date.UtcNow
        If CancelAction Then Throw New OperationCanceledException(MELRADEX_Msg(5797))
    End Sub

    ''' <summary>The attributes as the letters of their names (R H S D A C E ...), for the events that compare them.</summary>
    Private Shared Function MELRADEX_FormatFileAttr(ByVal Attributes As Integer) As String
        Dim Text As New Text.StringBuilder
        For Each Attr As KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char) In {
                New KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char)(MELRADEXEnumLib.WinAPIs.FileAttributes.ReadOnly, "R"c),
                New KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char)(MELRADEXEnumLib.WinAPIs.FileAttributes.Hidden, "H"c),
                New KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char)(MELRADEXEnumLib.WinAPIs.FileAttributes.System, "S"c),
                New KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char)(MELRADEXEnumLib.WinAPIs.FileAttributes.Directory, "D"c),
                New KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char)(MELRADEXEnumLib.WinAPIs.FileAttributes.Archive, "A"c),
                New KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char)(MELRADEXEnumLib.WinAPIs.FileAttributes.Compressed, "C"c),
                New KeyValuePair(Of MELRADEXEnumLib.WinAPIs.FileAttributes, Char)(MELRADEXEnumLib.WinAPIs.FileAttributes.Encrypted, "E"c)}
            If (Attributes And Attr.Key) <> 0 Then Text.Append(Attr.Value)
        Next
        Return Text.ToString
    End Function

End Class
