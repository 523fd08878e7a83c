Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MELRADEXDBLib4
Imports DorleTra

Partial Public Class SyncDBAccess

#Region " MELRADEX_Control access routines"

    '-------------------------------------------------------------------------------
    ' Get routines for MELRADEX_Control Max String size in db
    'Get routines for MELRADEX_Control value.  set Error Recovery in case of error
    'These all are the same except for the Default Value type. When ADO is
    ' called with the DefaultValue parameter, the type is checked and can cause an
    ' error if it doesn't match exactly.  Thus we have separate routines based on
    ' type.  All GetNumIncrement calls are longs which can end up in DBnull
    ' when no matching record is found.
    '-------------------------------------------------------------------------------
    Private Const m_SQLGetInt As String = "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Private Const m_SQLGetDate As String = "SELECT DateValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Private Const m_SQLGetDec As String = "SELECT CurrencyValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Private Const m_SQLGetFloat As String = "SELECT FloatValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Private Const m_SQLGetString As String = "SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    ''' <summary>
    ''' Every insert supplies all ten columns: 0 for the numeric columns, 1/1/1900 for DateValue and
    ''' "" for the text. The one exception is the column the calling overload fills with NewValue.
    ''' </summary>
    Private Const m_SQLInsertCtl As String = "" & _
                "INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [Integer2Value], [ItemDescription], " & _
                "[ItemName], [AlterDate], [AlterUser], [StringValue]) " & _
                "VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @Integer2Value, @ItemDescription, @ItemName, @AlterDate, @AlterUser, @StringValue)"
    ''' <summary>
    ''' The WHERE repeats the IntegerValue read earlier. If another process changed it in between,
    ''' the UPDATE affects zero rows and the caller re-reads and tries again.
    ''' </summary>
    Private Const m_SQLIncrCtl As String = "" & _
                "UPDATE MELRADEX_Control " & _
                "SET IntegerValue = @IntegerValue, AlterDate = @AlterDate, AlterUser = @AlterUser " & _
                "WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue"

    ''' <summary>
    ''' Same optimistic match on CurrencyValue, used by the Decimal routines.
    ''' </summary>
    Private Const m_SQLIncrDecCtl As String = "" & _
            "UPDATE MELRADEX_Control " & _
            "SET CurrencyValue = @CurrencyValue, AlterDate = @AlterDate, AlterUser = @AlterUser " & _
            "WHERE ItemName = @ItemName and CurrencyValue = @Original_CurrencyValue"
    <ThreadStatic()> Private m_cADONet As MELRADEXAdoNet
    <ThreadStatic()> Private m_LocalAdoNetClass As Boolean

    '-------------------------------------------------------------------------------
    'Routine to set limit errors so that error recovery occurs to handle deadlock
    ' The return column is called Value.
    'Controls are tied to Users because some database types (Sql Server e.g.)
    ' do retrieval with a lock until complete.  This can cause serious performance
    ' problems when other processes are trying to update the same record (deadlocks).
    'This routine and ControlValueSet prevent deadlocks by using a retry algorithm
    ' when another user is updating the control record, usually for post processing
    'of a copy/move operation. To get a control value,
    ' we select it.  Later we call ControlValueSet which uses an optimistic
    ' locking technique to update the value.  In this case it will again try to
    ' select the value.  When that succeeds, it checks to see if the value has changed
    ' since we got it. If it has, ControlValueSet returns to the caller, otherwise it updates
    ' the value given to it.  The updating technique is different based on the type of
    ' value the control holds.  Access doesn't support the TimeStamp option on the
    ' "standard" .Net data provider so we must incr by hand.  Sql Server does provide
    ' TimeStamps so optimistic locking is automatic and just requires that ControlValueSet
    ' returns a failure if any records we attempt to update are zero. On Access, .Net
    ' doesn't provide the rows affected which is why we must do the increment by hand
    ' because it uses field current values in the comparison.
    'This strategy is critical for the 7 process model (and higher of course).  Here
    ' for example, when two or more Compare processes are looking for work to do
    ' all at the same time.
    'These must always be used in a thread sync lock m_cADONet.ClassLock
    '-------------------------------------------------------------------------------
    Public Function ControlValueGet(ItemName As String, DefaultValue As String) As String
        ' Reads StringValue. A missing row (Value Nothing) or a NULL column returns DefaultValue,
        ' and a stored empty string is returned as "". ClassLock is a Mutex, so a thread that
        ' already holds it can call this and the other control routines without blocking itself.
        Dim RtnLevel As Integer = 0

        Try
            ' The lock spans the read so it doesn't interleave with a Set or increment on the same
            ' m_cADONet from another thread. m_cADONet must be set before any control routine is
            ' called.
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueGet", -2)
            Dim Value As Object = Nothing
            m_cADONet.ExecuteCmd(m_SQLGetString, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
            If Value Is Nothing OrElse IsDBNull(Value) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = cMELRADEX.MELRADEX_StringFromObj(Value)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & ControlValueGet, True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Reads IntegerValue, and a missing row or NULL gives DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Integer) As Integer
        Dim RtnLevel As Integer = 0

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueGet", -2)
            Dim Value As Object = Nothing
            m_cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
            If Value Is Nothing OrElse IsDBNull(Value) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CInt(Value)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & ControlValueGet, True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Booleans share the IntegerValue column with the Integer overloads: 0 reads as False and any
    ''' other value as True. Use one type per ItemName.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Boolean) As Boolean
        Dim RtnLevel As Integer = 0

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueGet", -2)
            Dim Value As Object = Nothing
            m_cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
            If Value Is Nothing OrElse IsDBNull(Value) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CBool(Value)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & ControlValueGet, True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Reads DateValue, and a missing row or NULL gives DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Date) As Date
        Dim RtnLevel As Integer = 0

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueGet", -2)
            Dim Value As Object = Nothing
            m_cADONet.ExecuteCmd(m_SQLGetDate, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
            If Value Is Nothing OrElse IsDBNull(Value) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CDate(Value)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & ControlValueGet, True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Reads FloatValue, and a missing row or NULL gives DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Double) As Double
        Dim RtnLevel As Integer = 0

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueGet", -2)
            Dim Value As Object = Nothing
            m_cADONet.ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
            If Value Is Nothing OrElse IsDBNull(Value) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CDbl(Value)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & ControlValueGet, True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Reads CurrencyValue, and a missing row or NULL gives DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Decimal) As Decimal
        Dim RtnLevel As Integer = 0

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueGet", -2)
            Dim Value As Object = Nothing
            m_cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
            If Value Is Nothing OrElse IsDBNull(Value) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CDec(Value)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & ControlValueGet, True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    Public Function ControlValueGet(ItemName As String, DefaultValue As Long, Optional ByRef AlterDate As Date = #1/1/1900#, _
                            Optional ByRef DateValue As Date = #1/1/1900#) As Long
        ' A Long is kept in two columns, IntegerValue and CurrencyValue, joined by
        ' MELRADEX_IntegersToLong. The whole row is read, so DateValue and AlterDate come back
        ' ByRef as well. A missing row gives DefaultValue and 1/1/1900 for both dates, and a NULL
        ' in any of the four columns makes CInt or CDate throw.
        Dim RtnLevel As Integer
        Dim dt As New DataTable
        Dim SQL As String = ""
        Dim CurrValue As Long

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueGet", -2)

            m_cADONet.FillDataTable("" & _
                    "SELECT CurrencyValue, IntegerValue, DateValue, AlterDate " & _
                    "FROM MELRADEX_Control " & _
                    "WHERE ItemName=@ItemName", Nothing, CommandType.Text, 600, _
                    New Object() {ItemName}, New String() {"@ItemName"}, False, dt, 0, Nothing, Nothing, False)

            With dt
                If .Rows.Count > 0 Then
                    CurrValue = MELRADEXCommon.MELRADEX_IntegersToLong(CInt(.Rows(0).Item("IntegerValue")), CInt(.Rows(0).Item("CurrencyValue")))
                    DateValue = CDate(.Rows(0).Item("DateValue"))
                    AlterDate = CDate(.Rows(0).Item("AlterDate"))
                Else
                    CurrValue = DefaultValue
                    DateValue = #1/1/1900#
                    AlterDate = #1/1/1900#
                End If
            End With

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & CurrValue, True, True)

        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "SQL=" & SQL, True, False, -1, False, 0, 0, ex, "")
            Throw
        Finally
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
        Return CurrValue
    End Function

    'Save in MELRADEX_Control table
    Public Function ControlValueSet(ItemName As String, NewValue As String, Optional ByRef OriginalValue As String = "", Optional NetUserId As String = "") As Boolean
        ' Writes StringValue with the read-compare-update loop described above. OriginalValue ""
        ' means no check. A non-empty OriginalValue that differs from the stored text returns
        ' False and hands back the stored text in OriginalValue, so the caller can decide and
        ' retry.
        Dim Recs As Integer
        Dim RtnLevel As Integer

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueSet", -2)
            'Make sure we are setup to write control values
            If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId()
            If NewValue Is Nothing Then NewValue = ""
            ' Longer strings are cut to 255 characters with a log entry, so a 300-character value
            ' stores its first 255.
            If Len(NewValue) > 255 Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("String is too long ({0} bytes) and is being truncated to {1} bytes. ", Len(NewValue), 255), True, True) : NewValue = Left(NewValue, 255)
            ' Repeats until one row is written. The UPDATE matches the text read at the top of
            ' this pass, so a change by another process between read and update gives zero rows
            ' and another pass.
            Do

                'This code changes each time a commit takes place. The problem to solve with
                ' a controlvalue is conflicting numbers which can cause problems in
                ' multi-user situations. To avoid deadlocks we use an optimistic locking
                ' strategy. We get the value of the control
                ' Then when we update it we check to be sure that update succeeded.  If
                ' it doesn't we get its current value and try to update it again.  The
                ' current value of the control is always returned to the caller in case
                ' it wants to use it (e.g. it may want to display it to a terminal operator).
                Dim Value As Object = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetString, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                ' Value Nothing means no row. Recs is then set to 1 whatever the insert returned,
                ' so there is only one insert attempt.
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                             CommandType.Text, 600, _
                                   New Object() {0D, #1/1/1900#, 0.0R, 0, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), NewValue}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    If IsDBNull(Value) Then Value = ""
                    If Len(OriginalValue) > 0 AndAlso cMELRADEX.MELRADEX_StringFromObj(Value) <> OriginalValue Then
                        OriginalValue = cMELRADEX.MELRADEX_StringFromObj(Value)
                        Return False
                    End If
                    'Update existing row
                    Recs = m_cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET StringValue = @StringValue, AlterDate = @AlterDate, AlterUser = @AlterUser " & _
                            "WHERE ItemName = @ItemName and StringValue = @Original_StringValue", _
                            CommandType.Text, 600, _
                            New Object() {NewValue, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                          ItemName, cMELRADEX.MELRADEX_StringFromObj(Value)}, _
                            New String() {"@StringValue", "@AlterDate", "@AlterUser", _
                                          "@ItemName", "@Original_StringValue"}, Nothing, False)
                End If
                'Is 0 rows updated an error or not?
                If Recs = 1 Then Exit Do 'Provider says we updated one row - its fine
            Loop
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Writes IntegerValue. Integer.MinValue in OriginalValue means no check, so that value cannot
    ''' be used as an expected value. A mismatch returns False with the stored value in
    ''' OriginalValue.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Integer, Optional ByRef OriginalValue As Integer = Integer.MinValue, Optional NetUserId As String = "") As Boolean
        Dim Recs As Integer
        Dim RtnLevel As Integer

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueSet", -2)
            'Make sure we are setup to write control values
            If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId()
            Do

                'This code changes each time a commit takes place. The problem to solve with
                ' a controlvalue is conflicting numbers which can cause problems in
                ' multi-user situations. To avoid deadlocks we use an optimistic locking
                ' strategy. We get the value of the control
                ' Then when we update it we check to be sure that update succeeded.  If
                ' it doesn't we get its current value and try to update it again.  The
                ' current value of the control is always returned to the caller in case
                ' it wants to use it (e.g. it may want to display it to a terminal operator).
                ' Sql Server is nicer because it provides the ability to use a TimeStamp.
                Dim Value As Object = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                             CommandType.Text, 600, _
                                   New Object() {0D, #1/1/1900#, 0.0R, NewValue, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    If IsDBNull(Value) Then Value = 0
                    If OriginalValue <> Integer.MinValue AndAlso CInt(Value) <> OriginalValue Then
                        OriginalValue = CInt(Value)
                        Return False
                    End If
                    'Update existing row
                    If CInt(Value) = NewValue Then
                        ' When the value is the same, nothing is written and AlterDate and
                        ' AlterUser keep their old values. This still counts as success.
                        cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        Recs = 1
                    Else
                        ' Zero rows here means another process changed the value after the read,
                        ' and Continue Do re-reads it.
                        Recs = m_cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600, _
                                New Object() {NewValue, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                              ItemName, CInt(Value)}, _
                                New String() {"@IntegerValue", "@AlterDate", "@AlterUser", _
                                              "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                    End If
                End If
                'Is 0 rows updated an error or not?
                If Recs <> 1 Then Continue Do 'Provider says it didn't work
                Exit Do 'Provider says we updated one row - its fine
            Loop
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Writes a Boolean into IntegerValue. Boolean has no spare value to act as a sentinel, so
    ''' TestOrigValue turns the OriginalValue check on. With it False, any stored value is
    ''' overwritten.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Boolean, Optional ByRef OriginalValue As Boolean = False, _
                                    Optional ByVal NetUserId As String = "", Optional ByVal TestOrigValue As Boolean = False) As Boolean
        Dim Recs As Integer
        Dim RtnLevel As Integer

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueSet", -2)
            'Make sure we are setup to write control values
            If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId()
            Do

                'This code changes each time a commit takes place. The problem to solve with
                ' a controlvalue is conflicting numbers which can cause problems in
                ' multi-user situations. To avoid deadlocks we use an optimistic locking
                ' strategy. We get the value of the control
                ' Then when we update it we check to be sure that update succeeded.  If
                ' it doesn't we get its current value and try to update it again.  The
                ' current value of the control is always returned to the caller in case
                ' it wants to use it (e.g. it may want to display it to a terminal operator).
                ' Sql Server is nicer because it provides the ability to use a TimeStamp.
                Dim Value As Object = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                             CommandType.Text, 600, _
                                   New Object() {0D, #1/1/1900#, 0.0R, Math.Abs(CInt(NewValue)), 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    If IsDBNull(Value) Then Value = False
                    If TestOrigValue Then
                        If CBool(Value) <> OriginalValue Then
                            OriginalValue = CBool(Value)
                            Return False
                        End If
                    End If
                    'Update existing row
                    If CBool(Value) = NewValue Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        Recs = 1
                    Else
                        ' CInt(True) is -1 in Visual Basic, so Math.Abs stores True as 1 and False
                        ' as 0, here and in the insert above. The WHERE uses the raw stored
                        ' integer, so a row holding 5 still matches.
                        Recs = m_cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600, _
                                New Object() {Math.Abs(CInt(NewValue)), Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                              ItemName, CInt(Value)}, _
                                New String() {"@IntegerValue", "@AlterDate", "@AlterUser", _
                                              "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                    End If
                End If
                'Is 0 rows updated an error or not?
                If Recs <> 1 Then Continue Do 'Provider says it didn't work
                Exit Do 'Provider says we updated one row - its fine
            Loop
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Writes DateValue. The default #2/1/1900#, not the #1/1/1900# used for inserts and NULLs,
    ''' means no check, so that date cannot be an expected value.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Date, Optional ByRef OriginalValue As Date = #2/1/1900#, Optional NetUserId As String = "") As Boolean
        Dim Recs As Integer
        Dim RtnLevel As Integer

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueSet", -2)
            'Make sure we are setup to write control values
            If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId()
            Do

                'This code changes each time a commit takes place. The problem to solve with
                ' a controlvalue is conflicting numbers which can cause problems in
                ' multi-user situations. To avoid deadlocks we use an optimistic locking
                ' strategy. We get the value of the control
                ' Then when we update it we check to be sure that update succeeded.  If
                ' it doesn't we get its current value and try to update it again.  The
                ' current value of the control is always returned to the caller in case
                ' it wants to use it (e.g. it may want to display it to a terminal operator).
                ' Sql Server is nicer because it provides the ability to use a TimeStamp.
                Dim Value As Object = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetDate, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                             CommandType.Text, 600, _
                                   New Object() {0D, NewValue, 0.0R, 0, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    If IsDBNull(Value) Then Value = #1/1/1900#
                    If OriginalValue <> #2/1/1900# AndAlso CDate(Value) <> OriginalValue Then
                        OriginalValue = CDate(Value)
                        Return False
                    End If
                    'Update existing row
                    If CDate(Value) = NewValue Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        Recs = 1
                    Else
                        ' Matches on the DateValue read above, and zero rows sends the loop back
                        ' to re-read.
                        Recs = m_cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET DateValue = @DateValue, AlterDate = @AlterDate, AlterUser = @AlterUser " & _
                                "WHERE ItemName = @ItemName and DateValue = @Original_DateValue", CommandType.Text, 600, _
                                New Object() {NewValue, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                              ItemName, CDate(Value)}, _
                                New String() {"@DateValue", "@AlterDate", "@AlterUser", _
                                              "@ItemName", "@Original_DateValue"}, Nothing, False)
                    End If
                End If
                'Is 0 rows updated an error or not?
                If Recs <> 1 Then Continue Do 'Provider says it didn't work
                Exit Do 'Provider says we updated one row - its fine
            Loop
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Writes FloatValue. Double.MinValue in OriginalValue means no check. Both the check and the
    ''' WHERE use exact equality on the value read back, not a tolerance.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Double, Optional ByRef OriginalValue As Double = Double.MinValue, Optional NetUserId As String = "") As Boolean
        Dim Recs As Integer
        Dim RtnLevel As Integer

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueSet", -2)
            'Make sure we are setup to write control values
            If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId()
            Do

                'This code changes each time a commit takes place. The problem to solve with
                ' a controlvalue is conflicting numbers which can cause problems in
                ' multi-user situations. To avoid deadlocks we use an optimistic locking
                ' strategy. We get the value of the control
                ' Then when we update it we check to be sure that update succeeded.  If
                ' it doesn't we get its current value and try to update it again.  The
                ' current value of the control is always returned to the caller in case
                ' it wants to use it (e.g. it may want to display it to a terminal operator).
                ' Sql Server is nicer because it provides the ability to use a TimeStamp.
                Dim Value As Object = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                             CommandType.Text, 600, _
                                   New Object() {0D, #1/1/1900#, NewValue, 0, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    If IsDBNull(Value) Then Value = 0.0R
                    If OriginalValue <> Double.MinValue AndAlso CDbl(Value) <> OriginalValue Then
                        OriginalValue = CDbl(Value)
                        Return False
                    End If
                    'Update existing row
                    If CDbl(Value) = NewValue Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        Recs = 1
                    Else
                        Recs = m_cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET FloatValue = @FloatValue, AlterDate = @AlterDate, AlterUser = @AlterUser " & _
                                "WHERE ItemName = @ItemName and FloatValue = @Original_FloatValue", CommandType.Text, 600, _
                                New Object() {NewValue, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                              ItemName, CDbl(Value)}, _
                                New String() {"@FloatValue", "@AlterDate", "@AlterUser", _
                                              "@ItemName", "@Original_FloatValue"}, Nothing, False)
                    End If
                End If
                'Is 0 rows updated an error or not?
                If Recs <> 1 Then Continue Do 'Provider says it didn't work
                Exit Do 'Provider says we updated one row - its fine
            Loop
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            m_cADONet.ClassLock.ReleaseMutex()
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Function

    ''' <summary>
    ''' Writes CurrencyValue through m_SQLIncrDecCtl. Decimal.MinValue in OriginalValue means no
    ''' check.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Decimal, Optional ByRef OriginalValue As Decimal = Decimal.MinValue, Optional NetUserId As String = "") As Boolean
        Dim Recs As Integer
        Dim RtnLevel As Integer

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueSet", -2)
            'Make sure we are setup to write control values
            If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId()
            Do

                'This code changes each time a commit takes place. The problem to solve with
                ' a controlvalue is conflicting numbers which can cause problems in
                ' multi-user situations. To avoid deadlocks we use an optimistic locking
                ' strategy. We get the value of the control
                ' Then when we update it we check to be sure that update succeeded.  If
                ' it doesn't we get its current value and try to update it again.  The
                ' current value of the control is always returned to the caller in case
                ' it wants to use it (e.g. it may want to display it to a terminal operator).
                ' Sql Server is nicer because it provides the ability to use a TimeStamp.
                Dim Value As Object = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                             CommandType.Text, 600, _
                                   New Object() {NewValue, #1/1/1900#, 0.0R, 0, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    If IsDBNull(Value) Then Value = 0D
                    If OriginalValue <> Decimal.MinValue AndAlso CDec(Value) <> OriginalValue Then
                        OriginalValue = CDec(Value)
                        Return False
                    End If
                    'Update existing row
                    If CDec(Value) = NewValue Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        Recs = 1
                    Else
                        Recs = m_cADONet.ExecuteCmd(m_SQLIncrDecCtl, CommandType.Text, 600, _
                                New Object() {NewValue, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                              ItemName, CDec(Value)}, _
                                New String() {"@CurrencyValue", "@AlterDate", "@AlterUser", _
                                              "@ItemName", "@Original_CurrencyValue"}, Nothing, False)
                    End If
                End If
                'Is 0 rows updated an error or not?
                If Recs <> 1 Then Continue Do 'Provider says it didn't work
                Exit Do 'Provider says we updated one row - its fine
            Loop
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Writes a Long split into NewInt and NewCurr by MELRADEX_LongToIntegers. The UPDATE matches
    ''' both old halves, so a concurrent change to either column causes another pass. Long.MinValue
    ''' in OriginalValue means no check, and pDte is written along with the number.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Long, Optional ByRef OriginalValue As Long = Long.MinValue, _
                Optional ByVal NetUserId As String = "", Optional ByVal pDte As Date = #1/1/1900#) As Boolean
        Dim dt As New DataTable
        Dim Recs As Integer
        Dim RtnLevel As Integer
        Dim NewCurr As Integer, NewInt As Integer
        Dim SQL As String
        Dim CurrValue As Long

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlValueSet", -2)
            'Make sure we are setup to write control values
            If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId()
            ' pDte at or before 1/1/1900, including the default, is replaced by the current
            ' UTC time.
            If pDte <= #1/1/1900# Then pDte = Date.UtcNow
            MELRADEXCommon.MELRADEX_LongToIntegers(NewInt, NewCurr, NewValue)

            ' Recs stays 0 until an insert, an unchanged value or a one-row update ends the loop.
            Do While Recs < 1 'Set to one when done
                SQL = "SELECT * FROM MELRADEX_Control WHERE ItemName = @ItemName"
                m_cADONet.FillDataTable(SQL, Nothing, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, False, dt, 0, Nothing, Nothing, False)

                With dt
                    If .Rows.Count = 0 Then
                        'Control doesn't exist so we try to insert it
                        Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                                CommandType.Text, 600, _
                                       New Object() {NewCurr, pDte, 0.0R, NewInt, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                       New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                     "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                        Recs = 1
                    Else
                        'Update existing row
                        CurrValue = MELRADEXCommon.MELRADEX_IntegersToLong(CInt(.Rows(0).Item("IntegerValue")), CInt(.Rows(0).Item("CurrencyValue")))
                        If OriginalValue <> Long.MinValue AndAlso OriginalValue <> CurrValue Then
                            OriginalValue = CurrValue
                            Return False
                        End If
                        ' When the number is the same, nothing is written, so DateValue is not
                        ' refreshed either.
                        If CurrValue = NewValue Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                            Recs = 1
                        Else
                            Recs = m_cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, CurrencyValue = @CurrencyValue, " & _
                                        "DateValue = @DateValue, AlterDate = @AlterDate, AlterUser = @AlterUser " & _
                                        "WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue and CurrencyValue = @Original_CurrencyValue", CommandType.Text, 600, _
                                        New Object() {NewInt, CDec(NewCurr), _
                                        pDte, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                              ItemName, CInt(.Rows(0).Item("IntegerValue")), CDec(.Rows(0).Item("CurrencyValue"))}, _
                                        New String() {"@IntegerValue", "@CurrencyValue", _
                                        "@DateValue", "@AlterDate", "@AlterUser", _
                                              "@ItemName", "@Original_IntegerValue", "@Original_CurrencyValue"}, Nothing, False)
                        End If
                    End If
                End With
            Loop
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    'This function is used to write the next available number and gives the caller a range with which to create numbers.
    ' For instance, Orders will want to reserve 50 numbers at a time to prevent numbers from being wasted when records
    ' are deleted.  The caller specifies an increment and a flag for check digit processing for the NextNum is passed to us after we
    ' increment it.  We return composite NextNum and EndOfRange numbers.  EndOfRange is the highest number, prechecking being applied,
    ' For the range and NextNum will point to the first number in the range that is available for the caller to use.
    ' The way it works is EndOfRange is the current value of the control value. The first call inserts a record with 1 in it.
    ' Each subsequent call adds the increment specified to the current EndOfRange value. If it would exceed the maximum value, EndOfRange is
    ' reset to the start of the number range. This means that number may be used by other processes at the same time you are
    ' using it. So, don't make this number too high or they may catch you.
    ' Note: The number of times this control value reaches the highest value can be used to increment another control value
    ' that is used for very low level sequence numbers.
    ' This function should not give up on errors but wait for a period of time and give them a chance to clear.
    'These all are the same except for the increment and what is returned.
    Public Function ControlNumIncrement(ItemName As String, Optional ByVal Increment As Integer = 1, Optional ByVal Mod11 As Boolean = False, _
                        Optional ByRef NextNum As Integer = 0, Optional ByRef EndOfRange As Integer = 0) As Integer
        ' Hands out a block of Increment numbers. The stored IntegerValue is the last number of
        ' the most recent block, and the return value is the first. Example with stored 100,
        ' Increment 50 and no Mod11: returns 101, EndOfRange 150, and stores 150. Callers keep
        ' NextNum and EndOfRange between calls, so most numbers come from the block without
        ' database access.
        Dim Recs As Integer = 0
        Dim RtnLevel As Integer

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlNumIncrement", -2)
            ' Served locally only while the next number is at most EndOfRange. With
            ' EndOfRange 150, NextNum 149 returns 150 here, while NextNum 150 goes to the
            ' database. Exit Function still runs the Finally, which stores NextNum and releases
            ' the lock.
            If NextNum <> 0 AndAlso EndOfRange <> 0 Then
                ControlNumIncrement = If(Mod11, m_cADONet.CheckDigitMod11Next(NextNum), NextNum + 1)
                If ControlNumIncrement <= EndOfRange Then Exit Function
            End If
            Dim Value As Object
            Do While Recs <> 1

                'Read back last value for this control
                Value = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    'Use a for loop to smooth out the assignment of values i.e. 1, 1001, 2001 instead
                    ' of 1, 2, 3... as we reset.  If multiple users do a nextnum, each will add 1000
                    ' to the existing value and the records of each will be continuous. Without this
                    ' increment, the first user would insert 1 and the second (with 1, 2, 3...) starts
                    ' inserting with 2 reading the value of 1 and updating it getting the next number. 113,114,1,115,...
                    ControlNumIncrement = 1
                    ' The first number is 1, or its Mod11 successor, and the row stores the end of
                    ' that first block.
                    If Mod11 Then ControlNumIncrement = m_cADONet.CheckDigitMod11Next(ControlNumIncrement)
                    EndOfRange = ControlNumIncrement + Increment - 1
                    ' Clamps an Increment of 0 or less so the block holds at least the one
                    ' returned number.
                    If EndOfRange < ControlNumIncrement Then EndOfRange = ControlNumIncrement
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                            CommandType.Text, 600, _
                                   New Object() {0D, #1/1/1900#, 0.0R, EndOfRange, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    'Update existing row
                    'Reset to 1 when approaching the max
                    If IsDBNull(Value) Then Value = 0
                    Dim BaseValue As Integer = CInt(Value)
                    If BaseValue >= CDec(Int32.MaxValue) - Increment Then BaseValue = 1 'Reset to lower end of range
                    ControlNumIncrement = If(Mod11, m_cADONet.CheckDigitMod11Next(BaseValue), BaseValue + 1)
                    EndOfRange = ControlNumIncrement + Increment - 1
                    If EndOfRange < ControlNumIncrement Then EndOfRange = ControlNumIncrement
                    ' Matches on the value read, and zero rows sends the loop back to re-read and
                    ' compute a fresh block.
                    Recs = m_cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600, _
                            New Object() {EndOfRange, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                          ItemName, CInt(Value)}, _
                            New String() {"@IntegerValue", "@AlterDate", "@AlterUser", _
                                          "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                End If
            Loop
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Set in Finally, so NextNum also follows the result of the local path.
            NextNum = ControlNumIncrement
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning NextNum=" & NextNum & ", EndOfRange=" & EndOfRange, True, True)
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

    Public Function ControlNumIncrementDec(ItemName As String, Optional ByVal Increment As Decimal = 1) As Decimal
        ' Decimal counterpart on CurrencyValue, without range outputs. The stored value is the
        ' last number of the block and the return is the first. Example: stored 10 and Increment 5
        ' returns 11 and stores 15. A first call returns 1 and stores Increment.
        Dim Recs As Integer
        Dim RtnLevel As Integer
        ControlNumIncrementDec = 0D

        Try
            m_cADONet.ClassLock.WaitOne()
            RtnLevel = cMELRADEX.MELRADEX_RoutinePush("SyncDBAccess.ControlNumIncrementDec", -2)
            Do While Recs <> 1

                'Read back last value for this control
                Dim Value As Object = Nothing
                m_cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
                If Value Is Nothing Then
                    'Control doesn't exist so we try to insert it
                    'Use a for loop to smooth out the assignment of values i.e. 1, 1001, 2001 instead
                    ' of 1, 2, 3... as we reset.  If multiple users do a nextnum, each will add 1000
                    ' to the existing value and the records of each will be continuous. Without this
                    ' increment, the first user would insert 1 and the second (with 1, 2, 3...) starts
                    ' inserting with 2 reading the value of 1 and updating it getting the next number. 113,114,1,115,...
                    ControlNumIncrementDec = 1D
                    Recs = m_cADONet.ExecuteCmd(m_SQLInsertCtl, _
                            CommandType.Text, 600, _
                                   New Object() {ControlNumIncrementDec + Increment - 1D, #1/1/1900#, 0.0R, 0, 0, "", ItemName, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), ""}, _
                                   New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", _
                                                 "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    Recs = 1
                Else
                    'Update existing row
                    'Reset to 1 when approaching the max
                    If IsDBNull(Value) Then Value = 0D
                    ControlNumIncrementDec = CDec(Value) + 1D
                    ' Wraps at the 14-digit limit. With Increment 1 and stored 99999999999997, the
                    ' next value 99999999999998 reaches the limit, so 1 is returned and 1 is
                    ' stored. The WHERE still uses the value read, so the reset write succeeds
                    ' like any other.
                    If ControlNumIncrementDec >= 99999999999999D - Increment Then ControlNumIncrementDec = 1D 'Reset to lower end of range
                    ' Zero rows means another process moved the counter, and the loop re-reads.
                    Recs = m_cADONet.ExecuteCmd(m_SQLIncrDecCtl, CommandType.Text, 600, _
                            New Object() {ControlNumIncrementDec + Increment - 1D, Date.UtcNow, cMELRADEX.MELRADEX_GetLogonId(), _
                                          ItemName, CDec(Value)}, _
                            New String() {"@CurrencyValue", "@AlterDate", "@AlterUser", _
                                          "@ItemName", "@Original_CurrencyValue"}, Nothing, False)
                End If
            Loop
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & ControlNumIncrementDec, True, True)
            cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
            m_cADONet.ClassLock.ReleaseMutex()
        End Try
    End Function

#End Region

End Class
