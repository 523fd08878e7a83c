Imports System.Runtime.InteropServices
Imports DorleTra

''' <summary>The network shares this service connects to, and the version of the remote differential compression library.</summary>
Public Class MELRADEXServerInfo

    ''' <summary>
    ''' A sequential Unicode layout matching the Win32 NETRESOURCE structure that WNetAddConnection2
    ''' reads, so the field order must stay as it is.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    Private Declare Unicode Function WNetAddConnection2 Lib "mpr.dll" Alias "WNetAddConnection2W" (ByRef lpNetResource As NETRESOURCE, lpPassword As String, lpUserName As String, dwFlags As Integer) As Integer
    Private Declare Unicode Function WNetCancelConnection2 Lib "mpr.dll" Alias "WNetCancelConnection2W" (lpName As String, dwFlags As Integer, fForce As Boolean) As Integer

    ''' <summary>Connects to the share ShareName as UserName; Nothing when connected, else the error.</summary>
    Public Shared Function Connect(ByVal ShareName As String, ByVal UserName As String, ByVal Password As String) As MELRADEXException
        Try
            ' Only the type and remote name are set; with no local name, the share is connected
            ' without mapping a drive letter.
            Dim Resource As New NETRESOURCE With {.dwType = MELRADEXEnumLib.MELRADEXEnums.WNetResourceType.RESOURCETYPE_DISK, .lpRemoteName = ShareName}
            ' No flags are passed; the result is a Win32 error code, 0 on success.
            Dim Result As Integer = WNetAddConnection2(Resource, Password, UserName, 0)
            If Result = 0 Then Return Nothing
            ' A failure wraps a Win32Exception for the code so the system message for that code
            ' travels with it.
            Return New MELRADEXException(cMELRADEX, New ComponentModel.Win32Exception(Result), Result, $"Connection to {ShareName} as {UserName} failed. ",
                                         MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.eConnection)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' When mpr.dll or its export is missing, the error code is 0 and the loader exception
            ' is kept as the inner exception.
            Return New MELRADEXException(cMELRADEX, ex, 0, $"Connection to {ShareName} failed. ", MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.eConnection)
        End Try
    End Function

    ''' <summary>Drops the connection to the share ShareName.</summary>
    Public Sub Disconnect(ByVal ShareName As String)
        Try
            ' fForce True drops the connection even while files on the share are open.
            WNetCancelConnection2(ShareName, 0, True)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
    End Sub

    ''' <summary>The version of the remote differential compression library; MinimumVersion gets the oldest it works with.</summary>
    Public Shared Function RDCVersion(ByRef MinimumVersion As Integer) As Integer
        Dim Current As Integer
        Dim Library As MSRDC.IRdcLibrary = New MSRDC.RdcLibrary
        ' Both versions come back through GetRDCVersion's out parameters.
        Library.GetRDCVersion(Current, MinimumVersion)
        Return Current
    End Function
End Class
