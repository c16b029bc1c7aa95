' Stand-in for the host's SQL Server data source (TORTERIO.TORTERIODataSource). It runs on one
' open in-memory SQLite connection and adapts, inside this class, the T-SQL forms that the
' project's SQL uses and SQLite lacks. Result columns are typed as SQL Server's client types them.
Imports System.Data
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace TORTERIO

  Public Class TORTERIODataSource

    Private Shared ReadOnly AttachedSchemas As String() = {"rkv", "torterio_dox", "BGH", "sys"}
    Private Shared ReadOnly StatementStarts As String() = {"declare", "insert", "update", "delete", "select", "create", "drop"}
    Private ReadOnly m_Connection As SqliteConnection

    Public Sub New()
      m_Connection = New SqliteConnection("Data Source=:memory:")
      m_Connection.Open()
      For Each schema As String In AttachedSchemas
        ExecuteScript($"ATTACH DATABASE ':memory:' AS {schema}")
      Next
      m_Connection.CreateFunction("left", Function(s As String, n As Integer) If(s Is Nothing, Nothing, s.Substring(0, Math.Min(n, s.Length))))
    End Sub

    ''' <summary>Runs a plain SQLite script of the host (schema, data), unchanged.</summary>
    Public Sub ExecuteScript(script As String)
      Using cmd As SqliteCommand = m_Connection.CreateCommand()
        cmd.CommandText = script
        cmd.ExecuteNonQuery()
      End Using
      m_SchemaTypes = Nothing
    End Sub

    Public Function GetNewParameter(name As String, value As Object) As DbParameter
      If TypeOf value Is Guid Then
        value = value.ToString()
      ElseIf TypeOf value Is Date Then
        ' Dates go in as text to the whole second, so fractions of a second are dropped, whereas
        ' SQL Server's client sends them along with the value.
        value = CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
      End If
      Return New SqliteParameter(name, If(value, DBNull.Value))
    End Function

    Public Function RunQuery(sql As String) As DataTable
      Return RunQuery(sql, New DbParameter() {})
    End Function

    ''' <summary>
    ''' Runs one T-SQL batch and returns the rows of its last statement that gives columns.
    ''' </summary>
    Public Function RunQuery(sql As String, parameters As DbParameter()) As DataTable
      Dim proc As Match = Regex.Match(sql, "^\s*if\s+exists\s*\((?<check>.*)\)\s*begin\s+exec\s+(?<name>\S+)\s+(?<args>.*?)\s*end\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      If proc.Success Then
        If RunQuery(proc.Groups("check").Value, parameters).Rows.Count = 0 Then Return New DataTable()
        ' The EXEC arguments are never evaluated: the body stored in sys.procedures runs with the
        ' caller's own parameters, while SQL Server binds the listed arguments to the procedure's
        ' parameters.
        Dim name As String = proc.Groups("name").Value.Split("."c).Last().Trim("["c, "]"c)
        Dim body As DataTable = RunQuery("SELECT body FROM sys.procedures WHERE name = @procname", New DbParameter() {GetNewParameter("@procname", name)})
        Return If(body.Rows.Count = 0, New DataTable(), RunQuery(body.Rows(0)(0).ToString(), parameters))
      End If
      Dim booleanColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      Dim result As New DataTable()
      For Each statement As String In Translate(sql, booleanColumns)
        Using cmd As SqliteCommand = m_Connection.CreateCommand()
          cmd.CommandText = statement
          For Each p As DbParameter In parameters
            If Regex.IsMatch(statement, Regex.Escape(p.ParameterName) & "\b", RegexOptions.IgnoreCase) Then
              cmd.Parameters.Add(New SqliteParameter(p.ParameterName, p.Value))
            End If
          Next
          Using reader As SqliteDataReader = cmd.ExecuteReader()
            If reader.FieldCount > 0 Then
              result = ReadTable(reader, booleanColumns)
            End If
          End Using
        End Using
      Next
      Return result
    End Function

    ''' <summary>
    ''' Types each column by its declared type, else by a CONVERT(bit, …) alias, else by the
    ''' declared type of the schema's columns of that name, else by the stored values.
    ''' </summary>
    Private Function ReadTable(reader As SqliteDataReader, booleanColumns As HashSet(Of String)) As DataTable
      Dim schema As DataTable = reader.GetSchemaTable()
      Dim declaredTypes As String() = Enumerable.Range(0, reader.FieldCount).Select(Function(i) DeclaredType(schema, i)).ToArray()
      Dim rows As New List(Of Object())
      While reader.Read()
        Dim values(reader.FieldCount - 1) As Object
        reader.GetValues(values)
        rows.Add(values)
      End While
      Dim table As New DataTable()
      Dim types(reader.FieldCount - 1) As Type
      For i As Integer = 0 To reader.FieldCount - 1
        Dim declared As String = declaredTypes(i)
        If declared = String.Empty AndAlso booleanColumns.Contains(reader.GetName(i)) Then declared = "BIT"
        If declared = String.Empty Then declared = SchemaColumnType(reader.GetName(i))
        types(i) = ClrType(declared)
        If types(i) Is Nothing Then
          Dim sample As Object = rows.Select(Function(r) r(i)).FirstOrDefault(Function(v) Not IsDBNull(v))
          types(i) = If(sample Is Nothing, GetType(String), If(TypeOf sample Is Long, GetType(Integer), sample.GetType()))
        End If
        Dim name As String = reader.GetName(i)
        Dim n As Integer = 1
        While table.Columns.Contains(name)
          name = reader.GetName(i) & n
          n += 1
        End While
        table.Columns.Add(name, types(i))
      Next
      For Each values As Object() In rows
        For i As Integer = 0 To values.Length - 1
          If Not IsDBNull(values(i)) Then values(i) = ToClr(values(i), types(i))
        Next
        table.Rows.Add(values)
      Next
      Return table
    End Function

    Private Shared Function DeclaredType(schema As DataTable, i As Integer) As String
      If schema.Columns.Contains("BaseColumnName") AndAlso Not IsDBNull(schema.Rows(i)("BaseColumnName")) AndAlso Not IsDBNull(schema.Rows(i)("DataTypeName")) Then
        Return schema.Rows(i)("DataTypeName").ToString()
      End If
      Return String.Empty
    End Function

    Private m_SchemaTypes As Dictionary(Of String, String)

    ''' <summary>The declared type of every column of that name in the schema, when they agree.</summary>
    Private Function SchemaColumnType(column As String) As String
      If m_SchemaTypes Is Nothing Then LoadSchemaTypes()
      Dim result As String = String.Empty
      m_SchemaTypes.TryGetValue(column, result)
      Return If(result, String.Empty)
    End Function

    Private Sub LoadSchemaTypes()
      m_SchemaTypes = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each schema As String In {"main"}.Concat(AttachedSchemas)
        Dim tables As New List(Of String)
        Using cmd As SqliteCommand = m_Connection.CreateCommand()
          cmd.CommandText = $"SELECT name FROM {schema}.sqlite_master WHERE type = 'table'"
          Using r As SqliteDataReader = cmd.ExecuteReader()
            While r.Read()
              tables.Add(r.GetString(0))
            End While
          End Using
        End Using
        For Each t As String In tables
          Using cmd As SqliteCommand = m_Connection.CreateCommand()
            cmd.CommandText = $"PRAGMA {schema}.table_info([{t}])"
            Using r As SqliteDataReader = cmd.ExecuteReader()
              While r.Read()
                Dim known As String = Nothing
                If m_SchemaTypes.TryGetValue(r.GetString(1), known) AndAlso ClrType(known) IsNot ClrType(r.GetString(2)) Then
                  m_SchemaTypes(r.GetString(1)) = String.Empty
                ElseIf known Is Nothing Then
                  m_SchemaTypes(r.GetString(1)) = r.GetString(2)
                End If
              End While
            End Using
          End Using
        Next
      Next
    End Sub

    Private Shared Function ClrType(declared As String) As Type
      Dim d As String = declared.ToUpperInvariant()
      ' Any declared type naming DATE or TIME becomes Date, SQL Server's time and datetimeoffset
      ' included, which SQL Server's client reads as TimeSpan and DateTimeOffset.
      If d.Contains("DATE") OrElse d.Contains("TIME") Then Return GetType(Date)
      If d = "BIT" OrElse d = "BOOLEAN" Then Return GetType(Boolean)
      If d.Contains("UNIQUEIDENTIFIER") Then Return GetType(Guid)
      ' Every declared type containing INT becomes Integer, bigint, smallint and tinyint too,
      ' whereas SQL Server's client gives Long, Short and Byte for those.
      If d.Contains("INT") Then Return GetType(Integer)
      ' REAL maps to Double here, while SQL Server's client reads real as Single.
      If d.Contains("FLOAT") OrElse d.Contains("REAL") OrElse d.Contains("DOUBLE") Then Return GetType(Double)
      If d.Contains("DECIMAL") OrElse d.Contains("NUMERIC") OrElse d.Contains("MONEY") Then Return GetType(Decimal)
      If d.Contains("CHAR") OrElse d.Contains("TEXT") OrElse d.Contains("CLOB") Then Return GetType(String)
      Return Nothing
    End Function

    Private Shared Function ToClr(value As Object, target As Type) As Object
      If target Is GetType(Date) Then Return Date.Parse(value.ToString(), Globalization.CultureInfo.InvariantCulture)
      If target Is GetType(Guid) Then Return Guid.Parse(value.ToString())
      If target Is GetType(Boolean) Then Return Convert.ToInt64(value) <> 0
      If target Is GetType(String) Then Return value.ToString()
      Return Convert.ChangeType(value, target, Globalization.CultureInfo.InvariantCulture)
    End Function

#Region "T-SQL adaptation"

    Private Shared ReadOnly TokenPattern As New Regex("\s+|--[^\n]*|/\*.*?\*/|'(?:[^']|'')*'|\[[^\]]*\]|""[^""]*""|[@#A-Za-z_][A-Za-z0-9_@#$]*|\d+(?:\.\d+)?|<=|>=|<>|!=|\|\||.", RegexOptions.Singleline)

    ''' <summary>
    ''' Splits a batch into SQLite statements: + between strings becomes ||, ISNULL IFNULL,
    ''' CONVERT(bit, x) a cast (its alias noted as Boolean), TOP n a LIMIT, DECLARE @t TABLE a
    ''' temporary table, and statements not separated by semicolons are separated.
    ''' </summary>
    Private Function Translate(sql As String, booleanColumns As HashSet(Of String)) As List(Of String)
      Dim tokens As List(Of String) = TokenPattern.Matches(sql).Cast(Of Match)().Select(Function(m) m.Value).ToList()
      Dim tableVariables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      For i As Integer = 0 To tokens.Count - 1
        If Lower(tokens(i)) = "declare" AndAlso Lower(NextToken(tokens, NextIndex(tokens, i))) = "table" Then
          Dim nameIndex As Integer = NextIndex(tokens, i)
          tableVariables.Add(tokens(nameIndex))
          tokens(i) = "CREATE TEMP TABLE"
          tokens(NextIndex(tokens, nameIndex)) = String.Empty
        End If
      Next
      ' Pending LIMIT clauses, each to be placed where the parenthesis depth falls below its own.
      Dim limits As New List(Of KeyValuePair(Of Integer, String))
      Dim statements As New List(Of String)
      Dim current As New StringBuilder()
      Dim depth As Integer = 0
      Dim lastWord As String = String.Empty
      Dim inInsert As Boolean = False
      Dim closeWith As New Dictionary(Of Integer, String)
      For i As Integer = 0 To tokens.Count - 1
        Dim token As String = tokens(i)
        Dim word As String = Lower(token)
        If word = String.Empty Then Continue For
        If tableVariables.Contains(token) Then token = "tv_" & token.Substring(1)
        If depth = 0 AndAlso (token = ";" OrElse (StatementStarts.Contains(word.Split(" "c)(0)) AndAlso Not (word = "select" AndAlso (inInsert OrElse {"union", "all", "except", "intersect"}.Contains(lastWord))))) Then
          FlushLimits(limits, 0, current)
          If current.ToString().Trim() <> String.Empty Then statements.Add(current.ToString())
          current.Clear()
          If token = ";" Then Continue For
          inInsert = (word = "insert")
        ElseIf word = "select" AndAlso inInsert Then
          inInsert = False
        End If
        Select Case True
          Case token = "("
            depth += 1
          Case token = ")"
            FlushLimits(limits, depth, current)
            If closeWith.ContainsKey(depth) Then
              current.Append(closeWith(depth))
              closeWith.Remove(depth)
              Dim aliasName As String = NextToken(tokens, i)
              If Lower(aliasName) = "as" Then aliasName = NextToken(tokens, NextIndex(tokens, i))
              booleanColumns.Add(aliasName.Trim("["c, "]"c))
            End If
            depth -= 1
          Case token = "+"
            ' Every + token outside a string literal becomes ||, so 1 + 2 gives the text 12 here,
            ' where SQL Server adds the numbers to 3.
            token = "||"
          Case word = "isnull" AndAlso NextToken(tokens, i) = "("
            token = "ifnull"
          Case word = "convert" AndAlso NextToken(tokens, i) = "(" AndAlso Lower(NextToken(tokens, NextIndex(tokens, i))) = "bit"
            ' CONVERT ( bit , x ) becomes CAST ( x AS BIT ): the type and comma are dropped here.
            Dim openIndex As Integer = NextIndex(tokens, i)
            Dim bitIndex As Integer = NextIndex(tokens, openIndex)
            tokens(bitIndex) = String.Empty
            tokens(NextIndex(tokens, bitIndex)) = String.Empty
            closeWith(depth + 1) = " AS BIT"
            token = "CAST"
          Case word = "top" AndAlso {"select", "distinct"}.Contains(lastWord)
            Dim countIndex As Integer = NextIndex(tokens, i)
            limits.Add(New KeyValuePair(Of Integer, String)(depth, " LIMIT " & tokens(countIndex) & " "))
            tokens(countIndex) = String.Empty
            token = String.Empty
        End Select
        current.Append(token)
        If Not String.IsNullOrWhiteSpace(token) AndAlso Not token.StartsWith("--") Then lastWord = word
      Next
      FlushLimits(limits, 0, current)
      If current.ToString().Trim() <> String.Empty Then statements.Add(current.ToString())
      For Each name As String In tableVariables
        ' A table variable becomes a temp table on the one shared connection, so it outlives its
        ' batch until a later batch declaring the same name drops it, whereas in SQL Server it
        ' ends with its batch.
        statements.Insert(0, "DROP TABLE IF EXISTS temp.tv_" & name.Substring(1))
      Next
      Return statements
    End Function

    Private Shared Sub FlushLimits(limits As List(Of KeyValuePair(Of Integer, String)), depth As Integer, current As StringBuilder)
      For Each limit In limits.Where(Function(l) l.Key >= depth).ToList()
        current.Append(limit.Value)
        limits.Remove(limit)
      Next
    End Sub

    Private Shared Function Lower(token As String) As String
      Return If(token, String.Empty).ToLowerInvariant()
    End Function

    ''' <summary>The index of the next token that is no white space or comment.</summary>
    Private Shared Function NextIndex(tokens As List(Of String), i As Integer) As Integer
      Dim j As Integer = i + 1
      While j < tokens.Count AndAlso (String.IsNullOrWhiteSpace(tokens(j)) OrElse tokens(j).StartsWith("--") OrElse tokens(j).StartsWith("/*"))
        j += 1
      End While
      Return j
    End Function

    Private Shared Function NextToken(tokens As List(Of String), i As Integer) As String
      Dim j As Integer = NextIndex(tokens, i)
      Return If(j < tokens.Count, tokens(j), String.Empty)
    End Function

#End Region

  End Class

End Namespace
