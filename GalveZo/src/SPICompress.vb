' Wraps one Ionic.Zlib ZlibCodec so callers can compress or decompress data held in their own byte
' arrays, one chunk at a time. Callers call Initialize with a mode, then SetInputBuffer and
' SetOutputBuffer, then DeflateBuffer or InflateBuffer repeatedly, refilling input or collecting
' output as the returned flags say. The codec's NextIn, NextOut and available-byte counters carry
' progress from one call to the next, and two Long fields keep running totals. Each public method
' pushes a routine name onto cMELRADEX's tracking stack and pops it in Finally. Deflate failures
' are rethrown, while inflate failures come back through a ByRef exception object.
Imports Ionic.Zlib
Imports DorleTra.MELRADEXCommon
Imports DorleTra

Public Class MELRADEXCompress
    Implements System.IDisposable

    Const ModuleName = "SPICompress"
    ''' <summary>
    ''' Created in the constructor and set to Nothing by Dispose, so every method depends on it
    ''' existing.
    ''' </summary>
    Private m_Codec As ZlibCodec = Nothing
    ''' <summary>
    ''' The running totals are reset by Initialize and grow by the NextIn and NextOut movement of
    ''' each deflate or inflate call.
    ''' </summary>
    Private m_TotalBytesIn As Long
    Private m_TotalBytesOut As Long

    Public Sub New()
        m_Codec = New ZlibCodec
    End Sub
#Region "Properties"
    ''' <summary>
    ''' Lets a caller see how far into its input array the codec has read, for example to work out
    ''' which bytes are still unread.
    ''' </summary>
    Public ReadOnly Property InputBufferOffset As Integer
        Get
            Return m_Codec.NextIn
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Must run before DeflateBuffer or InflateBuffer, because it starts the codec in the chosen
    ''' direction. It also resets the totals so that they cover only one stream.
    ''' </summary>
    Public Sub Initialize(ByVal ZlibMode As CompressionMode)
        Dim RS As Int32
        Try
            ' RS is the token handed back to MELRADEX_RoutinePop in Finally, so the tracking stack
            ' is unwound even when the exception is rethrown.
            RS = cMELRADEX.MELRADEX_RoutinePush("SPICompress.Initialize", -2)
            If ZlibMode = CompressionMode.Compress Then
                m_Codec.InitializeDeflate()
            Else
                m_Codec.InitializeInflate()
            End If
            m_TotalBytesIn = 0
            m_TotalBytesOut = 0
        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RS)
        End Try
    End Sub

    ''' <summary>
    ''' BytesInBuffer is a count starting at the offset, not an end index. For example, offset 100
    ''' with 400 bytes makes the codec read bytes 100 to 499.
    ''' </summary>
    Public Sub SetInputBuffer(ByVal InputBuffer As Byte(), ByVal InputBufferOffset As Int32, ByVal BytesInBuffer As Int32)
        Dim RS As Integer
        Try
            RS = cMELRADEX.MELRADEX_RoutinePush("SPICompress.SetInputBuffer", -2)
            m_Codec.InputBuffer = InputBuffer
            m_Codec.NextIn = InputBufferOffset
            'SIZE & offset if buffer not empty
            m_Codec.AvailableBytesIn = BytesInBuffer
        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RS)
        End Try
    End Sub

    ''' <summary>
    ''' The free space is always the rest of the array after the offset. For example, a 4096-byte
    ''' array at offset 1000 gives 3096 bytes of room, so passing offset 0 again reuses the whole
    ''' array after its contents have been read.
    ''' </summary>
    Public Sub SetOutputBuffer(ByVal OutputBuffer As Byte(), ByVal OutputBufferOffset As Int32)
        Dim RS As Integer
        Try
            RS = cMELRADEX.MELRADEX_RoutinePush("SPICompress.SetOutputBuffer", -2)
            m_Codec.OutputBuffer = OutputBuffer
            'Start offset & size in output buffer
            m_Codec.NextOut = OutputBufferOffset
            'size of buffer
            m_Codec.AvailableBytesOut = OutputBuffer.Length - OutputBufferOffset
        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RS)
        End Try
    End Sub

    'Drains the input buffer until the output buffer is full.  
    'Return the number of bytes processed
    Public Function DeflateBuffer(ByVal FinishDeflate As Boolean, ByRef InputBufferComplete As Boolean, ByRef OutputDataLength As Integer, ByRef OutputBufferFull As Boolean) As Long
        Dim RS As Int32
        Dim Rc As Integer
        Dim InBytes As Integer = 0
        Dim OutBytes As Integer = 0

        Try
            RS = cMELRADEX.MELRADEX_RoutinePush("SPICompress.DeflateBuffer", -2)

            ' Finish tells deflate to close the stream, so the caller should pass FinishDeflate
            ' only once no more input will follow.
            Dim FlushMode As FlushType = FlushType.None
            If FinishDeflate Then FlushMode = FlushType.Finish
            '***** DEBUG *****
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Entry NextIn={0:n0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}, FinishDeflate={4}", _
                                        m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, _
                                        m_Codec.AvailableBytesOut, FinishDeflate), True, True)
            End If

            'Save Starting offsets
            Dim SaveStartIn As Integer = m_Codec.NextIn
            ' Both start positions are saved so that the bytes consumed and produced by this call
            ' alone can be worked out after the loop.
            Dim SaveStartOut As Integer = m_Codec.NextOut

            ' Keeps calling Deflate until the input runs out or the output fills, whichever comes
            ' first. Any return code other than Z_OK or Z_STREAM_END is thrown as an error.
            Do
                Rc = m_Codec.Deflate(FlushMode)
                If Not Rc = Ionic.Zlib.ZlibConstants.Z_OK And Not Rc = Ionic.Zlib.ZlibConstants.Z_STREAM_END Then
                    Throw New System.Exception(String.Format("Error deflating buffer. Rc={0}", Rc))
                End If
            Loop While m_Codec.AvailableBytesIn <> 0 AndAlso m_Codec.AvailableBytesOut <> 0

            InputBufferComplete = m_Codec.AvailableBytesIn = 0
            ' This is the absolute end position in the output array, not the count from this call.
            ' For example, two calls from offset 0 that write 300 and then 200 bytes report 300
            ' and then 500.
            OutputDataLength = m_Codec.NextOut
            OutputBufferFull = m_Codec.AvailableBytesOut = 0

            ' This count of input bytes consumed becomes the function's return value in Finally.
            InBytes = m_Codec.NextIn - SaveStartIn
            OutBytes = m_Codec.NextOut - SaveStartOut

            m_TotalBytesIn += InBytes
            m_TotalBytesOut += OutBytes

            ' When finishing, a full output buffer may still leave compressed trailer bytes to
            ' come, even with all input consumed. InputBufferComplete is therefore forced to
            ' False, so the caller collects the output and calls again.
            If FinishDeflate Then
                If InputBufferComplete Then
                    If OutputBufferFull Then
                        InputBufferComplete = False
                    End If
                End If
                ' The stream is ended only when all input is gone and room is still left, which
                ' means Finish produced all of its output in this call.
                If m_Codec.AvailableBytesIn = 0 AndAlso m_Codec.AvailableBytesOut <> 0 Then
                    m_Codec.EndDeflate()
                End If
            End If

            '***** DEBUG *****
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exit NextIn={0:n0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}" & Environment.NewLine & _
                                                     "FinishDeflate={4}, BytesInProcessed={5:n0}, BytesOutReturned={6:n0}, TotalInput={7:n0}, TotalOutput={8:n0}", _
                                        m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, _
                                        m_Codec.AvailableBytesOut, FinishDeflate, InBytes, OutBytes, m_TotalBytesIn, m_TotalBytesOut), True, True)
            End If

        Catch ex As System.Exception
            '***** DEBUG *****
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exception caught: NextIn={0}, AvailableIn={1}, NextOut={2}, AvailableOut={3}" & Environment.NewLine & _
                                                     ", FinishDeflate={4}, BytesInProcessed={5}, BytesOutReturned={6}, TotalInput={7}, TotalOutput={8}", _
                                        m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, _
                                        m_Codec.AvailableBytesOut, FinishDeflate, InBytes, OutBytes, m_TotalBytesIn, m_TotalBytesOut), _
                                        True, True)
            End If
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            ' The return value is assigned in Finally. It stays 0 if the failure happened before
            ' InBytes was computed.
            DeflateBuffer = InBytes
            cMELRADEX.MELRADEX_RoutinePop(RS)
        End Try
    End Function


    'Drains the input buffer until the output buffer is full.  
    Public Sub InflateBuffer(ByVal FinishInflate As Boolean, ByRef InputBufferComplete As Boolean, ByRef OutputDataLength As Integer, _
                             ByRef OutputBufferFull As Boolean, ByRef MELRADEXEx As MELRADEXException)
        ' Unlike DeflateBuffer, failures are not thrown here. They are reported by setting
        ' MELRADEXEx, so the caller must check it after every call. On the early returns, the
        ' output flags and the totals are left unchanged.
        Dim RS As Integer
        Dim InBytes As Integer = 0
        Dim OutBytes As Integer = 0
        Dim InStart As Integer
        Dim OutStart As Integer
        Dim Rc As Integer
        Dim FlushMode As FlushType

        Try
            RS = cMELRADEX.MELRADEX_RoutinePush("SPICompress.InflateBuffer", -2)

            FlushMode = FlushType.None
            If FinishInflate Then FlushMode = FlushType.Finish
            '***** DEBUG *****
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Entry: NextIn={0:n0}, AvailableBytesIn={1:n0}, NextOut={2:n0}, AvailableBytesOut={3:n0}, FinishInflate={4}", _
                                        m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, _
                                        m_Codec.AvailableBytesOut, FinishInflate), True, True)
            End If
            'Save Starting offsets
            InStart = m_Codec.NextIn
            OutStart = m_Codec.NextOut
            ' The loop also stops on Z_STREAM_END, because the compressed stream can end before
            ' the supplied input is used up.
            Do
                ' A failure inside Inflate is logged with the codec state and turned into a
                ' returned error. The outer Finally still pops the routine.
                Try
                    Rc = m_Codec.Inflate(FlushMode)
                Catch ex As System.Exception
                    MELRADEX_AssertErrAttach(ex)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exception caught: NextIn={0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}, FinishInflate={4}" & _
                                                           Environment.NewLine & "BytesInProcessed={5:n0}, BytesOutReturned={6:n0}, TotalInput={7:n0}, TotalOutput={8:n0}, CodecTotalIn={9:n0}, CodecTotalOut={10:n0}", _
                                    m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, _
                                    m_Codec.AvailableBytesOut, FinishInflate, InBytes, OutBytes, _
                                    m_TotalBytesIn, m_TotalBytesOut, m_Codec.TotalBytesIn, m_Codec.TotalBytesOut), True, True)
                    End If
                    MELRADEXEx = New MELRADEXException(cMELRADEX, ex, 0, String.Format("Error compressing buffer.,  Rc={0}", Rc), EventSeverity.Err, EventCategory.Unrecover, "")
                    Return
                End Try
                If Not Rc = Ionic.Zlib.ZlibConstants.Z_OK And Not Rc = Ionic.Zlib.ZlibConstants.Z_STREAM_END Then
                    MELRADEXEx = New MELRADEXException(cMELRADEX, Nothing, 0, String.Format("Error compressing buffer.,  Rc={0}", Rc), EventSeverity.Err, _
                                                EventCategory.Unrecover, "")
                    Return
                End If

            Loop While Rc <> Ionic.Zlib.ZlibConstants.Z_STREAM_END AndAlso m_Codec.AvailableBytesIn <> 0 AndAlso m_Codec.AvailableBytesOut <> 0


            ' Reaching the end of the stream also counts as input complete, so any bytes left
            ' after the stream are not waited on.
            InputBufferComplete = m_Codec.AvailableBytesIn = 0 OrElse Rc = Ionic.Zlib.ZlibConstants.Z_STREAM_END
            OutputDataLength = m_Codec.NextOut
            OutputBufferFull = m_Codec.AvailableBytesOut = 0

            InBytes = m_Codec.NextIn - InStart
            OutBytes = m_Codec.NextOut - OutStart

            m_TotalBytesIn += InBytes
            m_TotalBytesOut += OutBytes

            ' Follows the same rule as deflate: a full output buffer means more data may be
            ' pending, so input is not reported as complete.
            If FinishInflate Then
                ' This message is written whether or not logging is active.
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("InputBufferComplete={0}, OutputBufferFull={1}", InputBufferComplete, OutputBufferFull), True, True)
                If InputBufferComplete Then
                    If OutputBufferFull Then
                        InputBufferComplete = False
                    End If
                End If
                ' Once all data is out and room remains, the codec is ended and OutputBufferFull
                ' is forced to True. The caller then sees the same flag it gets whenever output
                ' must be collected.
                If InputBufferComplete AndAlso Not OutputBufferFull Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Terminating Inflate", True, True)
                    OutputBufferFull = True
                    m_Codec.EndInflate()
                End If
            End If
            '***** DEBUG *****
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exit NextIn={0:n0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}, FinishInflate={4:n0}" & Environment.NewLine & _
                                                     "BytesInProcessed={5:n0}, BytesOutReturned={6:n0}, TotalInput={7:n0}, TotalOutput={8:n0}", _
                                        m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, _
                                        m_Codec.AvailableBytesOut, FinishInflate, InBytes, OutBytes, _
                                        m_TotalBytesIn, m_TotalBytesOut), True, True)
            End If

        Catch ex As System.Exception
            '***** DEBUG *****
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exception caught: NextIn={0}, AvailableIn={1}, NextOut={2}, AvailableOut={3}, FinishInflate={4}" & _
                                                           Environment.NewLine & ", BytesInProcessed={5}, BytesOutReturned={6}, TotalInput={7}, TotalOutput={8}, CodecTotalIn={9}, CodecTotalOut={10}", _
                                    m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, _
                                    m_Codec.AvailableBytesOut, FinishInflate, InBytes, OutBytes, _
                                    m_TotalBytesIn, m_TotalBytesOut, m_Codec.TotalBytesIn, m_Codec.TotalBytesOut), True, True)
            End If
            MELRADEX_AssertErrAttach(ex)
            ' Catches failures outside the Inflate call itself, such as in the logging. They are
            ' returned through MELRADEXEx rather than rethrown.
            MELRADEXEx = New MELRADEXException(cMELRADEX, ex, 0, "Exception caught", EventSeverity.Err, EventCategory.Unrecover, "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RS)
        End Try
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Stops a second Dispose call from repeating the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clears the buffer references before dropping the codec, so the codec no longer
                ' points at the caller's arrays.
                If Not IsNothing(m_Codec) Then
                    m_Codec.InputBuffer = Nothing
                    m_Codec.OutputBuffer = Nothing
                    m_Codec = Nothing
                End If
            End If
        End If
        ' Set outside the checks, so any later call does nothing more.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector that no finalization is needed for this instance.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
