Option Explicit On

''' <summary>A message encoding that hands every message to the encoding it wraps and counts the
''' messages and bytes read and written, to show the throughput of a service's endpoint.</summary>
Public Class CountingEncoderBindingElement
    Inherits MessageEncodingBindingElement

    ''' <summary>Counts shared by the element, its clones and their encoders.</summary>
    Public Class Counts
        ''' <summary>
        ''' Every encoder made from this element and its clones updates these fields with
        ''' Interlocked calls, since messages may be encoded on several threads at once. The stream
        ''' overloads add no bytes, so BytesRead and BytesWritten cover only buffered messages.
        ''' </summary>
        Public MessagesRead As Long
        Public BytesRead As Long
        Public MessagesWritten As Long
        Public BytesWritten As Long
    End Class

    Private ReadOnly m_Common As DorleTra.MELRADEXCommon
    Private ReadOnly m_Inner As MessageEncodingBindingElement
    Public ReadOnly Property Authority As String
    Public ReadOnly Property ServiceName As String
    Public ReadOnly Property Counters As Counts

    ''' <summary>
    ''' Starts a fresh Counts object. Only Clone reaches the private constructor, which is how a
    ''' clone shares its source's counters.
    ''' </summary>
    Public Sub New(clsMELRADEX As DorleTra.MELRADEXCommon, Inner As MessageEncodingBindingElement, Authority As String, ServiceName As String)
        Me.New(clsMELRADEX, Inner, Authority, ServiceName, New Counts)
    End Sub

    Private Sub New(clsMELRADEX As DorleTra.MELRADEXCommon, Inner As MessageEncodingBindingElement, Authority As String, ServiceName As String, Counters As Counts)
        m_Common = clsMELRADEX
        m_Inner = Inner
        Me.Authority = Authority
        Me.ServiceName = ServiceName
        Me.Counters = Counters
    End Sub

    ''' <summary>
    ''' Delegates to the wrapped element, so setting the version here changes the element being
    ''' wrapped.
    ''' </summary>
    Public Overrides Property MessageVersion As MessageVersion
        Get
            Return m_Inner.MessageVersion
        End Get
        Set(value As MessageVersion)
            m_Inner.MessageVersion = value
        End Set
    End Property

    ''' <summary>
    ''' The inner element is cloned, but the same Counters object is passed on. Counts read from the
    ''' original element therefore include messages handled by encoders built from any of its
    ''' clones.
    ''' </summary>
    Public Overrides Function Clone() As BindingElement
        Return New CountingEncoderBindingElement(m_Common, CType(m_Inner.Clone, MessageEncodingBindingElement), Authority, ServiceName, Counters)
    End Function

    ''' <summary>
    ''' Wraps the inner element's factory so that each encoder it hands out reports to these
    ''' counters.
    ''' </summary>
    Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory
        Return New CountingEncoderFactory(m_Inner.CreateMessageEncoderFactory, Counters)
    End Function

    ''' <summary>
    ''' Properties, and the checks in the Can* methods, are answered by the wrapped element as if
    ''' this wrapper were not there.
    ''' </summary>
    Public Overrides Function GetProperty(Of T As Class)(context As BindingContext) As T
        Return m_Inner.GetProperty(Of T)(context)
    End Function

    Public Overrides Function CanBuildChannelFactory(Of TChannel)(context As BindingContext) As Boolean
        Return m_Inner.CanBuildChannelFactory(Of TChannel)(context)
    End Function

    ''' <summary>
    ''' Putting this element in BindingParameters lets the transport below find it as the message
    ''' encoding and ask it for CreateMessageEncoderFactory. Only after that is the rest of the
    ''' stack built, so the transport ends up using the counting encoders.
    ''' </summary>
    Public Overrides Function BuildChannelFactory(Of TChannel)(context As BindingContext) As IChannelFactory(Of TChannel)
        context.BindingParameters.Add(Me)
        Return context.BuildInnerChannelFactory(Of TChannel)()
    End Function

    Public Overrides Function CanBuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As Boolean
        Return m_Inner.CanBuildChannelListener(Of TChannel)(context)
    End Function

    ''' <summary>
    ''' Same as BuildChannelFactory, for the listening side of a service.
    ''' </summary>
    Public Overrides Function BuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As IChannelListener(Of TChannel)
        context.BindingParameters.Add(Me)
        Return context.BuildInnerChannelListener(Of TChannel)()
    End Function

    ''' <summary>
    ''' The Encoder property returns one wrapper, built once in the constructor around the inner
    ''' factory's encoder. CreateSessionEncoder makes a new wrapper on each call, still around the
    ''' same counters.
    ''' </summary>
    Private Class CountingEncoderFactory
        Inherits MessageEncoderFactory
        Private ReadOnly m_Inner As MessageEncoderFactory
        Private ReadOnly m_Encoder As MessageEncoder
        Private ReadOnly m_Counters As Counts

        Public Sub New(Inner As MessageEncoderFactory, Counters As Counts)
            m_Inner = Inner
            m_Counters = Counters
            m_Encoder = New CountingEncoder(Inner.Encoder, Counters)
        End Sub

        Public Overrides ReadOnly Property Encoder As MessageEncoder
            Get
                Return m_Encoder
            End Get
        End Property

        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return m_Inner.MessageVersion
            End Get
        End Property

        Public Overrides Function CreateSessionEncoder() As MessageEncoder
            Return New CountingEncoder(m_Inner.CreateSessionEncoder, m_Counters)
        End Function
    End Class

    Private Class CountingEncoder
        Inherits MessageEncoder
        Private ReadOnly m_Inner As MessageEncoder
        Private ReadOnly m_Counters As Counts

        Public Sub New(Inner As MessageEncoder, Counters As Counts)
            m_Inner = Inner
            m_Counters = Counters
        End Sub

        Public Overrides ReadOnly Property ContentType As String
            Get
                Return m_Inner.ContentType
            End Get
        End Property

        Public Overrides ReadOnly Property MediaType As String
            Get
                Return m_Inner.MediaType
            End Get
        End Property

        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return m_Inner.MessageVersion
            End Get
        End Property

        Public Overrides Function IsContentTypeSupported(contentType As String) As Boolean
            Return m_Inner.IsContentTypeSupported(contentType)
        End Function

        Public Overrides Function GetProperty(Of T As Class)() As T
            Return m_Inner.GetProperty(Of T)()
        End Function

        ''' <summary>
        ''' The message and its buffer.Count bytes are counted before the inner read runs, so a read
        ''' that then fails still counts. For example, a 300-byte segment adds 1 to MessagesRead and
        ''' 300 to BytesRead.
        ''' </summary>
        Public Overrides Function ReadMessage(buffer As ArraySegment(Of Byte), bufferManager As BufferManager, contentType As String) As Message
            Threading.Interlocked.Increment(m_Counters.MessagesRead)
            Threading.Interlocked.Add(m_Counters.BytesRead, buffer.Count)
            Return m_Inner.ReadMessage(buffer, bufferManager, contentType)
        End Function

        ''' <summary>
        ''' The size of a streamed message is not known here, so only the message is counted.
        ''' </summary>
        Public Overrides Function ReadMessage(stream As IO.Stream, maxSizeOfHeaders As Integer, contentType As String) As Message
            Threading.Interlocked.Increment(m_Counters.MessagesRead)
            Return m_Inner.ReadMessage(stream, maxSizeOfHeaders, contentType)
        End Function

        ''' <summary>
        ''' Counting happens after the inner write returns, so a write that throws adds nothing.
        ''' Count is the message's own length and leaves out the messageOffset bytes in front of it.
        ''' For example, with messageOffset 8 and a 100-byte message, BytesWritten grows by 100.
        ''' </summary>
        Public Overrides Function WriteMessage(message As Message, maxMessageSize As Integer, bufferManager As BufferManager, messageOffset As Integer) As ArraySegment(Of Byte)
            Dim Written As ArraySegment(Of Byte) = m_Inner.WriteMessage(message, maxMessageSize, bufferManager, messageOffset)
            Threading.Interlocked.Increment(m_Counters.MessagesWritten)
            Threading.Interlocked.Add(m_Counters.BytesWritten, Written.Count)
            Return Written
        End Function

        ''' <summary>
        ''' As with the streamed read, only the message is counted, and only once the inner write
        ''' has succeeded.
        ''' </summary>
        Public Overrides Sub WriteMessage(message As Message, stream As IO.Stream)
            m_Inner.WriteMessage(message, stream)
            Threading.Interlocked.Increment(m_Counters.MessagesWritten)
        End Sub
    End Class
End Class
