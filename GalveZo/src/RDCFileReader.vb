' Adapts a DeltaSignatureItem to the IRdcFileReader interface, so the signature data can be read
' through that interface. Position and size queries pass straight through to the wrapped item, and
' Read seeks, copies the bytes into unmanaged memory and reports end of file.
Imports ZendaTec
Imports DorleTra
Imports System.Runtime.InteropServices

Friend Class RDCFileReader
    Implements IRdcFileReader

    Private Const ModuleName As String = "RDCFileReader"

    Private m_SignatureFile As DeltaSignatureItem

    Public Sub New(ByVal SignatureFile As DeltaSignatureItem)
        m_SignatureFile = SignatureFile
    End Sub

    Public Sub GetFilePosition(ByRef offsetFromStart As Long) Implements IRdcFileReader.GetFilePosition
        offsetFromStart = m_SignatureFile.FilePosition
    End Sub

    Public Sub GetFileSize(ByRef fileSize As Long) Implements IRdcFileReader.GetFileSize
        fileSize = m_SignatureFile.FileSize
    End Sub

    Public Sub Read(ByVal offsetFileStart As Long, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByVal buffer As IntPtr, ByRef eof As Boolean) Implements IRdcFileReader.Read
        Dim savedRoutineNum As Integer
        Try
            savedRoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Read", MELRADEXLogClass.TracingDetailLevels.lvlCriticalErrorTracing)
            ' The item is repositioned only when the requested offset differs, so sequential reads
            ' skip the seek.
            If offsetFileStart <> m_SignatureFile.FilePosition Then
                m_SignatureFile.FilePosition = offsetFileStart
            End If
            Dim readbuffer(bytesToRead) As Byte     'the extra byte allows for null terminator by File.Read
            bytesRead = m_SignatureFile.Read(readbuffer, 0, bytesToRead)
            ' Only bytesRead bytes are copied, so a short read never writes past the data into the
            ' caller's unmanaged buffer.
            Marshal.Copy(readbuffer, 0, buffer, bytesRead)
            ' A short read signals end of file: asking for 4096 bytes and getting 1000 sets eof to
            ' True.
            eof = bytesRead < bytesToRead

        Catch ex As Exception
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(savedRoutineNum)
        End Try
    End Sub

End Class
