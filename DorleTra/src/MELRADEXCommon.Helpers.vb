Option Explicit On

Partial Public Class MELRADEXCommon
    ''' <summary>The oldest and newest file times (FILETIME, UTC) a file may carry; others are out of range.</summary>
    Public Shared ReadOnly Property MinFileTime As Long = New Date(1980, 1, 1, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc
    Public Shared ReadOnly Property MaxFileTime As Long = Date.MaxValue.ToFileTimeUtc

    ''' <summary>True when this is version 7 of the product.</summary>
    Public ReadOnly Property IsSureSync7 As Boolean
        Get
            Return ProductVersion IsNot Nothing AndAlso ProductVersion.StartsWith("7.")
        End Get
    End Property

    ''' <summary>True on Windows XP or later.</summary>
    Public ReadOnly Property MELRADEX_IsWinXP As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version >= New Version(5, 1)
        End Get
    End Property

    ''' <summary>Milliseconds of a high-resolution clock.</summary>
    Public Function MELRADEX_TimerValue() As Double
        Return HighResTimer() * 1000
    End Function

    ''' <summary>A product's name, with this program's version when it is this product.</summary>
    Public Function MELRADEX_ProductNameAndVersionFromId(Id As ProductIds) As String
        If Id = MELRADEX_ProductId Then Return MELRADEX_ProductNameFromId(Id) & " " & ProductVersion
        Return MELRADEX_ProductNameFromId(Id)
    End Function

    ''' <summary>The four parts of a version such as "8.0.1.1", one byte each; missing parts are 0.</summary>
    Public Function ParseVersionString(Version As String) As Byte()
        Return (From Part In (If(Version, "") & ".0.0.0.0").Split("."c).Take(4) Select CByte(Val(Part))).ToArray()
    End Function

    ''' <summary>The file name part of a path.</summary>
    Public Function MELRADEX_GetFileFromPath(Path As String) As String
        Dim Last As Integer = If(Path, "").LastIndexOfAny({"\"c, "/"c})
        Return If(Path, "").Substring(Last + 1)
    End Function

    ''' <summary>Throws the error last attached.</summary>
    Public Sub MELRADEX_ErrRaise()
        Throw If(MELRADEXErr_LastException, New MELRADEXException(Me, "Unknown error."))
    End Sub

    ''' <summary>Ends the trace's task id TaskId on this thread (the current one when empty).</summary>
    Public Sub LogTaskIdClose(Optional TaskId As String = "")
        If String.IsNullOrEmpty(TaskId) OrElse TaskId = LogTaskId Then LogTaskId = ""
    End Sub

    ''' <summary>Error numbers of file transfers through a FileCatalyst server.</summary>
    Public Enum s_FileCatalystErrors As Integer
        ''' <summary>The transfer was given up.</summary>
        FileCatalyst_AbortingTransfer = -2001
    End Enum
End Class
