''' <summary>Turns the T-SQL that the programs send into SQLite's dialect, and keeps the stored
''' procedures that a script creates. Dates are stored as text in one sortable form.</summary>
Friend Module TSql
    Private Const I As RegexOptions = RegexOptions.IgnoreCase
    Private ReadOnly DateForms As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
        "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd HH:mm:ss.FFF", "yyyyMMdd HH:mm:ss", "M/d/yyyy H:mm:ss", "M/d/yyyy"}

    ''' <summary>The stored form, in SQL Server's steps of 1/300 second, so that a time read back and
    ''' compared again (as SqlCommandBuilder's commands do) is equal.</summary>
    Function DateText(D As Date) As String
        D = D.Date.AddMilliseconds(Math.Round(Math.Round(D.TimeOfDay.TotalMilliseconds * 0.3) / 0.3))
        Return D.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Function IsDateText(S As String) As Boolean
        Return Regex.IsMatch(S, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
    End Function

    Function ParseDate(S As String) As Date
        Return Date.ParseExact(S, DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None)
    End Function

    ''' <summary>Splits a batch at semicolons outside quotes; a CREATE PROCEDURE batch stays whole.</summary>
    Function SplitBatch(Sql As String) As List(Of String)
        Dim Result As New List(Of String), Start As Integer = 0, Quote As Char = Nothing
        If Regex.IsMatch(Sql, "^\s*CREATE\s+PROC", I) Then Result.Add(Sql) : Return Result
        For p As Integer = 0 To Sql.Length - 1
            Dim C As Char = Sql(p)
            If Quote <> Nothing Then
                If C = Quote Then Quote = Nothing
            ElseIf C = "'"c OrElse C = """"c Then
                Quote = C
            ElseIf C = "["c Then
                Quote = "]"c
            ElseIf C = "-"c AndAlso p + 1 < Sql.Length AndAlso Sql(p + 1) = "-"c Then
                Quote = ChrW(10)
            ElseIf C = ";"c Then
                Result.Add(Sql.Substring(Start, p - Start)) : Start = p + 1
            End If
        Next
        Result.Add(Sql.Substring(Start))
        ' SqlClient appends "SET option ON|OFF" to a statement without a semicolon between.
        Dim Parts As List(Of String) = Result.SelectMany(Function(S) Regex.Split(S, "(?=\bSET\s+\w+\s+(?:ON|OFF)\b)", I)).ToList
        Parts.RemoveAll(Function(S) Regex.Replace(S, "--[^\n]*", "").Trim = "")
        Return Parts
    End Function

    ''' <summary>Translates one statement. IsText tells whether a name or parameter holds text.</summary>
    Function Translate(Stmt As String, IsText As Func(Of String, Boolean), Synonyms As Dictionary(Of String, String)) As String
        ' Literals are set aside as §n§, so that the rewrites below see code only.
        Dim Lits As New List(Of String)
        Dim S As String = Regex.Replace(Stmt, "--[^\n]*|/\*.*?\*/|(?:(?<!\w)[Nn])?'(?:[^']|'')*'",
            Function(M) If(M.Value(0) = "-"c OrElse M.Value(0) = "/"c, " ", Keep(M.Value, Lits)), RegexOptions.Singleline)
        For Each Synonym As KeyValuePair(Of String, String) In Synonyms
            S = Regex.Replace(S, "(?<![\w.])\[?" & Synonym.Key & "\]?(?!\w)", Synonym.Value, I)
        Next
        S = Regex.Replace(S, "\{\s*(?:ts|d|t)\s+(§\d+§)\s*\}", "$1", I)
        S = Regex.Replace(S, "(\[dbo\]|\bdbo)\.", "", I)
        S = Regex.Replace(S, "\bISNULL\s*\(", "IFNULL(", I)
        S = Regex.Replace(S, "\bGETDATE\s*\(\s*\)", "'" & DateText(Date.Now) & "'", I)
        S = Regex.Replace(S, "\bGETUTCDATE\s*\(\s*\)", "'" & DateText(Date.UtcNow) & "'", I)
        S = Regex.Replace(S, "\bLEN\s*\(", "LENGTH(", I)
        S = Regex.Replace(S, "\bSUBSTRING\s*\(", "SUBSTR(", I)
        S = Regex.Replace(S, "\bRIGHT\s*\(", "TSQL_RIGHT(", I)
        S = Regex.Replace(S, "@@IDENTITY|\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", I)
        ' T-SQL's "SELECT Name = expression" becomes "expression AS Name".
        For Each M As Match In Regex.Matches(S, "\bSELECT\s+(?:DISTINCT\s+)?(?:TOP\s*\(?\s*\d+\s*\)?\s*)?", I).Cast(Of Match).Reverse
            Dim E As Integer = ScopeEnd(S, M.Index + M.Length, "FROM")
            Dim Items As String() = Regex.Split(S.Substring(M.Index + M.Length, E - M.Index - M.Length), ",(?![^(]*\))")
            S = S.Substring(0, M.Index + M.Length) & String.Join(",", Items.Select(Function(X) Regex.Replace(X, "^(\s*)(\w+)\s*=(?!=)\s*(.*?)(\s*)$", "$1$3 AS $2$4", RegexOptions.Singleline))) & S.Substring(E)
        Next
        If S.Contains("+") Then
            S = Regex.Replace(S, "(?<=([\w@.\[\]§]+)\s*)\+(?=\s*([\w@.\[\]§]+))",
                Function(M) If(IsText(M.Groups(1).Value) OrElse IsText(M.Groups(2).Value), "||", "+"))
        End If
        ' SELECT TOP n becomes LIMIT n at the end of that SELECT, innermost first.
        For Each M As Match In Regex.Matches(S, "\bSELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", I).Cast(Of Match).Reverse
            Dim E As Integer = ScopeEnd(S, M.Index + M.Length)
            S = S.Substring(0, M.Index) & "SELECT " & M.Groups(1).Value & S.Substring(M.Index + M.Length, E - M.Index - M.Length) & " LIMIT " & M.Groups(2).Value & S.Substring(E)
        Next
        S = RewriteDmlFrom(S)
        If Regex.IsMatch(S, "^\s*CREATE\s+TABLE", I) Then
            ' SQL Server compares text without case; SQLite needs NOCASE for that.
            S = Regex.Replace(S, "\(\s*max\s*\)", "", I)
            S = Regex.Replace(S, "(?<=[\w\]]\s+)\b(?:n?(?:var)?char|n?text)\b(?:\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", I)
        End If
        Return Regex.Replace(S, "§(\d+)§", Function(M) Lits(CInt(M.Groups(1).Value)))
    End Function

    ''' <summary>Sets a literal aside; N'' becomes '' and a date literal takes the stored form.</summary>
    Private Function Keep(Lit As String, Lits As List(Of String)) As String
        If Lit(0) <> "'"c Then Lit = Lit.Substring(1)
        Dim D As Date
        If Date.TryParseExact(Lit.Substring(1, Lit.Length - 2), DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, D) Then Lit = "'" & DateText(D) & "'"
        Lits.Add(Lit)
        Return "§" & (Lits.Count - 1) & "§"
    End Function

    ''' <summary>Where the scope that starts at From ends: its closing parenthesis, the end of
    ''' the text, or the keyword Word outside parentheses.</summary>
    Private Function ScopeEnd(S As String, From As Integer, Optional Word As String = Nothing) As Integer
        Dim Depth As Integer = 0, Key As New Regex("\G\b" & Word & "\b", I)
        For p As Integer = From To S.Length - 1
            If S(p) = "("c Then Depth += 1
            If S(p) = ")"c Then
                If Depth = 0 Then Return p
                Depth -= 1
            End If
            If Depth = 0 AndAlso Word IsNot Nothing AndAlso Key.IsMatch(S, p) Then Return p
        Next
        Return S.Length
    End Function

    ''' <summary>T-SQL's DELETE/UPDATE with their own FROM clause (joins, aliases, TOP) and
    ''' "DELETE Table WHERE" become SQLite statements that pick the rows by rowid.</summary>
    Private Function RewriteDmlFrom(S As String) As String
        Dim M As Match = Regex.Match(S, "^\s*DELETE\s+(?:TOP\s*\(?\s*(\d+)\s*\)?\s+)?(?:FROM\s+)?[\w.\[\]*]+\s+FROM\s+(.*)$", I Or RegexOptions.Singleline)
        If Not M.Success Then M = Regex.Match(S, "^\s*DELETE\s+TOP\s*\(?\s*(\d+)\s*\)?\s+FROM\s+(.*)$", I Or RegexOptions.Singleline)
        If M.Success Then Return ByRowid("DELETE FROM", M.Groups(2).Value, "", M.Groups(1).Value, False)
        If Regex.IsMatch(S, "^\s*DELETE\s+(?!FROM\b)", I) Then Return Regex.Replace(S, "^\s*DELETE\s+", "DELETE FROM ", I)
        M = Regex.Match(S, "^\s*UPDATE\s+[\w.\[\]]+\s+SET\b", I)
        If Not M.Success Then Return S
        Dim F As Integer = ScopeEnd(S, M.Length, "FROM")
        If F >= S.Length OrElse S(F) = ")"c Then Return S
        Return ByRowid("UPDATE", S.Substring(F + 4).Trim, " SET" & S.Substring(M.Length, F - M.Length), "", True)
    End Function

    Private Function ByRowid(Verb As String, From As String, SetPart As String, Top As String, WithAlias As Boolean) As String
        Dim T As Match = Regex.Match(From, "^([\w.\[\]]+)(?:\s+(?:AS\s+)?(?!(?:WHERE|INNER|LEFT|RIGHT|JOIN|CROSS|FULL|ORDER)\b)(\w+))?", I)
        Dim Name As String = If(T.Groups(2).Success, T.Groups(2).Value, T.Groups(1).Value)
        Return Verb & " " & T.Groups(1).Value & If(WithAlias AndAlso T.Groups(2).Success, " AS " & Name, "") & SetPart &
            " WHERE rowid IN (SELECT " & Name & ".rowid FROM " & From & If(Top <> "", " LIMIT " & Top, "") & ")"
    End Function

    ''' <summary>CREATE/DROP PROCEDURE and CREATE SYNONYM, which SQLite lacks: kept in the tables
    ''' StandInProcedures and StandInSynonyms. Returns False for other statements.</summary>
    Function Define(Stmt As String, Db As SqliteConnection) As Boolean
        Dim M As Match = Regex.Match(Stmt, "^\s*CREATE\s+SYNONYM\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s+FOR\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*$", I)
        Using Cmd As SqliteCommand = Db.CreateCommand
            If M.Success Then
                Cmd.CommandText = "INSERT OR REPLACE INTO StandInSynonyms VALUES (@Name, @Target)"
                Cmd.Parameters.Add(New SqliteParameter("@Name", M.Groups(1).Value))
                Cmd.Parameters.Add(New SqliteParameter("@Target", M.Groups(2).Value))
                Cmd.ExecuteNonQuery()
                Return True
            End If
            M = Regex.Match(Stmt, "^\s*(CREATE|DROP)\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*\(?(.*?)\)?\s*(?:\bAS\s+(.*))?$", I Or RegexOptions.Singleline)
            If Not M.Success Then Return False
            Cmd.Parameters.Add(New SqliteParameter("@Name", M.Groups(2).Value))
            If M.Groups(1).Value.ToUpperInvariant = "DROP" Then
                Cmd.CommandText = "DELETE FROM StandInProcedures WHERE Name = @Name"
            Else
                Cmd.CommandText = "INSERT OR REPLACE INTO StandInProcedures VALUES (@Name, @Params, @Body)"
                Cmd.Parameters.Add(New SqliteParameter("@Params", String.Join(",", Regex.Matches(M.Groups(3).Value, "@\w+").Cast(Of Match).Select(Function(X) X.Value))))
                Cmd.Parameters.Add(New SqliteParameter("@Body", Regex.Replace(M.Groups(4).Value, "^\s*BEGIN\b(.*)\bEND\s*;?\s*$", "$1", I Or RegexOptions.Singleline)))
            End If
            Cmd.ExecuteNonQuery()
        End Using
        Return True
    End Function
End Module
