''' <summary>One client of the stand-in: reads TDS requests (pre-login, login, SQL batch, RPC,
''' transaction manager, attention), runs them on SQLite and writes the TDS tokens back.</summary>
Friend Class TdsSession
    Implements IDisposable

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1)
    Private ReadOnly Db As SqliteConnection, Net As Stream
    Private ReadOnly Out As New MemoryStream, W As BinaryWriter
    Private PacketSize As Integer = 4096, InTran As Boolean, TranId As Long, FmtOnly As Boolean, Browse As Boolean
    Private ReadOnly TextColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public LastError As String

    ''' <summary>A result column as sent: Kind I int, B bit, D datetime, F float, M money, N decimal,
    ''' S nvarchar (Size 0 is max), X varbinary(max).</summary>
    Private Class Col
        Public Name As String, Kind As Char, Size As Integer, Prec As Integer, Scale As Integer
    End Class

    Public Sub New(Server As StandInServer, Client As TcpClient)
        Db = Server.Open()
        W = New BinaryWriter(Out, Encoding.Unicode)
        If Client IsNot Nothing Then Net = Client.GetStream
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
        If Net IsNot Nothing Then Net.Dispose()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Byte, Status As Byte
                Dim Msg As Byte() = ReadMessage(Type, Status)
                If Msg Is Nothing Then Exit Do
                ' A pooled connection that is handed out again is reset: its open transaction ends.
                If (Status And 8) <> 0 AndAlso InTran Then Exec("ROLLBACK") : InTran = False
                Select Case Type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(Msg)
                    Case &H1 : Execute(Encoding.Unicode.GetString(Msg, SkipHeaders(Msg), Msg.Length - SkipHeaders(Msg)), Nothing, False)
                    Case &H3 : Rpc(Msg)
                    Case &HE : TransactionRequest(Msg)
                    ' An attention is acknowledged at once and cancels nothing, since each batch
                    ' has already finished before the next message is read.
                    Case &H6 : Done(&HFD, &H20, 0)
                End Select
                Flush()
            Loop
        Catch ex As Exception
            ' The connection ends; the client sees it broken.
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByRef Type As Byte, ByRef Status As Byte) As Byte()
        Dim Msg As New MemoryStream, H(7) As Byte, First As Boolean = True
        Do
            If Not ReadFull(H) Then Return Nothing
            If First Then Type = H(0) : Status = H(1) : First = False
            Dim Body(H(2) * 256 + H(3) - 9) As Byte
            If Not ReadFull(Body) Then Return Nothing
            Msg.Write(Body, 0, Body.Length)
            If (H(1) And 1) <> 0 Then Return Msg.ToArray
        Loop
    End Function

    Private Function ReadFull(Buf As Byte()) As Boolean
        Dim N As Integer = 0
        While N < Buf.Length
            Dim R As Integer = Net.Read(Buf, N, Buf.Length - N)
            If R <= 0 Then Return False
            N += R
        End While
        Return True
    End Function

    ''' <summary>Sends what the tokens wrote as tabular-result packets of the agreed size.</summary>
    Private Sub Flush()
        Dim Data As Byte() = Out.ToArray, Pos As Integer = 0, Id As Integer = 1
        Out.SetLength(0)
        If Net Is Nothing Then Return
        Do
            Dim N As Integer = Math.Min(PacketSize - 8, Data.Length - Pos)
            Dim Last As Boolean = Pos + N >= Data.Length
            Dim P(N + 7) As Byte
            P(0) = 4 : P(1) = CByte(If(Last, 1, 0)) : P(2) = CByte((N + 8) >> 8) : P(3) = CByte((N + 8) And 255) : P(6) = CByte(Id And 255)
            Array.Copy(Data, Pos, P, 8, N)
            Net.Write(P, 0, P.Length)
            Pos += N : Id += 1
            If Last Then Exit Do
        Loop
    End Sub

    Private Shared Function SkipHeaders(M As Byte()) As Integer
        Return BitConverter.ToInt32(M, 0)
    End Function

    ''' <summary>Joins bytes, integers (little-endian) and strings (UCS-2) into one array.</summary>
    Private Shared Function Cat(ParamArray Parts As Object()) As Byte()
        Dim Ms As New MemoryStream, Bw As New BinaryWriter(Ms, Encoding.Unicode)
        For Each Part As Object In Parts
            If TypeOf Part Is String Then Bw.Write(CStr(Part).ToCharArray) Else Bw.Write(Part)
        Next
        Return Ms.ToArray
    End Function

    Private Shared Function BV(S As String) As Byte()
        Return Cat(CByte(S.Length), S)
    End Function

    Private Sub Tok(Type As Byte, Body As Byte())
        W.Write(Type) : W.Write(CUShort(Body.Length)) : W.Write(Body)
    End Sub

    Private Sub Done(Type As Integer, Status As Integer, Count As Long)
        W.Write(CByte(Type)) : W.Write(CShort(Status)) : W.Write(CShort(0)) : W.Write(Count)
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off)
        Dim Opts As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim Offset As Integer = Opts.Length * 5 + 1
        For i As Integer = 0 To Opts.Length - 1
            W.Write(CByte(i)) : W.Write(CByte(Offset >> 8)) : W.Write(CByte(Offset And 255)) : W.Write(CByte(0)) : W.Write(CByte(Opts(i).Length))
            Offset += Opts(i).Length
        Next
        W.Write(CByte(&HFF))
        For Each O As Byte() In Opts : W.Write(O) : Next
    End Sub

    ''' <summary>
    ''' Any login is accepted without checking the user or password, unlike SQL Server, which
    ''' refuses bad credentials with an error.
    ''' </summary>
    Private Sub Login(M As Byte())
        Dim Size As Integer = BitConverter.ToInt32(M, 8)
        If Size >= 512 Then PacketSize = Math.Min(Size, 32767)
        Dim DbName As String = Encoding.Unicode.GetString(M, BitConverter.ToUInt16(M, 68), BitConverter.ToUInt16(M, 70) * 2)
        If DbName = "" Then DbName = "master"
        Tok(&HE3, Cat(CByte(1), BV(DbName), BV("master")))
        Tok(&HE3, Cat(CByte(7), CByte(5), Collation, CByte(0)))
        Tok(&HE3, Cat(CByte(4), BV(CStr(PacketSize)), BV("4096")))
        Tok(&HAD, Cat(CByte(1), New Byte() {&H74, 0, 0, 4}, BV("Microsoft SQL Server"), New Byte() {11, 0, 0, 0}))
        Done(&HFD, 0, 0)
    End Sub

    ''' <summary>Begin, commit and rollback from SqlTransaction; the descriptor is a counter. A
    ''' transaction takes SQLite's write lock at once, so that two writers wait rather than fail.</summary>
    Private Sub TransactionRequest(M As Byte())
        Dim Request As Integer = BitConverter.ToUInt16(M, SkipHeaders(M))
        If Request = 5 Then
            If Not InTran Then Exec("BEGIN IMMEDIATE")
            InTran = True : TranId += 1
            Tok(&HE3, Cat(CByte(8), CByte(8), TranId, CByte(0)))
        ElseIf Request = 7 OrElse Request = 8 Then
            If InTran Then Exec(If(Request = 7, "COMMIT", "ROLLBACK"))
            InTran = False
            Tok(&HE3, Cat(CByte(If(Request = 7, 9, 10)), CByte(0), CByte(8), TranId))
        End If
        Done(&HFD, 0, 0)
    End Sub

    Private Sub Exec(Sql As String)
        Using Cmd As SqliteCommand = Db.CreateCommand
            Cmd.CommandText = Sql
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>One or more RPC calls: sp_executesql or a stored procedure of the schema.</summary>
    Private Sub Rpc(M As Byte())
        Dim P As Integer = SkipHeaders(M)
        While P < M.Length
            Dim Name As String, Len As Integer = BitConverter.ToUInt16(M, P)
            P += 2
            If Len = &HFFFF Then
                Name = If(BitConverter.ToUInt16(M, P) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(M, P)) : P += 2
            Else
                Name = Encoding.Unicode.GetString(M, P, Len * 2) : P += Len * 2
            End If
            P += 2
            Dim Names As New List(Of String), Values As New List(Of Object)
            While P < M.Length AndAlso M(P) <> &H80 AndAlso M(P) <> &HFF
                Names.Add(Encoding.Unicode.GetString(M, P + 1, M(P) * 2)) : P += 1 + M(P) * 2 + 1
                Values.Add(ReadValue(M, P))
            End While
            Dim Ok As Boolean = CallProcedure(Name, Names, Values)
            Dim More As Boolean = P < M.Length
            If More Then P += 1
            ' The return status is 0 on success and -6 on failure, never a value from the
            ' procedure's RETURN. No output parameters are sent back, unlike SQL Server.
            W.Write(CByte(&H79)) : W.Write(If(Ok, 0, -6))
            Done(&HFE, If(Ok, 0, 2) Or If(More, 1, 0), 0)
        End While
    End Sub

    Private Function CallProcedure(Name As String, Names As List(Of String), Values As List(Of Object)) As Boolean
        Dim Args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Name = Regex.Replace(Name, "^(\[?dbo\]?\.)|[\[\]]", "", RegexOptions.IgnoreCase)
        If Name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            For i As Integer = 2 To Names.Count - 1 : Args(Names(i)) = Values(i) : Next
            Return Execute(CStr(Values(0)), Args, True)
        End If
        Dim Params As String = Nothing, Body As String = Nothing
        Using Cmd As SqliteCommand = Db.CreateCommand
            Cmd.CommandText = "SELECT Params, Body FROM StandInProcedures WHERE Name = @Name"
            Cmd.Parameters.Add(New SqliteParameter("@Name", Name))
            Using R As SqliteDataReader = Cmd.ExecuteReader
                If R.Read Then Params = R.GetString(0) : Body = R.GetString(1)
            End Using
        End Using
        If Body Is Nothing Then
            SendError(2812, $"Could not find stored procedure '{Name}'.") : Done(&HFF, 2 Or 1, 0)
            Return False
        End If
        Dim Declared As String() = Params.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each D As String In Declared : Args(D) = DBNull.Value : Next
        For i As Integer = 0 To Names.Count - 1
            Args(If(Names(i) = "" AndAlso i < Declared.Length, Declared(i), Names(i))) = Values(i)
        Next
        Return Execute(Body, Args, True)
    End Function

    ''' <summary>Runs a batch statement by statement; DONEINPROC tokens within a procedure.</summary>
    Friend Function Execute(Batch As String, Args As Dictionary(Of String, Object), InProc As Boolean) As Boolean
        Dim Statements As List(Of String) = TSql.SplitBatch(Batch)
        Dim Token As Integer = If(InProc, &HFF, &HFD)
        For i As Integer = 0 To Statements.Count - 1
            Dim More As Integer = If(InProc OrElse i < Statements.Count - 1, 1, 0)
            Try
                RunStatement(Statements(i), Args, Token, More)
            Catch ex As Exception
                SendError(ex.Message)
                Done(Token, 2 Or If(InProc, 1, 0), 0)
                Return False
            End Try
        Next
        If Statements.Count = 0 Then Done(Token, If(InProc, 1, 0), 0)
        Return True
    End Function

    Private Sub RunStatement(Stmt As String, Args As Dictionary(Of String, Object), Token As Integer, More As Integer)
        Dim Verb As String = Regex.Match(Stmt, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant
        Dim Control As Boolean = True
        Select Case Verb
            Case "SET"
                ' FMTONLY: columns without rows; NO_BROWSETABLE: base tables and keys of the columns too.
                Dim F As Match = Regex.Match(Stmt, "\b(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)", RegexOptions.IgnoreCase)
                If F.Success AndAlso F.Groups(1).Value.ToUpperInvariant = "FMTONLY" Then FmtOnly = F.Groups(2).Value.ToUpperInvariant = "ON"
                If F.Success AndAlso F.Groups(1).Value.ToUpperInvariant = "NO_BROWSETABLE" Then Browse = F.Groups(2).Value.ToUpperInvariant = "ON"
            ' USE is accepted and ignored. The database is not switched and no ENVCHANGE is sent,
            ' unlike SQL Server.
            Case "USE"
            ' A nested BEGIN does nothing here and one COMMIT ends everything. SQL Server instead
            ' counts nested transactions in @@TRANCOUNT and commits only when the count returns to
            ' zero.
            Case "BEGIN"
                If Not InTran Then Exec("BEGIN IMMEDIATE")
                InTran = True
            Case "COMMIT", "ROLLBACK"
                If InTran Then Exec(Verb)
                ' A COMMIT or ROLLBACK with no open transaction is silently accepted, where SQL
                ' Server raises an error.
                InTran = False
            Case "CREATE", "DROP"
                Control = TSql.Define(Stmt, Db)
            Case Else
                Control = False
        End Select
        If Control Then Done(Token, More, 0) : Return
        If FmtOnly AndAlso Verb <> "SELECT" Then Done(Token, More, 0) : Return

        Using Cmd As SqliteCommand = Db.CreateCommand
            Dim Synonyms As New Dictionary(Of String, String)
            Cmd.CommandText = "SELECT Name, Target FROM StandInSynonyms"
            Using R As SqliteDataReader = Cmd.ExecuteReader
                While R.Read : Synonyms(R.GetString(0)) = R.GetString(1) : End While
            End Using
            Cmd.CommandText = TSql.Translate(Stmt, Function(T) IsText(T, Args), Synonyms)
            For Each Name As String In Regex.Matches(Cmd.CommandText, "@\w+").Cast(Of Match).Select(Function(X) X.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                If Args IsNot Nothing AndAlso Args.ContainsKey(Name) Then Cmd.Parameters.Add(New SqliteParameter(Name, ToSqlite(Args(Name))))
            Next
            Dim Count As Long
            Using R As SqliteDataReader = Cmd.ExecuteReader
                If R.FieldCount = 0 Then
                    R.Close()
                    Dim Dml As Boolean = Verb = "INSERT" OrElse Verb = "UPDATE" OrElse Verb = "DELETE"
                    Done(Token, More Or If(Dml, &H10, 0), If(Dml, R.RecordsAffected, 0))
                    Return
                End If
                Count = SendResult(R)
            End Using
            Done(Token, More Or &H10, Count)
        End Using
    End Sub

    ''' <summary>Whether a token beside "+" is text, so that "+" means concatenation. The text
    ''' columns of the database are read again when a name is not among them.</summary>
    Private Function IsText(Token As String, Args As Dictionary(Of String, Object)) As Boolean
        If Token.StartsWith("§") Then Return True
        If Token.StartsWith("@") Then Return Args IsNot Nothing AndAlso Args.ContainsKey(Token) AndAlso TypeOf Args(Token) Is String
        Dim Name As String = Token.Split("."c).Last.Trim("["c, "]"c)
        If TextColumns.Contains(Name) Then Return True
        Dim Tables As New List(Of String)
        Using Cmd As SqliteCommand = Db.CreateCommand
            Cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table'"
            Using R As SqliteDataReader = Cmd.ExecuteReader
                While R.Read : Tables.Add(R.GetString(0)) : End While
            End Using
            For Each T As String In Tables
                Cmd.CommandText = $"PRAGMA table_info([{T}])"
                Using R As SqliteDataReader = Cmd.ExecuteReader
                    While R.Read
                        If Regex.IsMatch(R.GetString(2), "char|text", RegexOptions.IgnoreCase) Then TextColumns.Add(R.GetString(1))
                    End While
                End Using
            Next
        End Using
        Return TextColumns.Contains(Name)
    End Function

    Private Shared Function ToSqlite(V As Object) As Object
        If TypeOf V Is Date Then Return TSql.DateText(CDate(V))
        If TypeOf V Is Boolean Then Return If(CBool(V), 1, 0)
        If TypeOf V Is Decimal Then
            Dim D As Decimal = CDec(V)
            Return If(D = Decimal.Truncate(D) AndAlso Math.Abs(D) < 9.2E+18D, CObj(CLng(D)), CObj(CDbl(D)))
        End If
        Return V
    End Function

    ''' <summary>Sends the column metadata and the rows; returns the row count.</summary>
    Private Function SendResult(R As SqliteDataReader) As Long
        Dim Rows As New List(Of Object())
        Dim Cols As New List(Of Col)
        Dim Decl(R.FieldCount - 1) As String
        For i As Integer = 0 To R.FieldCount - 1 : Decl(i) = R.GetDataTypeName(i).ToLowerInvariant : Next
        While Not FmtOnly AndAlso R.Read
            Dim V(R.FieldCount - 1) As Object
            For i As Integer = 0 To V.Length - 1 : V(i) = ReadField(R, i, Decl(i)) : Next
            Rows.Add(V)
        End While
        For i As Integer = 0 To R.FieldCount - 1
            Dim k As Integer = i
            Cols.Add(ColumnOf(R.GetName(i), Decl(i), Rows.Select(Function(V) V(k))))
        Next

        Dim Schema As DataTable = If(Browse, R.GetSchemaTable, Nothing)
        W.Write(CByte(&H81)) : W.Write(CShort(Cols.Count))
        For Each C As Col In Cols
            ' Flags: updatable unknown, and nullable unless the browse-mode schema says otherwise.
            W.Write(0) : W.Write(CShort(If(Schema IsNot Nothing AndAlso Schema.Rows(Cols.IndexOf(C))("AllowDBNull").Equals(False), 8, 9)))
            Select Case C.Kind
                Case "I"c : W.Write(New Byte() {&H26, CByte(C.Size)})
                Case "B"c : W.Write(New Byte() {&H68, 1})
                Case "F"c : W.Write(New Byte() {&H6D, CByte(C.Size)})
                Case "D"c : W.Write(New Byte() {&H6F, 8})
                Case "M"c : W.Write(New Byte() {&H6E, 8})
                Case "N"c : W.Write(New Byte() {&H6C, 17, CByte(C.Prec), CByte(C.Scale)})
                Case "S"c : W.Write(CByte(&HE7)) : W.Write(CUShort(If(C.Size = 0, &HFFFF, C.Size * 2))) : W.Write(Collation)
                Case "X"c : W.Write(CByte(&HA5)) : W.Write(CUShort(&HFFFF))
            End Select
            ' A column without a name of its own (an expression) has none, as on SQL Server.
            Dim Name As String = If(Regex.IsMatch(C.Name, "^\w+$"), C.Name, "")
            W.Write(CByte(Name.Length)) : W.Write(Name.ToCharArray)
        Next
        If Browse Then SendBrowseInfo(Schema)
        For Each V As Object() In Rows
            W.Write(CByte(&HD1))
            For i As Integer = 0 To Cols.Count - 1 : WriteValue(Cols(i), V(i)) : Next
        Next
        Return Rows.Count
    End Function

    ''' <summary>TABNAME and COLINFO: the base table of each column and whether it is a key, which
    ''' SqlCommandBuilder needs to write the insert, update and delete commands.</summary>
    Private Sub SendBrowseInfo(Schema As DataTable)
        Dim Tables As New List(Of String), Names As New MemoryStream, Info As New MemoryStream
        For Each Row As DataRow In Schema.Rows
            Dim Table As String = If(IsDBNull(Row("BaseTableName")), "", CStr(Row("BaseTableName")))
            If Table <> "" AndAlso Not Tables.Contains(Table) Then Tables.Add(Table) : Names.Write(Cat(CByte(1), CUShort(Table.Length), Table), 0, 3 + Table.Length * 2)
            Dim Base As String = If(Table = "", "", CStr(Row("BaseColumnName")))
            Dim Status As Integer = If(Table = "", 4, 0) Or If(Row("IsKey").Equals(True), 8, 0) Or If(Base <> "" AndAlso Base <> CStr(Row("ColumnName")), &H20, 0)
            Dim Entry As Byte() = Cat(CByte(Info.Length \ 3 + 1), CByte(Tables.IndexOf(Table) + 1), CByte(Status), If((Status And &H20) <> 0, BV(Base), New Byte() {}))
            Info.Write(Entry, 0, Entry.Length)
        Next
        Tok(&HA4, Names.ToArray)
        Tok(&HA5, Info.ToArray)
    End Sub

    ''' <summary>Mono.Data.Sqlite converts by the declared type; decimals are read as stored, since
    ''' it would pass them through Double.</summary>
    Private Shared Function ReadField(R As SqliteDataReader, i As Integer, Decl As String) As Object
        If R.IsDBNull(i) Then Return DBNull.Value
        If Not Regex.IsMatch(Decl, "^(decimal|numeric|money)") Then
            Try
                Return R.GetValue(i)
            Catch ex As Exception
            End Try
        End If
        Try
            Return R.GetInt64(i)
        Catch ex As InvalidCastException
        End Try
        Try
            Return R.GetDouble(i)
        Catch ex As InvalidCastException
        End Try
        Return R.GetString(i)
    End Function

    ''' <summary>The type sent for a column: from its declared type, else from its values.</summary>
    Private Shared Function ColumnOf(Name As String, Decl As String, Values As IEnumerable(Of Object)) As Col
        Dim C As New Col With {.Name = Name, .Kind = "S"c}
        Dim T As Match = Regex.Match(Decl, "^(\w+)\s*(?:\(\s*(\d+)\s*(?:,\s*(\d+))?\s*\))?")
        Dim Size As Integer = If(T.Groups(2).Success, CInt(T.Groups(2).Value), 0)
        Select Case T.Groups(1).Value
            Case "int", "integer" : C.Kind = "I"c : C.Size = 4
            Case "bigint" : C.Kind = "I"c : C.Size = 8
            Case "smallint" : C.Kind = "I"c : C.Size = 2
            Case "tinyint" : C.Kind = "I"c : C.Size = 1
            Case "bit" : C.Kind = "B"c
            Case "datetime", "smalldatetime", "date", "datetime2" : C.Kind = "D"c
            Case "float", "double" : C.Kind = "F"c : C.Size = 8
            Case "real" : C.Kind = "F"c : C.Size = 4
            Case "money", "smallmoney" : C.Kind = "M"c
            Case "decimal", "numeric"
                C.Kind = "N"c : C.Prec = If(Size = 0, 18, Size) : C.Scale = If(T.Groups(3).Success, CInt(T.Groups(3).Value), 0)
            Case "nvarchar", "varchar", "nchar", "char" : C.Size = If(Size <= 4000, Size, 0)
            Case "ntext", "text", "xml"
            Case "varbinary", "binary", "image", "blob" : C.Kind = "X"c
            Case Else
                Dim Vs As Object() = Values.Where(Function(V) Not IsDBNull(V)).ToArray
                If Vs.Length = 0 OrElse Vs.All(Function(V) TypeOf V Is Long) Then
                    C.Kind = "I"c : C.Size = If(Vs.All(Function(V) Math.Abs(CLng(V)) <= Integer.MaxValue), 4, 8)
                ElseIf Vs.All(Function(V) TypeOf V Is Double OrElse TypeOf V Is Long) Then
                    C.Kind = "F"c : C.Size = 8
                ElseIf Vs.All(Function(V) TypeOf V Is Date OrElse (TypeOf V Is String AndAlso TSql.IsDateText(CStr(V)))) Then
                    C.Kind = "D"c
                ElseIf Vs.All(Function(V) TypeOf V Is Byte()) Then
                    C.Kind = "X"c
                ElseIf Vs.All(Function(V) V.ToString.Length <= 4000) Then
                    C.Size = 4000
                End If
        End Select
        Return C
    End Function

    Private Sub WriteValue(C As Col, V As Object)
        If IsDBNull(V) Then
            If C.Kind = "X"c OrElse (C.Kind = "S"c AndAlso C.Size = 0) Then
                W.Write(ULong.MaxValue)
            ElseIf C.Kind = "S"c Then
                W.Write(UShort.MaxValue)
            Else
                W.Write(CByte(0))
            End If
            Return
        End If
        Select Case C.Kind
            Case "I"c
                W.Write(CByte(C.Size))
                Select Case C.Size
                    Case 1 : W.Write(CByte(V))
                    Case 2 : W.Write(CShort(V))
                    Case 4 : W.Write(CInt(V))
                    Case Else : W.Write(CLng(V))
                End Select
            Case "B"c : W.Write(CByte(1)) : W.Write(CBool(V))
            Case "F"c
                W.Write(CByte(C.Size))
                If C.Size = 4 Then W.Write(CSng(V)) Else W.Write(CDbl(V))
            Case "D"c
                Dim D As Date = If(TypeOf V Is Date, CDate(V), TSql.ParseDate(V.ToString))
                Dim Days As Integer = (D.Date - Epoch).Days
                Dim Ticks As Long = CLng(Math.Round((D - D.Date).TotalMilliseconds * 0.3))
                If Ticks >= 25920000 Then Days += 1 : Ticks = 0
                W.Write(CByte(8)) : W.Write(Days) : W.Write(CUInt(Ticks))
            Case "M"c
                Dim L As Long = CLng(Decimal.Round(CDec(V) * 10000D))
                W.Write(CByte(8)) : W.Write(CInt(L >> 32)) : W.Write(CUInt(L And &HFFFFFFFFL))
            Case "N"c
                Dim D As Decimal = CDec(V)
                Dim Bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(D) * CDec(Math.Pow(10, C.Scale))))
                W.Write(CByte(17)) : W.Write(CByte(If(D < 0, 0, 1))) : W.Write(Bits(0)) : W.Write(Bits(1)) : W.Write(Bits(2)) : W.Write(0)
            Case "S"c
                Dim B As Byte() = Encoding.Unicode.GetBytes(If(TypeOf V Is Date, TSql.DateText(CDate(V)), V.ToString))
                If C.Size = 0 Then WritePlp(B) Else W.Write(CUShort(B.Length)) : W.Write(B)
            Case "X"c : WritePlp(CType(V, Byte()))
        End Select
    End Sub

    Private Sub WritePlp(B As Byte())
        W.Write(CULng(B.Length))
        If B.Length > 0 Then W.Write(B.Length) : W.Write(B)
        W.Write(0)
    End Sub

    ''' <summary>Reads one RPC parameter value by its TYPE_INFO, as SqlClient sends them.</summary>
    Private Shared Function ReadValue(M As Byte(), ByRef P As Integer) As Object
        Dim T As Byte = M(P), L As Integer, Scale As Integer
        P += 1
        Select Case T
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24, &H6A, &H6C
                If T = &H6A OrElse T = &H6C Then Scale = M(P + 2) : P += 2
                L = M(P + 1) : P += 2
                If L = 0 Then Return DBNull.Value
                Dim At As Integer = P
                P += L
                Select Case T
                    Case &H26 : Return If(L = 1, M(At), If(L = 2, BitConverter.ToInt16(M, At), If(L = 4, BitConverter.ToInt32(M, At), BitConverter.ToInt64(M, At))))
                    Case &H68 : Return M(At) <> 0
                    Case &H6D : Return If(L = 4, BitConverter.ToSingle(M, At), BitConverter.ToDouble(M, At))
                    Case &H6E : Return If(L = 4, BitConverter.ToInt32(M, At), (CLng(BitConverter.ToInt32(M, At)) << 32) Or BitConverter.ToUInt32(M, At + 4)) / 10000D
                    Case &H6F
                        If L = 4 Then Return Epoch.AddDays(BitConverter.ToUInt16(M, At)).AddMinutes(BitConverter.ToUInt16(M, At + 2))
                        Return Epoch.AddDays(BitConverter.ToInt32(M, At)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(M, At + 4) / 0.3))
                    Case &H24 : Return New Guid(M.Skip(At).Take(16).ToArray).ToString
                    Case Else
                        Dim B(15) As Byte
                        Array.Copy(M, At + 1, B, 0, Math.Min(12, L - 1))
                        Return New Decimal(BitConverter.ToInt32(B, 0), BitConverter.ToInt32(B, 4), BitConverter.ToInt32(B, 8), M(At) = 0, CByte(Scale))
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD, &H63, &H23, &H22
                Dim Data As Byte(), IsLong As Boolean = T = &H63 OrElse T = &H23 OrElse T = &H22
                Dim Max As Integer = If(IsLong, -2, BitConverter.ToUInt16(M, P))
                P += If(IsLong, 4, 2) + If(T = &HA5 OrElse T = &HAD OrElse T = &H22, 0, 5)
                If Max = &HFFFF Then
                    If BitConverter.ToUInt64(M, P) = ULong.MaxValue Then P += 8 : Return DBNull.Value
                    Dim Ms As New MemoryStream
                    P += 8
                    Do
                        L = BitConverter.ToInt32(M, P) : P += 4
                        If L = 0 Then Exit Do
                        Ms.Write(M, P, L) : P += L
                    Loop
                    Data = Ms.ToArray
                Else
                    L = If(IsLong, BitConverter.ToInt32(M, P), BitConverter.ToUInt16(M, P)) : P += If(IsLong, 4, 2)
                    If L = -1 OrElse (Not IsLong AndAlso L = &HFFFF) Then Return DBNull.Value
                    Data = M.Skip(P).Take(L).ToArray : P += L
                End If
                If T = &HA5 OrElse T = &HAD OrElse T = &H22 Then Return Data
                Return If(T = &HA7 OrElse T = &HAF OrElse T = &H23, Encoding.GetEncoding(1252), Encoding.Unicode).GetString(Data)
        End Select
        ' Parameter types not handled above are not supported, for example date, time, datetime2
        ' and datetimeoffset. The exception is not caught in Execute, so Run ends the connection
        ' instead of sending an error token as SQL Server would.
        Throw New NotSupportedException($"Parameter type 0x{T:X2} is not supported.")
    End Function

    ''' <summary>An ERROR token with SQL Server's number and text for the SQLite errors the code meets.</summary>
    Private Sub SendError(Message As String)
        Dim Msg As String = Message.Split(ChrW(10)).Last.Trim, M As Match
        M = Regex.Match(Msg, "^UNIQUE constraint failed: (\w+)\.")
        ' Every SQLite UNIQUE failure is reported as a primary key violation, 2627. This includes
        ' failures on a unique index, for which SQL Server reports 2601.
        If M.Success Then SendError(2627, $"Violation of PRIMARY KEY constraint '{PrimaryKeyName(M.Groups(1).Value)}'. Cannot insert duplicate key in object 'dbo.{M.Groups(1).Value}'.", 14) : Return
        M = Regex.Match(Msg, "^no such table: (\S+)")
        If M.Success Then SendError(208, $"Invalid object name '{M.Groups(1).Value}'.") : Return
        M = Regex.Match(Msg, "^no such column: (\S+)")
        If M.Success Then SendError(207, $"Invalid column name '{M.Groups(1).Value}'.") : Return
        M = Regex.Match(Msg, "^NOT NULL constraint failed: (\w+)\.(\w+)")
        If M.Success Then SendError(515, $"Cannot insert the value NULL into column '{M.Groups(2).Value}', table '{M.Groups(1).Value}'; column does not allow nulls.") : Return
        M = Regex.Match(Msg, "near ""(.*)"": syntax error")
        If M.Success Then SendError(102, $"Incorrect syntax near '{M.Groups(1).Value}'.") : Return
        ' Any other SQLite error goes out as number 50000 with SQLite's own text, not SQL Server's
        ' number and message.
        SendError(50000, Msg)
    End Sub

    Private Sub SendError(Number As Integer, Msg As String, Optional Severity As Integer = 16)
        LastError = Msg
        ' The state and the line number are always 1, where SQL Server gives the line of the batch
        ' that failed.
        Tok(&HAA, Cat(Number, CByte(1), CByte(Severity), CUShort(Msg.Length), Msg, BV("STANDIN"), BV(""), 1))
    End Sub

    Private Function PrimaryKeyName(Table As String) As String
        Using Cmd As SqliteCommand = Db.CreateCommand
            Cmd.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @Name"
            Cmd.Parameters.Add(New SqliteParameter("@Name", Table))
            Dim M As Match = Regex.Match(If(Cmd.ExecuteScalar, "").ToString, "CONSTRAINT\s+\[?(\w+)\]?\s+PRIMARY\s+KEY", RegexOptions.IgnoreCase)
            Return If(M.Success, M.Groups(1).Value, "PK_" & Table)
        End Using
    End Function
End Class
