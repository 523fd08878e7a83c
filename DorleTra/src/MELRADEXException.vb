Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Text


<Serializable()> Public Class MELRADEXException : Inherits Exception
    Protected Property m_cMELRADEX As MELRADEXCommon
    Private m_ErrNumber As Int32 = 0
    Private m_Message As String = ""
    Private m_StackTrace As String = ""
    Private m_EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_None
    Private m_EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.None


    ''' <summary>
    ''' Defaults Trace to True, so the message is logged when the log is active.
    ''' </summary>
    Public Sub New(cMELRADEX As MELRADEXCommon, Message As String, Optional ErrNumber As Integer = 0)
        Me.New(cMELRADEX, Message, True, ErrNumber)
    End Sub
    Public Sub New(cMELRADEX As MELRADEXCommon, Message As String, Trace As Boolean, Optional ErrNumber As Integer = 0)
        Me.m_cMELRADEX = cMELRADEX
        Me.m_Message = Message
        Me.m_ErrNumber = ErrNumber
        ' The decoded API text has to be appended before ToString is logged below, or the log
        ' entry would lack it.
        AddDecodedAPIError()
        ' Or works bitwise on the two integers here, so the block runs when there is either a
        ' number or a non-empty message. With 0 and an empty message, the stack trace stays
        ' empty and nothing is logged.
        If m_ErrNumber Or Len(m_Message) Then
            If m_cMELRADEX IsNot Nothing Then
                m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
            Else
                m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
            End If
            If Trace AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                m_cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), True, True)
            End If
        End If
    End Sub

    Public Property AppValue1 As Int16
    Public Property AppValue2 As Int16

    ''' <summary>
    ''' Negative numbers get their decoded API text appended once. The Contains check keeps
    ''' repeated sets of ErrNumber from duplicating that text.
    ''' </summary>
    Private Sub AddDecodedAPIError()
        If m_ErrNumber < 0 Then
            Dim msg As String = MELRADEXCommon.DecodeAPIError(-m_ErrNumber)
            If Len(msg) > 0 AndAlso Not m_Message.Contains(msg) Then
                m_Message &= vbCrLf & msg
            End If
        End If
    End Sub


    Public Sub New(Message As String, InnerException As Exception)
        Me.New(Message, InnerException, True)
    End Sub
    ''' <summary>
    ''' This constructor allows the caller to specify a message to display, but if InnerException is also provided then that message will be appended with the InnerException message.
    ''' <para>Set Trace = True if you want the exception message and stack trace to be written to the Debug and trace listeners, including to the MELRADEX LogFile.
    ''' Set Trace=False if the exception will be rethrown or otherwise handled in a way that the exception will be traced elsewhere.</para>
    ''' </summary>
    ''' <param name="Message">A message with info on what action was taking place.  Pass Nothing or vbNullstring if no additional info is to be provided.</param>
    ''' <param name="InnerException">Provide the original exception that should be wraped by this exception.  Pass Nothing or omit if there is no InnerException.  InnerException can itself be a MELRADEXException.</param>
    ''' <param name="Trace">Set Trace=True if you want the exception message and stack trace to be written to the Debug and trace listeners, including to the MELRADEX LogFile.
    ''' Set Trace=False if the exception will be rethrown or otherwise handled in a way that the exception will be traced elsewhere.</param>
    Public Sub New(Message As String, InnerException As Exception, Trace As Boolean)
        ' The base message is left empty because Message is overridden to return m_Message.
        MyBase.new("", InnerException)

        ' This constructor always uses number 1010, Warning severity and the Exception
        ' category, whatever the type of the inner exception.
        Me.m_ErrNumber = 1010
        Me.m_EventCategory = MELRADEXCommon.EventCategory.Exception
        Me.m_EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning
        Me.m_Message = Message
        If Me.m_Message Is Nothing Then Me.m_Message = ""
        If InnerException IsNot Nothing Then
            ' The inner exception's own trace is preferred. If it is Nothing or was never
            ' thrown, its trace is empty and the current call stack is used instead.
            m_StackTrace = MELRADEXCommon.MELRADEX_RemoveStringsInParens(InnerException.StackTrace)
        End If
        If Len(m_StackTrace) = 0 Then
            If m_cMELRADEX IsNot Nothing Then
                m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
            Else
                m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
            End If
        End If
        ' No MELRADEXCommon instance is passed here, so logging goes through the shared
        ' MELRADEXMsgManager4 instance. Nothing is logged until that instance is initialized.
        If Trace AndAlso MELRADEXMsgManager4.IsMELRADEXCommonInitialized _
                AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
            Dim msg As String = ToString()
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(msg, True, True)
        End If
    End Sub


    ''' <summary>
    ''' This constructor allows the caller to specify a message to display, but if the Exception is also provided then that message will be appended with the Exception message.
    ''' If the exception is a MELRADEXException then all properties will be copied from it.
    ''' <para>Set Trace = True if you want the exception message and stack trace to be written to the Debug and trace listeners, including to the MELRADEX LogFile.
    ''' Set Trace=False if the exception will be rethrown or otherwise handled in a way that the exception will be traced elsewhere.</para>
    ''' </summary>
    ''' <param name="cMELRADEX">Pass the object reference for the instanced MELRADEXCommon object for this workstation and user.  Pass Nothing when there is no instanced cMELRADEX object.</param>
    ''' <param name="Exception">Provide the original exception that should be wraped by this exception.  Pass Nothing or omit if there is no Exception.  Can be a MELRADEXException.</param>
    ''' <param name="Number">The ErrNumber that will be assigned to this exception.  Omit or pass 0 to set it from the Exception type and use 1024 if the Exception type is not recognized.</param>
    ''' <param name="Desc">Any additional information that needs to be logged to specify what action was taking place.</param>
    ''' <param name="EventSeverity">The severity of the exception, 0 = use from Exception object if it is a MELRADEXException, MELRADEXCommon.EventSeverity.Event_Warning if not provided.</param>
    ''' <param name="EventCategory">The category of the exception, EventCategory.None = use from Exception object if it is a MELRADEXException, EventCategory.Exception if not provided.</param>
    ''' <param name="Suffix">Any additional information that needs to be logged at the end of Desc.  For example:   "Filename=file1.txt".</param>
    Public Sub New(cMELRADEX As MELRADEXCommon, Optional Exception As Exception = Nothing, _
            Optional Number As Integer = 0, Optional Desc As String = "", _
            Optional EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning, _
            Optional EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.Exception, Optional Suffix As String = "")
        ' Same as the overload below, with Trace set to True.
        Me.New(cMELRADEX, True, Exception, Number, Desc, EventSeverity, EventCategory, Suffix)

    End Sub
    ''' <summary>
    ''' This constructor allows the caller to specify a message to display, but if the Exception is also provided then that message will be appended with the Exception message.
    ''' If the exception is a MELRADEXException then all properties will be copied from it.
    ''' <para>Set Trace = True if you want the exception message and stack trace to be written to the Debug and trace listeners, including to the MELRADEX LogFile.
    ''' Set Trace=False if the exception will be rethrown or otherwise handled in a way that the exception will be traced elsewhere.</para>
    ''' </summary>
    ''' <param name="cMELRADEX">Pass the object reference for the instanced MELRADEXCommon object for this workstation and user.  Pass Nothing when there is no instanced cMELRADEX object.</param>
    ''' <param name="Exception">Provide the original exception that should be wraped by this exception.  Pass Nothing or omit if there is no Exception.  Can be a MELRADEXException.</param>
    ''' <param name="Number">The ErrNumber that will be assigned to this exception.  Omit or pass 0 to set it from the Exception type and use 1024 if the Exception type is not recognized.</param>
    ''' <param name="Desc">Any additional information that needs to be logged to specify what action was taking place.</param>
    ''' <param name="EventSeverity">The severity of the exception, 0 = use from Exception object if it is a MELRADEXException, MELRADEXCommon.EventSeverity.Event_Warning if not provided.</param>
    ''' <param name="EventCategory">The category of the exception, EventCategory.None = use from Exception object if it is a MELRADEXException, EventCategory.Exception if not provided.</param>
    ''' <param name="Suffix">Any additional information that needs to be logged at the end of Desc.  For example:   "Filename=file1.txt".</param>
    Public Sub New(cMELRADEX As MELRADEXCommon, Trace As Boolean, Optional Exception As Exception = Nothing, _
            Optional Number As Integer = 0, Optional Desc As String = "", _
            Optional EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning, _
            Optional EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.Exception, Optional Suffix As String = "")
        Me.m_cMELRADEX = cMELRADEX
        ' Stack traces are captured only for a numeric severity of 30 or above; lower
        ' severities keep an empty trace. ToString prints the trace only above 20, so a trace
        ' captured here is always printed.
        If EventSeverity >= 30 Then
            If Exception Is Nothing Then
                If m_cMELRADEX IsNot Nothing Then
                    m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
                Else
                    m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
                End If
            Else
                ' For a thrown exception, its own trace is preferred over the current call
                ' stack.
                m_StackTrace = MELRADEXCommon.MELRADEX_RemoveStringsInParens(Exception.StackTrace)
                'The old 32 bit version didn't put InnerException info onto the stack trace info, so that can end up as an empty string.  The new 64 bit EXE does.
                If Len(m_StackTrace) = 0 Then
                    If m_cMELRADEX IsNot Nothing Then
                        m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
                    Else
                        m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
                    End If
                End If
            End If
        Else
            m_StackTrace = ""
        End If
        ' m_ErrNumber and m_Message are still 0 and empty at this point, so AddNew's results
        ' become this exception's values.
        AddNew(Exception, Number, Desc, EventSeverity, EventCategory, Suffix)

        ' Logging comes after AddNew so the entry carries the merged message and number.
        If Trace AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
            Dim msg As String = ToString()
            m_cMELRADEX.cMELRADEXLog.InsertMsg(msg, True, True)
        End If
    End Sub
    Public Sub New(cMELRADEX As MELRADEXCommon, EventSeverity As MELRADEXCommon.EventSeverity, EventCategory As MELRADEXCommon.EventCategory, Message As String, _
            ErrNumber As Integer, StackTrace As String, Optional InnerException As Exception = Nothing)
        ' Same as the overload below, with Trace set to True.
        Me.New(cMELRADEX, EventSeverity, EventCategory, Message, ErrNumber, StackTrace, True, InnerException)
    End Sub
    ''' <summary>
    ''' Values are taken as given, with no mapping from the exception type. An InnerException
    ''' still shows up in ToString, because the message chain walks it.
    ''' </summary>
    Public Sub New(cMELRADEX As MELRADEXCommon, EventSeverity As MELRADEXCommon.EventSeverity, EventCategory As MELRADEXCommon.EventCategory, Message As String, _
            ErrNumber As Integer, StackTrace As String, Trace As Boolean, Optional InnerException As Exception = Nothing)
        MyBase.new("", InnerException)

        Me.m_cMELRADEX = cMELRADEX
        Me.m_ErrNumber = ErrNumber
        Me.m_EventSeverity = EventSeverity
        Me.m_EventCategory = EventCategory
        Me.m_Message = Message
        Me.m_StackTrace = StackTrace
        ' An empty StackTrace argument means the current call stack is used.
        If Len(m_StackTrace) = 0 Then
            If m_cMELRADEX IsNot Nothing Then
                m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
            Else
                m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
            End If
        End If
        AddDecodedAPIError()
        If Trace AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
            Dim msg As String = ToString()
            m_cMELRADEX.cMELRADEXLog.InsertMsg(msg, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Merges another exception and text into this one. An existing ErrNumber is kept. Severity
    ''' is only ever raised, and category changes only together with it. Number 0 with an
    ''' exception derives the number from the exception type, Int32.MinValue forces no number,
    ''' and any other value is used as given.
    ''' </summary>
    Public Sub AddNew(Optional Exception As Exception = Nothing, _
            Optional Number As Integer = 0, Optional Desc As String = "", _
            Optional EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_None, _
            Optional EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.None, Optional Suffix As String = "")
        Dim msg As String
        Dim nErrNumber As Integer
        Dim nApiErr As Integer
        Dim sMessage As String = ""
        Dim ExMsg As String
        If Number = 0 AndAlso Exception IsNot Nothing Then
            ' A wrapped MELRADEXException keeps its own number, severity and category. If its
            ' number is 0, it gets 1046 so that the wrapper still carries a number.
            If TypeOf Exception Is MELRADEXException Then
                Dim MELRADEXEx As MELRADEXException = CType(Exception, MELRADEXException)
                nErrNumber = MELRADEXEx.ErrNumber
                If nErrNumber = 0 Then nErrNumber = 1046
                If EventSeverity = MELRADEXCommon.EventSeverity.Event_None Then EventSeverity = MELRADEXEx.EventSeverity
                If EventCategory = MELRADEXCommon.EventCategory.None Then EventCategory = MELRADEXEx.EventCategory
            ElseIf TypeOf Exception Is UnauthorizedAccessException Then
                ' Negative numbers fall in the API error range. ErrNumberFormatted and the
                ' logged text decode them through DecodeAPIError.
                nErrNumber = -5
            ElseIf TypeOf Exception Is NullReferenceException Then
                nErrNumber = 1025
            ElseIf TypeOf Exception Is AppDomainUnloadedException Then
                nErrNumber = 1026
            ElseIf TypeOf Exception Is ApplicationException Then
                nErrNumber = 1026
            ElseIf TypeOf Exception Is ArgumentNullException Then
                nErrNumber = 1029
            ElseIf TypeOf Exception Is ArgumentOutOfRangeException Then
                nErrNumber = 1030
            ElseIf TypeOf Exception Is System.DuplicateWaitObjectException Then
                nErrNumber = 1038
            ElseIf TypeOf Exception Is ArgumentException Then
                nErrNumber = 1028
            ElseIf TypeOf Exception Is System.DivideByZeroException Then
                nErrNumber = 1036
            ElseIf TypeOf Exception Is System.NotFiniteNumberException Then
                nErrNumber = 1043
            ElseIf TypeOf Exception Is System.OverflowException Then
                nErrNumber = 1045
            ElseIf TypeOf Exception Is ArithmeticException Then
                nErrNumber = 1031
            ElseIf TypeOf Exception Is ArrayTypeMismatchException Then
                nErrNumber = 1032
            ElseIf TypeOf Exception Is System.BadImageFormatException Then
                nErrNumber = 1033
            ElseIf TypeOf Exception Is System.CannotUnloadAppDomainException Then
                nErrNumber = 1034
            ElseIf TypeOf Exception Is System.DllNotFoundException Then
                nErrNumber = 1037
            ElseIf TypeOf Exception Is System.FormatException Then
                nErrNumber = 1039
            ElseIf TypeOf Exception Is System.IndexOutOfRangeException Then
                nErrNumber = 1040
            ElseIf TypeOf Exception Is System.InvalidCastException Then
                nErrNumber = 1041
            ElseIf TypeOf Exception Is System.ObjectDisposedException Then
                nErrNumber = 1044
            ElseIf TypeOf Exception Is System.InvalidOperationException Then
                nErrNumber = 1042
            ElseIf TypeOf Exception Is System.IO.DirectoryNotFoundException Then
                nErrNumber = -3
            ElseIf TypeOf Exception Is System.IO.DriveNotFoundException Then
                nErrNumber = -15
            ElseIf TypeOf Exception Is System.IO.EndOfStreamException Then
                nErrNumber = -38
            ElseIf TypeOf Exception Is System.IO.FileLoadException Then
            ElseIf TypeOf Exception Is System.IO.FileNotFoundException Then
                nErrNumber = -2
            ElseIf TypeOf Exception Is System.IO.InternalBufferOverflowException Then
            ElseIf TypeOf Exception Is System.IO.InvalidDataException Then
                nErrNumber = -13
            ElseIf TypeOf Exception Is System.IO.PathTooLongException Then
                nErrNumber = -123

                'System.Data.ConstraintException   A constraint was violated. 
                'System.Data.DataException   An exception occurred in an ADO.NET component.    
                '(Other ADO.NET exceptions derive from the DataException class.) 
                'System.Data.DBConcurrencyException  An attempt to update or delete a row in a DataSet is unsuccessful, 
                'and a reconciliation error occurs. 
                'System.Data.DeletedRowInaccessibleException  An attempt is made to access a deleted DataRow. 
                'System.Data.DuplicateNameException  An attempt is made to add two identical DataRelation or DataTable objects 
                'to a DataSet. 
                'System.Data.EvaluateException   A calculated expression contains a syntax error, 
                'or is not supported. 
                'System.Data.InRowChangingEventException  A call is made to the EndEdit method during the RowChanging event. 
                'System.Data.InvalidConstraintException  An invalid Constraint is added, or constraint modifications 
                'make the ConstraintCollection invalid. 
                'System.Data.InvalidExpressionException  A calculated column cannot be created because the expression 
                'contains an invalid syntax, or the expression refers to a column that does not exist. 
                'System.Data.MissingPrimaryKeyException  An operation is attempted on a row, while the table that contains 
                'the row requires the table to have a PrimaryKey. 
                'System.Data.NoNullAllowedException   An attempt is made to assign the value DBNull to a column 
                'for which AllowDBNull is false. 
                'System.Data.OperationAbortedException  An operation occurs outside a transaction. 
                'System.Data.RowNotInTableException  A call is made to the DataRow that does not belong to a DataTable. 
                'System.Data.SyntaxErrorException  A calculated expression contains incorrect syntax. 
                'System.Data.SyntaxErrorException  In a filter expression, a number contains an incorrect syntax 
                'System.Data.TypedDataSetGeneratorException  A name conflict occurs while generating a typed DataSet. 
                'System.Data.VersionNotFoundException  An attempt is made to access a version of a DataRow that was removed. 

            ElseIf TypeOf Exception Is System.Data.ConstraintException Then
                nErrNumber = 1047
            ElseIf TypeOf Exception Is System.Data.DBConcurrencyException Then
                nErrNumber = 1049
            ElseIf TypeOf Exception Is System.Data.DeletedRowInaccessibleException Then
                nErrNumber = 1050
            ElseIf TypeOf Exception Is System.Data.DuplicateNameException Then
                nErrNumber = 1051
            ElseIf TypeOf Exception Is System.Data.EvaluateException Then
                nErrNumber = 1052
            ElseIf TypeOf Exception Is System.Data.InRowChangingEventException Then
                nErrNumber = 1053
            ElseIf TypeOf Exception Is System.Data.InvalidConstraintException Then
                nErrNumber = 1054
            ElseIf TypeOf Exception Is System.Data.MissingPrimaryKeyException Then
                nErrNumber = 1056
            ElseIf TypeOf Exception Is System.Data.NoNullAllowedException Then
                nErrNumber = 1057
            ElseIf TypeOf Exception Is System.Data.OperationAbortedException Then
                nErrNumber = 1058
            ElseIf TypeOf Exception Is System.Data.RowNotInTableException Then
                nErrNumber = 1059
            ElseIf TypeOf Exception Is System.Data.SyntaxErrorException Then
                nErrNumber = 1060
            ElseIf TypeOf Exception Is System.Data.SyntaxErrorException Then
                nErrNumber = 1061
            ElseIf TypeOf Exception Is System.Data.TypedDataSetGeneratorException Then
                nErrNumber = 1062
            ElseIf TypeOf Exception Is System.Data.VersionNotFoundException Then
                nErrNumber = 1063
            ElseIf TypeOf Exception Is System.Data.InvalidExpressionException Then
                nErrNumber = 1055
            ElseIf TypeOf Exception Is System.Data.DataException Then
                nErrNumber = 1048

            Else
                nErrNumber = 1024
            End If
            ' Applies only if the caller and any wrapped MELRADEXException both left severity
            ' at Event_None. Category is then reset along with it, so a category passed alone
            ' is replaced.
            If EventSeverity = MELRADEXCommon.EventSeverity.Event_None Then
                EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning
                EventCategory = MELRADEXCommon.EventCategory.Exception
            End If
        ElseIf Number = Int32.MinValue Then
            nErrNumber = 0
        Else
            nErrNumber = Number
        End If

        ExMsg = MELRADEX_ExceptionMessage(Exception)
        ' Desc and the exception text are joined on separate lines, and the shorter one is
        ' dropped if the longer already contains it. For example, Desc "Save failed" with
        ' ExMsg "System.IO.IOException: disk full" gives both on two lines, while Desc "disk
        ' full" gives ExMsg alone.
        If Len(Desc) = 0 Then
            sMessage = ExMsg
        ElseIf Len(ExMsg) > 0 Then
            If Len(ExMsg) > Len(Desc) Then
                If ExMsg.Contains(Desc) Then
                    sMessage = ExMsg
                Else
                    sMessage = Desc & vbCrLf & ExMsg
                End If
            Else
                If Desc.Contains(ExMsg) Then
                    sMessage = Desc
                Else
                    sMessage = Desc & vbCrLf & ExMsg
                End If
            End If
        Else
            sMessage = Desc
        End If

        ' nApiErr is the positive form of a negative number. For example, -5 becomes 5 and is
        ' passed to DecodeAPIError.
        If nErrNumber < 0 Then
            nApiErr = -nErrNumber
        End If

        If nApiErr Then
            If nErrNumber = 0 Then nErrNumber = -(nApiErr And &HFFFF&)

            msg = MELRADEXCommon.DecodeAPIError(nApiErr)
            If Len(msg) > 0 Then
                If Len(sMessage) = 0 Then
                    sMessage = msg
                ElseIf Not sMessage.Contains(msg) Then
                    sMessage = sMessage & vbCrLf & msg
                End If
            End If
        End If
        ' The suffix always goes last and is added only once.
        If Len(Suffix) > 0 AndAlso Not sMessage.Contains(Suffix) Then
            sMessage = sMessage & vbCrLf & Suffix
        End If

        If m_ErrNumber = 0 Then m_ErrNumber = nErrNumber
        ' New text is joined to any existing message. "Loading" becomes "Loading. text",
        ' "Loading." becomes "Loading. text", and a message ending in a space or CRLF is
        ' continued directly.
        If Len(m_Message) Then
            If Right(m_Message, Len(vbCrLf)) = vbCrLf OrElse Right(m_Message, 1) = " " Then
                ' Adding on to the previous line that ended in a given Message, so concatenate the rest of the sMessage to it.
                m_Message &= sMessage
            ElseIf Right(m_Message, 1) = "." Then
                m_Message &= " " & sMessage
            Else
                m_Message &= ". " & sMessage
            End If
        Else
            m_Message = sMessage
        End If
        ' The comparison is strict, so an equal severity keeps the existing category.
        If EventSeverity > m_EventSeverity Then
            m_EventSeverity = EventSeverity
            m_EventCategory = EventCategory
        End If
    End Sub
    ''' <summary>
    ''' Returns the accumulated text. The empty base message is never used.
    ''' </summary>
    Public Overrides ReadOnly Property Message As String
        Get
            Return m_Message
        End Get
    End Property
    ''' <summary>
    ''' Nothing is stored as "", so the Contains and Length calls in AddMessage and
    ''' AddMessagePrefix work on it.
    ''' </summary>
    Public Sub SetMessage(NewMessage As String)
        Me.m_Message = NewMessage
        If Me.m_Message Is Nothing Then Me.m_Message = ""
    End Sub
    ''' <summary>
    ''' The check is a substring test, so text already present anywhere in the message is not
    ''' added again.
    ''' </summary>
    Public Sub AddMessage(NewMessage As String)
        If NewMessage IsNot Nothing AndAlso Not m_Message.Contains(NewMessage) Then
            If m_Message.Length > 0 Then m_Message &= vbCrLf
            m_Message &= NewMessage
        End If
    End Sub
    Public Sub AddMessagePrefix(NewMessage As String)
        If NewMessage IsNot Nothing AndAlso Not m_Message.Contains(NewMessage) Then
            If m_Message.Length > 0 Then
                m_Message = NewMessage & vbCrLf & m_Message
            Else
                m_Message = NewMessage
            End If
        End If
    End Sub


    Public Overrides ReadOnly Property StackTrace As String
        Get
            Return m_StackTrace
        End Get
    End Property
    ''' <summary>
    ''' Nothing is stored as "" so that AddStackTrace can call Contains and Length.
    ''' </summary>
    Public Sub SetStackTrace(NewStackTrace As String)
        Me.m_StackTrace = NewStackTrace
        If Me.m_StackTrace Is Nothing Then Me.m_StackTrace = ""
    End Sub
    Public Sub AddStackTrace(NewStackTrace As String)
        If NewStackTrace IsNot Nothing AndAlso Not m_StackTrace.Contains(NewStackTrace) Then
            If m_StackTrace.Length > 0 Then m_StackTrace &= vbCrLf
            m_StackTrace &= NewStackTrace
        End If
    End Sub


    Public Property EventSeverity As MELRADEXCommon.EventSeverity
        Get
            Return m_EventSeverity
        End Get
        Set(value As MELRADEXCommon.EventSeverity)
            ' Values of 0 or below are ignored, so severity cannot be cleared back to
            ' Event_None through this property.
            If value > 0 Then m_EventSeverity = value
        End Set
    End Property
    Public Property EventCategory As MELRADEXCommon.EventCategory
        Get
            Return m_EventCategory
        End Get
        Set(value As MELRADEXCommon.EventCategory)
            ' A category of 0 is ignored, so an existing category is never cleared through
            ' this property.
            If value <> 0 Then m_EventCategory = value
        End Set
    End Property
    Public Property ErrNumber As Integer
        Get
            Return m_ErrNumber
        End Get
        Set(value As Integer)
            ' Setting 0 is ignored. A negative value also appends its decoded API text to the
            ' message.
            If value Then
                m_ErrNumber = value
                AddDecodedAPIError()
            End If
        End Set
    End Property
    ''' <summary>
    ''' For example, 5 gives "5", 1024 gives "1024 0x400", and -5 gives "-5 0xfffffffb" followed
    ''' by the decoded text for 5. A negative number shows in hex as its 32-bit two's
    ''' complement.
    ''' </summary>
    Public ReadOnly Property ErrNumberFormatted As String
        Get
            Dim Str As String
            If m_ErrNumber > 0 Then
                If m_ErrNumber > 1000 Then
                    Str = String.Format("{0} 0x{0:x}", m_ErrNumber)
                Else
                    Str = CStr(m_ErrNumber)
                End If
            ElseIf m_ErrNumber < 0 Then
                Str = String.Format("{0} 0x{0:x} {1}", m_ErrNumber, MELRADEXCommon.DecodeAPIError(-m_ErrNumber))
            Else
                Str = ""
            End If
            Return Str
        End Get
    End Property

    ''' <summary>
    ''' Return a message string that decodes the specified exception and lists all of the InnerExceptions and any Data dictionary that has been added.
    ''' </summary>
    ''' <param name="Exception"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MELRADEX_ExceptionMessage(Exception As Exception) As String
        ' Unwind the Exception to collect all of the exception messages into the exception message string.

        Dim ExMsg As New StringBuilder(1024)
        DisplayEx(ExMsg, Exception)
        Return ExMsg.ToString()
    End Function
    ''' <summary>
    ''' Each exception in the chain goes on its own line. An AggregateException contributes only
    ''' its label and its inner exceptions, not its own message or Data. Other types get their
    ''' type name prefixed unless the message already starts with it. MELRADEXException is left
    ''' unprefixed because ToString writes its own header.
    ''' </summary>
    Private Shared Sub DisplayEx(ExMsg As StringBuilder, Ex As Exception)

        If Ex IsNot Nothing Then
            If ExMsg.Length > 0 Then ExMsg.Append(vbCrLf)

            If TypeOf Ex Is AggregateException Then
                ExMsg.Append("AggregateException: ")
                Dim Aex = CType(Ex, AggregateException)
                If Aex.InnerExceptions IsNot Nothing Then
                    For Each ex1 In Aex.InnerExceptions
                        DisplayEx(ExMsg, ex1)
                    Next
                End If
            Else
                If Not TypeOf Ex Is MELRADEXException Then
                    Dim ExName As String = Ex.GetType().ToString()
                    If Not Ex.Message.StartsWith(ExName) Then
                        ExMsg.Append(ExName)
                        ExMsg.Append(": ")
                    End If
                End If
                ExMsg.Append(Ex.Message)
                ExMsg.Append(MELRADEX_ExceptionData(Ex))

                If Ex.InnerException IsNot Nothing Then DisplayEx(ExMsg, Ex.InnerException)
            End If
        End If
    End Sub
    ''' <summary>
    ''' ex must not be Nothing. Each Data entry goes on a new line, and a key or value of
    ''' Nothing is shown as "Nothing".
    ''' </summary>
    Public Shared Function MELRADEX_ExceptionData(ex As Exception) As String
        ' Unwind the Exception Data tree to add to this message
        Dim ExData As String = ""
        If ex.Data IsNot Nothing Then
            For Each kvp As DictionaryEntry In ex.Data
                Dim ExKey As String = "Nothing"
                If kvp.Key IsNot Nothing Then ExKey = kvp.Key.ToString()
                Dim ExValue As String = "Nothing"
                If kvp.Value IsNot Nothing Then ExValue = kvp.Value.ToString()
                ExData &= vbCrLf & "ExKey=" & ExKey & ", ExValue=" & ExValue & "  "
            Next
        End If
        Return ExData
    End Function

    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares the MELRADEXCommon instance and the
    ''' InnerException with the original.
    ''' </summary>
    Public Function Clone() As MELRADEXException
        Dim spiex As MELRADEXException = CType(MemberwiseClone(), MELRADEXException)
        spiex.m_cMELRADEX = Me.m_cMELRADEX
        Return spiex
    End Function

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function
    ''' <summary>
    ''' The output is a header with severity, category and any nonzero number and AppValues,
    ''' then the full message chain including inner exceptions. The stack trace follows only
    ''' above severity 20. Every line is prefixed with Indent spaces. {0:n0} groups digits by
    ''' the current culture, so 12345 gives "12,345" in English.
    ''' </summary>
    Public Overloads Function ToString(Indent As Integer) As String
        Dim Message As String
        Dim sIndent As String = ""
        If Indent > 0 Then sIndent = New String(" "c, Indent)
        Dim sExLine As String = ""
        If m_ErrNumber Then sExLine = ", ErrNumber=" & ErrNumberFormatted
        If AppValue1 Then sExLine &= String.Format(", AppValue1={0:n0}", AppValue1)
        If AppValue2 Then sExLine &= String.Format(", AppValue2={0:n0}", AppValue2)
        Message = String.Format(sIndent & "MELRADEXException EventSeverity={0}, EventCategory={1}", m_EventSeverity.ToString, m_EventCategory.ToString) & sExLine _
            & vbCrLf & sIndent & Replace(MELRADEX_ExceptionMessage(Me), vbCrLf, vbCrLf & sIndent)

        If m_EventSeverity > 20 AndAlso Len(m_StackTrace) > 0 Then
            Message &= vbCrLf & sIndent & Replace(m_StackTrace, vbCrLf, vbCrLf & sIndent)
        End If
        Return Message
    End Function

End Class


''' <summary>
''' Serializable copy used to pass an error across a WCF contract. The Order values fix the
''' member order on the wire, so changing names or order breaks the peer that reads it.
''' </summary>
<DataContract()> Public Class MELRADEXExceptionData


    <DataMember(Order:=1)> Public Property ErrNumber As Integer
    <DataMember(Order:=2)> Public Property Message As String
    <DataMember(Order:=3)> Public Property StackTrace As String
    <DataMember(Order:=4)> Public Property EventSeverity As MELRADEXCommon.EventSeverity
    <DataMember(Order:=5)> Public Property EventCategory As MELRADEXCommon.EventCategory
    <DataMember(Order:=6)> Public Property InnerExceptionText As String
    <DataMember(Order:=7)> Public Property AppValue1 As Int16
    <DataMember(Order:=8)> Public Property AppValue2 As Int16

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function
    Public Overloads Function ToString(Indent As Integer) As String
        Dim Message As String
        Dim sIndent As String = ""
        If Indent > 0 Then sIndent = New String(" "c, Indent)
        Dim sExLine As String = ""
        ' Negative numbers are shown as a positive DLLErrNumber. For example, -5 gives
        ' "DLLErrNumber=5 0x5" followed by the decoded text.
        If ErrNumber > 0 Then
            sExLine = ", ErrNumber=" & ErrNumber.ToString()
        ElseIf ErrNumber < 0 Then
            sExLine = String.Format(", DLLErrNumber={0} 0x{0:x} {1}", -ErrNumber, MELRADEXCommon.DecodeAPIError(-ErrNumber))
        End If
        If AppValue1 Then sExLine &= String.Format(", AppValue1={0:n0}", AppValue1)
        If AppValue2 Then sExLine &= String.Format(", AppValue2={0:n0}", AppValue2)
        Message = String.Format(sIndent & "MELRADEXExceptionData EventSeverity={0}, EventCategory={1}", Me.EventSeverity.ToString, Me.EventCategory.ToString) & sExLine _
            & vbCrLf & sIndent & "Message=" & Me.Message
        If EventSeverity > 20 Then
            Message = Message & vbCrLf & sIndent & String.Format("StackTrace={0}", StackTrace)
        End If
        If Len(InnerExceptionText) > 0 Then
            Message = Message & vbCrLf & sIndent & Replace(InnerExceptionText, vbCrLf, vbCrLf & sIndent)
        End If
        Return Message
    End Function

    ''' <summary>
    ''' Uses the same layout as DisplayEx, but ExceptionDetail exposes the type only as a name
    ''' string, so the check is made on that text.
    ''' </summary>
    Public Shared Function MELRADEX_ExceptionDetailsMessage(ExceptionDet As ServiceModel.ExceptionDetail) As String
        Dim ExMsg As New StringBuilder(512)
        Dim Ex = ExceptionDet
        While Ex IsNot Nothing
            If ExMsg.Length > 0 Then ExMsg.Append(vbCrLf)
            If Not Ex.Type.EndsWith("MELRADEXException") AndAlso Not Ex.Message.StartsWith(Ex.Type) Then
                ExMsg.Append(Ex.Type)
                ExMsg.Append(": ")
            End If
            ExMsg.Append(Ex.Message)
            Ex = Ex.InnerException
        End While
        Return ExMsg.ToString()
    End Function

    Public Sub New()
    End Sub
    ''' <summary>
    ''' The inner exception is flattened to text, because only the data members cross the
    ''' contract.
    ''' </summary>
    Public Sub New(MELRADEXEx As MELRADEXException)
        With MELRADEXEx
            ErrNumber = .ErrNumber
            Message = .Message
            StackTrace = .StackTrace
            Me.EventSeverity = .EventSeverity
            Me.EventCategory = .EventCategory
            AppValue1 = MELRADEXEx.AppValue1
            AppValue2 = MELRADEXEx.AppValue2
            If .InnerException IsNot Nothing Then InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(.InnerException)
        End With
    End Sub
    Public Sub New(sourceException As Exception)
        ' Casting Nothing to MELRADEXCommon picks the overload that maps the exception through
        ' AddNew rather than the (Message, InnerException) overload. With no MELRADEXCommon
        ' instance that overload writes nothing to the log.
        With New MELRADEXException(CType(Nothing, MELRADEXCommon), sourceException)
            ErrNumber = .ErrNumber
            Message = .Message
            StackTrace = .StackTrace
            EventSeverity = .EventSeverity
            EventCategory = .EventCategory
            AppValue1 = .AppValue1
            AppValue2 = .AppValue2
            If .InnerException IsNot Nothing Then InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(.InnerException)
        End With
    End Sub
    Public Sub New(cMELRADEX As MELRADEXCommon, ex As Exception)
        ' Goes through AddNew mapping with Trace on, so this logs when the log of the given
        ' MELRADEXCommon instance is active.
        With New MELRADEXException(cMELRADEX, ex)
            ErrNumber = .ErrNumber
            Message = .Message
            StackTrace = .StackTrace
            EventSeverity = .EventSeverity
            EventCategory = .EventCategory
            AppValue1 = .AppValue1
            AppValue2 = .AppValue2
            If .InnerException IsNot Nothing Then InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(.InnerException)
        End With
    End Sub
    Public Sub New(ErrNumber As Integer, Message As String, EventSeverity As MELRADEXCommon.EventSeverity, EventCategory As MELRADEXCommon.EventCategory)
        Me.ErrNumber = ErrNumber
        Me.Message = Message
        Me.EventSeverity = EventSeverity
        Me.EventCategory = EventCategory
        ' The trace is taken at construction time, since there is no exception to take one
        ' from.
        StackTrace = MELRADEXCommon.StackTrace(False, 1)
    End Sub

    ''' <summary>
    ''' InnerExceptionText is folded back into the message because no inner exception object
    ''' survives the contract. Trace is False so rebuilding does not log the error a second
    ''' time. An empty StackTrace is replaced with the local call stack.
    ''' </summary>
    Public Function CreateMELRADEXException(cMELRADEX As MELRADEXCommon) As MELRADEXException
        Dim Message As String = Me.Message
        If Len(InnerExceptionText) > 0 Then Message &= vbCrLf & InnerExceptionText
        Dim MELRADEXEx = New MELRADEXException(cMELRADEX, Me.EventSeverity, Me.EventCategory, Message, Me.ErrNumber, Me.StackTrace, False, Nothing)
        MELRADEXEx.AppValue1 = Me.AppValue1
        MELRADEXEx.AppValue2 = Me.AppValue2
        Return MELRADEXEx
    End Function

    ''' <summary>
    ''' Shallow copy is enough, because every member is a value type, an enum or a string.
    ''' </summary>
    Public Function Clone() As MELRADEXExceptionData
        Dim Ex As MELRADEXExceptionData = CType([MemberwiseClone](), MELRADEXExceptionData)
        Return Ex
    End Function

End Class
