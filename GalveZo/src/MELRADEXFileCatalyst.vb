Imports ZendaTec
Imports DorleTra
Imports MELRADEXEnumLib.WinAPIs

''' <summary>
''' Stand-in for the copy through a FileCatalyst server's accelerated transfer, whose client library is
''' not in this build: the copy fails on each of its paths with that reason.
''' </summary>
Friend Class MELRADEXFileCatalyst
    Private ReadOnly m_Request As FileTaskRequest

    ''' <summary>The copy of Request by Task.</summary>
    Public Sub New(ByVal Request As FileTaskRequest, ByVal Task As FileTask)
        m_Request = Request
    End Sub

    ''' <summary>Copies the request's source to its destinations through the accelerated transfer.</summary>
    Public Sub CopyFile()
        For Each ap As ActionPath In m_Request.ActionPaths.Where(Function(p) p IsNot Nothing)
            ap.ResultEx = New MELRADEXException(cMELRADEX, Nothing, APIErrors.ERROR_NOT_SUPPORTED,
                                                "The FileCatalyst transfer is not in this build. ", EventSeverity.Error, EventCategory.FtpError, "")
            ap.ActionResult = ActionPath.ActionResults.ActionFailed
        Next
    End Sub
End Class
