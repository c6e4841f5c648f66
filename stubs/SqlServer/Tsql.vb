Imports System.Globalization

''' <summary>
''' Runs T-SQL on PostgreSQL: splits a batch into its statements, keeps DECLAREd variables and
''' sp_executesql parameters and puts their values into the text, and rewrites the little that
''' PostgreSQL does not read as it stands.
''' </summary>
Class Tsql
    Private Shared ReadOnly Token As New Regex("'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]|--[^\n]*|/\*.*?\*/|@@?\w+|\w+|\s+|.", RegexOptions.Singleline)
    Private Shared ReadOnly Starts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"DECLARE", "SET", "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER"}

    ''' <summary>Variables by name, which T-SQL reads without regard to case.</summary>
    Public Shared Function Variables() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Each statement's tokens, the batch cut at semicolons and at the words that begin a statement, outside parentheses.</summary>
    Public Shared Function Split(batch As String) As List(Of List(Of String))
        Dim statements As New List(Of List(Of String)) From {New List(Of String)}
        Dim first As String = Nothing
        Dim depth = 0
        For Each m As Match In Token.Matches(batch)
            Dim t = If(m.Value.StartsWith("--") OrElse m.Value.StartsWith("/*"), " ", m.Value)
            If t = "(" Then depth += 1
            If t = ")" Then depth -= 1
            If depth = 0 AndAlso (t = ";" OrElse first IsNot Nothing AndAlso Starts.Contains(t) AndAlso Not (first = "UPDATE" AndAlso t.ToUpperInvariant() = "SET")) Then
                statements.Add(New List(Of String))
                first = Nothing
                If t = ";" Then Continue For
            End If
            If first Is Nothing AndAlso Char.IsLetter(t(0)) Then first = t.ToUpperInvariant()
            statements.Last().Add(t)
        Next
        Return statements.Where(Function(s) s.Any(Function(t) t.Trim() <> "")).ToList()
    End Function

    ''' <summary>The statement as PostgreSQL reads it, with the variables' values in place.</summary>
    Public Shared Function Translate(tokens As IEnumerable(Of String), vars As Dictionary(Of String, Object)) As String
        Dim sql As New StringBuilder
        For Each t In tokens
            If t.StartsWith("[") Then
                t = """" & t.Substring(1, t.Length - 2).ToLowerInvariant() & """"
            ElseIf vars.ContainsKey(t) Then
                t = Literal(vars(t))
            ElseIf t.Equals("isnull", StringComparison.OrdinalIgnoreCase) Then
                t = "coalesce"
            ElseIf t.Equals("datetime", StringComparison.OrdinalIgnoreCase) Then
                t = "timestamp(3)"
            End If
            sql.Append(t)
        Next
        Return sql.ToString()
    End Function

    ''' <summary>Text stays an untyped literal, so that PostgreSQL reads it as the type it is put to.</summary>
    Private Shared Function Literal(v As Object) As String
        If IsDBNull(v) Then Return "NULL"
        If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
        If TypeOf v Is Date Then Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
        If TypeOf v Is Boolean Then Return If(CBool(v), "'1'", "'0'")
        Dim number = Convert.ToString(v, CultureInfo.InvariantCulture)
        Return If(number.StartsWith("-"), "(" & number & ")", number)
    End Function

    ''' <summary>Runs each statement of the batch; out takes the results, or is Nothing for a script.</summary>
    Public Shared Sub Run(pg As NpgsqlConnection, batch As String, vars As Dictionary(Of String, Object), out As Tds, inProc As Boolean)
        For Each statement In Split(batch)
            Dim words = statement.Where(Function(t) t.Trim() <> "").ToList()
            If words(0).Equals("DECLARE", StringComparison.OrdinalIgnoreCase) Then
                For Each name In words.Where(Function(t) t.StartsWith("@"))
                    vars(name) = DBNull.Value
                Next
            ElseIf words(0).Equals("SET", StringComparison.OrdinalIgnoreCase) AndAlso words(1).StartsWith("@") Then
                Using cmd As New NpgsqlCommand("SELECT " & Translate(statement.Skip(statement.IndexOf("=") + 1), vars), pg)
                    vars(words(1)) = If(cmd.ExecuteScalar(), DBNull.Value)
                End Using
            Else
                Using cmd As New NpgsqlCommand(Translate(statement, vars), pg), reader = cmd.ExecuteReader()
                    out?.Result(reader, inProc)
                End Using
            End If
        Next
    End Sub
End Class
