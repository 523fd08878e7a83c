''' <summary>
''' The status display's shared state: its window, the status of the job it shows, the theme and
''' the answers of the cancel-job dialog.
''' </summary>
Friend Module Globals

    ''' <summary>What the user chose in the cancel-job dialog.</summary>
    Friend Enum SyncCancelChoices
        IgnoreRequest = 0
        CancelSkipStep = 1
        CancelSkipJob = 2
    End Enum

    Friend frmStatus As DetailDisplay
    Friend g_CurrentStatus As New ZendaTec.StatusPackage With {.JobStatus = New ZendaTec.JobStatus}
    Friend g_WPFThemes As MELRADEXWPFLib.WPFTheme
    ''' <summary>True when the job locks the files it works on.</summary>
    Friend g_UsesLocking As Boolean

End Module
