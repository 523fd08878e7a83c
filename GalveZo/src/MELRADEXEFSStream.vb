Imports System.IO
Imports System.Runtime.InteropServices
Imports ZendaTec
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.WinAPIs

''' <summary>
''' An encrypted (EFS) file as a stream of its raw, still encrypted form: read opens export the
''' file whole into memory, write opens import what was written when the stream is closed.
''' </summary>
Public Class MELRADEXEFSStream
    Inherits Stream

    ''' <summary>
    ''' Flag that opens the file for import, that is for writing; 0 opens it for export.
    ''' </summary>
    Private Const CREATE_FOR_IMPORT As Integer = 1
    ''' <summary>
    ''' The signatures of the callbacks Windows calls once per block; returning 0 lets the export or
    ''' import continue.
    ''' </summary>
    Private Delegate Function ExportCallback(pbData As IntPtr, pvCallbackContext As IntPtr, ulLength As Integer) As Integer
    Private Delegate Function ImportCallback(pbData As IntPtr, pvCallbackContext As IntPtr, ByRef ulLength As Integer) As Integer
    Private Declare Unicode Function OpenEncryptedFileRaw Lib "advapi32.dll" Alias "OpenEncryptedFileRawW" (lpFileName As String, ulFlags As Integer, ByRef pvContext As IntPtr) As Integer
    Private Declare Function ReadEncryptedFileRaw Lib "advapi32.dll" (pfExportCallback As ExportCallback, pvCallbackContext As IntPtr, pvContext As IntPtr) As Integer
    Private Declare Function WriteEncryptedFileRaw Lib "advapi32.dll" (pfImportCallback As ImportCallback, pvCallbackContext As IntPtr, pvContext As IntPtr) As Integer
    Private Declare Sub CloseEncryptedFileRaw Lib "advapi32.dll" (pvContext As IntPtr)

    Private m_Context As IntPtr
    ''' <summary>
    ''' Holds the whole raw form: it is filled at open when reading, or filled by Write and replayed
    ''' at Dispose when writing.
    ''' </summary>
    Private m_Data As New MemoryStream
    Private m_Writing As Boolean

    ''' <summary>Opens the raw form of a file; the Windows error (0 when it opened).</summary>
    Public Function OpenFile(PathInfo As MELRADEXPathInfo, DesiredAccess As MELRADEXEnums.AccessFlags) As APIErrors
        Try
            ' Any access that includes GenericWrite counts as writing; every other access exports
            ' the file.
            m_Writing = (DesiredAccess And MELRADEXEnums.AccessFlags.GenericWrite) <> 0
            Dim Result As Integer = OpenEncryptedFileRaw(PathInfo.InternalPath, If(m_Writing, CREATE_FOR_IMPORT, 0), m_Context)
            If Result = 0 AndAlso Not m_Writing Then
                ' The lambda runs once per block during this synchronous call and appends each
                ' block to m_Data, so memory use grows with the file's raw size.
                Result = ReadEncryptedFileRaw(Function(pbData, Ctx, Length)
                                                  Dim Block(Length - 1) As Byte
                                                  Marshal.Copy(pbData, Block, 0, Length)
                                                  m_Data.Write(Block, 0, Length)
                                                  Return 0
                                              End Function, IntPtr.Zero, m_Context)
                ' Rewound so that Read and EOF start at the first exported byte.
                m_Data.Position = 0
            End If
            ' Result is a Win32 error code with 0 meaning success, so it is cast straight to
            ' APIErrors.
            Return CType(Result, APIErrors)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' A system without these advapi32 exports gets "not supported" back instead of an
            ' exception.
            Return APIErrors.ERROR_NOT_SUPPORTED
        End Try
    End Function

    ''' <summary>True when the whole raw form has been read.</summary>
    Public ReadOnly Property EOF As Boolean
        Get
            ' Also True for a stream opened for writing, because Write leaves the position at the
            ' end of what was written.
            Return m_Data.Position >= m_Data.Length
        End Get
    End Property

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return Not m_Writing
        End Get
    End Property
    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return m_Writing
        End Get
    End Property
    Public Overrides ReadOnly Property Length As Long
        Get
            Return m_Data.Length
        End Get
    End Property
    Public Overrides Property Position As Long
        Get
            Return m_Data.Position
        End Get
        Set(value As Long)
            Throw New NotSupportedException
        End Set
    End Property
    Public Overrides Sub Flush()
    End Sub
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        ' Reads are served from memory; Windows is not called again after OpenFile.
        Return m_Data.Read(buffer, offset, count)
    End Function
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException
    End Sub
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        m_Data.Write(buffer, offset, count)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' A zero context means the file was never opened or Dispose has already run.
        If m_Context <> IntPtr.Zero Then
            If m_Writing Then
                ' Rewound so the import replays every byte that Write stored.
                m_Data.Position = 0
                WriteEncryptedFileRaw(Function(pbData As IntPtr, Ctx As IntPtr, ByRef Length As Integer)
                                          Dim Block(Length - 1) As Byte
                                          ' Each call asks for up to Length bytes and is told how
                                          ' many were supplied; once m_Data is used up, Length
                                          ' becomes 0, which ends the import.
                                          Length = m_Data.Read(Block, 0, Length)
                                          Marshal.Copy(Block, 0, pbData, Length)
                                          Return 0
                                      End Function, IntPtr.Zero, m_Context)
            End If
            CloseEncryptedFileRaw(m_Context)
            ' Cleared after closing so that a second Dispose skips both the import and the close.
            m_Context = IntPtr.Zero
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
