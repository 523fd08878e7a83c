Imports MELRADEXEnumLib.WinAPIs
Public Class FileStreamHeader
    ''' <summary>
    ''' Copies only four header fields from the structure; StreamName, StreamOffset, IsDataStream,
    ''' ProcessStream and StreamDescription keep their defaults until the caller sets them.
    ''' </summary>
    Public Sub New(HdrStruc As WIN32_STREAM_ID)
        Me.StreamId = HdrStruc.dwStreamId
        Me.StreamAttributes = HdrStruc.dwStreamAttributes
        Me.Size = HdrStruc.Size
        Me.StreamNameLength = HdrStruc.dwStreamNameSize
    End Sub

    Public Property StreamId As StreamIds
    Public Property StreamAttributes As StreamAttributes
    Public Property Size As Long
    ''' <summary>
    ''' The constructor does not fill this, and GetWin32StreamId does not write it back, so it can
    ''' disagree with StreamNameLength.
    ''' </summary>
    Public Property StreamName As String
    Public Property StreamNameLength As Integer
    Public Property StreamOffset As Long
    Public Property IsDataStream As Boolean
    Public Property ProcessStream As Boolean

    Public Property StreamDescription As String

    ''' <summary>
    ''' Rebuilds the structure from the current property values, so changes to the four header
    ''' properties carry over, but the name text does not.
    ''' </summary>
    Public Function GetWin32StreamId() As WIN32_STREAM_ID
        Return New WIN32_STREAM_ID With
               {
                   .dwStreamAttributes = StreamAttributes, .dwStreamId = StreamId, .dwStreamNameSize = StreamNameLength,
                   .Size = Size
               }
    End Function

    Public Overrides Function ToString() As String
        Dim sb = New Text.StringBuilder
        sb.AppendFormat("Type={0}", StreamDescription)
        sb.AppendFormat(", StreamId={0}", StreamId.ToString())
        ' The n0 format adds group separators and no decimals in the current culture, so 1234567
        ' prints as 1,234,567 under English settings.
        sb.AppendFormat(", Length={0:n0}", Size)
        sb.AppendFormat(", Attributes={0}", StreamAttributes)
        sb.AppendFormat(", StreamName={0}", StreamName)
        sb.AppendFormat(", StreamNameLength={0:n0}", StreamNameLength)
        sb.AppendFormat(", Offset={0:n0}", StreamOffset)
        sb.AppendFormat(", ProcessStream={0}", ProcessStream)
        Return sb.ToString
    End Function

End Class
