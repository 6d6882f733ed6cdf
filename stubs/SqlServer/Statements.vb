' Part of the SQL Server stand-in (see Server.vb): runs a batch statement by statement. The server's own
' statements (databases, logins, USE) are done here; the rest goes to SQLite, with only the T-SQL that SQLite
' lacks translated: IDENTITY columns, an INSERT without a column list that skips one, TOP n and IF [NOT] EXISTS.
Partial Public Class Session
  Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
  Private Const TopPattern As String = "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?"
  Private Const Name As String = "\s+(?:\[(?<name>(?:[^\]]|\]\])+)\]|(?<name>\w+))"

  Private Sub Batch(sql As String, parameters As Dictionary(Of String, Object))
    Dim statements As List(Of String) = Split(sql)
    If statements.Count = 0 Then Done(0, 0, 0)
    For i As Integer = 0 To statements.Count - 1
      Execute(statements(i), parameters, If(i < statements.Count - 1, 1, 0))
    Next
  End Sub

  Private Sub Execute(sql As String, parameters As Dictionary(Of String, Object), more As Integer)
    Dim condition As Match = Regex.Match(sql, "^\s*IF\s*(\()?\s*(NOT\s+)?EXISTS\s*\(", Options)
    If condition.Success Then
      Dim closing As Integer = ClosingParenthesis(sql, condition.Length)
      Dim statement As String = sql.Substring(closing + 1)
      If condition.Groups(1).Success Then statement = statement.Substring(statement.IndexOf(")"c) + 1)
      If Exists(sql.Substring(condition.Length, closing - condition.Length), parameters) Xor condition.Groups(2).Success Then
        Execute(statement, parameters, more)
      Else
        Done(more, 0, 0)
      End If
      Return
    End If

    Dim command As Match = Regex.Match(sql, "^\s*(?<verb>USE|CREATE\s+DATABASE|DROP\s+DATABASE)" & Name & "\s*$", Options)
    Dim login As Match = Regex.Match(sql, "^\s*CREATE\s+LOGIN" & Name & "\s+WITH\s+PASSWORD\s*=\s*'(?<password>(?:[^']|'')*)'\s*$", Options)
    If command.Success Then
      Dim target As String = command.Groups("name").Value.Replace("]]", "]")
      Select Case Regex.Replace(command.Groups("verb").Value.ToUpper(), "\s+", " ")
        Case "USE"
          Dim listed As String = server.Existing(target)
          EnvChange(1, BVarChar(listed), BVarChar(database))
          database = listed
        Case "CREATE DATABASE"
          server.CreateDatabase(target)
        Case Else
          ' Only this session's own database is checked. SQL Server also refuses the drop while
          ' any other connection is using the database.
          If String.Equals(server.Resolve(target), database, StringComparison.OrdinalIgnoreCase) Then
            Throw New ServerException(3702, String.Format("Cannot drop database ""{0}"" because it is currently in use.", target))
          End If
          server.DropDatabase(target)
      End Select
      Done(more, 0, 0)
    ElseIf login.Success Then
      Dim user As String = login.Groups("name").Value.Replace("]]", "]")
      If server.Run("SELECT name FROM server_principals WHERE name = @p0", user) IsNot Nothing Then
        Throw New ServerException(15025, String.Format("The server principal '{0}' already exists.", user))
      End If
      server.Run("INSERT INTO server_principals (name, password) VALUES (@p0, @p1)", user, login.Groups("password").Value.Replace("''", "'"))
      Done(more, 0, 0)
    ElseIf Regex.IsMatch(sql, "^\s*(ALTER\s+DATABASE|CREATE\s+USER|EXEC(UTE)?\s+sp_addrolemember)\b", Options) Then
      ' database settings, users and roles: SQLite keeps none of them
      Done(more, 0, 0)
    Else
      ' Each statement opens its own SQLite connection. So temporary tables and transactions do
      ' not carry from one statement to the next, as they do within a SQL Server session.
      Using connection As SqliteConnection = server.Open(database), reader As SqliteDataReader = Prepare(sql, parameters, connection).ExecuteReader()
        If reader.FieldCount = 0 Then
          Done(more Or &H10, 0, Math.Max(reader.RecordsAffected, 0))
        Else
          Result(reader, more)
        End If
      End Using
    End If
  End Sub

  Private Function Exists(query As String, parameters As Dictionary(Of String, Object)) As Boolean
    Using connection As SqliteConnection = server.Open(database), reader As SqliteDataReader = Prepare(query, parameters, connection).ExecuteReader()
      Return reader.Read()
    End Using
  End Function

  Private Shared Function Prepare(sql As String, parameters As Dictionary(Of String, Object), connection As SqliteConnection) As SqliteCommand
    Dim command As New SqliteCommand(Translate(sql, connection), connection)
    For Each parameter As KeyValuePair(Of String, Object) In parameters
      command.Parameters.AddWithValue(parameter.Key, parameter.Value)
    Next
    Return command
  End Function

  Private Shared Function Translate(sql As String, connection As SqliteConnection) As String
    ' An IDENTITY's seed and increment are dropped, so numbering starts at 1 and steps by 1
    ' whatever IDENTITY(seed, step) said. SQL Server starts at the seed.
    sql = Regex.Replace(sql, "(\[?\w+\]?)\s+INT(EGER)?(\s+NOT\s+NULL)?\s+IDENTITY(\s*\(\s*\d+\s*,\s*\d+\s*\))?(\s+NOT\s+NULL|\s+PRIMARY\s+KEY)*",
                        "$1 INTEGER PRIMARY KEY AUTOINCREMENT", Options)
    Dim top As Match = Regex.Match(sql, TopPattern, Options)
    While top.Success
      Dim ending As Integer = ClosingParenthesis(sql, top.Index + top.Length)
      sql = sql.Substring(0, top.Index) & "SELECT " & sql.Substring(top.Index + top.Length, ending - top.Index - top.Length) &
            " LIMIT " & top.Groups(1).Value & sql.Substring(ending)
      top = Regex.Match(sql, TopPattern, Options)
    End While
    Dim insert As Match = Regex.Match(sql, "^\s*INSERT\s+INTO\s+\[?(\w+)\]?\s+VALUES\b", Options)
    If insert.Success Then
      Dim table As String = insert.Groups(1).Value
      Using definition As New SqliteCommand("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @table", connection)
        definition.Parameters.AddWithValue("@table", table)
        If Not Regex.IsMatch(CStr(definition.ExecuteScalar()) & "", "AUTOINCREMENT", Options) Then Return sql
      End Using
      Dim columns As New List(Of String)
      Using info As New SqliteCommand("PRAGMA table_info([" & table & "])", connection), reader As SqliteDataReader = info.ExecuteReader()
        While reader.Read()
          If CLng(reader("pk")) = 0 Then columns.Add("[" & reader("name").ToString() & "]")
        End While
      End Using
      sql = String.Format("INSERT INTO [{0}] ({1}) VALUES{2}", table, String.Join(", ", columns), sql.Substring(insert.Length))
    End If
    Return sql
  End Function

  ''' <summary>Where the parenthesis open before start closes; the end of the text where none is open.</summary>
  Private Shared Function ClosingParenthesis(sql As String, start As Integer) As Integer
    Dim depth As Integer = 0
    Dim quoted As Boolean = False
    For i As Integer = start To sql.Length - 1
      If sql(i) = "'"c Then quoted = Not quoted
      If quoted Then Continue For
      If sql(i) = "("c Then depth += 1
      If sql(i) = ")"c Then
        If depth = 0 Then Return i
        depth -= 1
      End If
    Next
    Return sql.Length
  End Function

  ''' <summary>The batch's statements: split at semicolons, comments left out, quoted text kept whole.</summary>
  Private Shared Function Split(batch As String) As List(Of String)
    Dim statements As New List(Of String)
    Dim current As New StringBuilder()
    Dim i As Integer = 0
    While i < batch.Length
      Dim c As Char = batch(i)
      Dim ending As Integer = -1
      If c = "'"c OrElse c = "["c OrElse c = """"c Then
        ending = batch.IndexOf(If(c = "["c, "]"c, c), i + 1) + 1
        current.Append(batch, i, If(ending = 0, batch.Length, ending) - i)
      ElseIf String.CompareOrdinal(batch, i, "/*", 0, 2) = 0 Then
        ending = batch.IndexOf("*/", i) + 2
      ElseIf String.CompareOrdinal(batch, i, "--", 0, 2) = 0 Then
        ending = batch.IndexOf(vbLf, i) + 1
      ElseIf c = ";"c Then
        statements.Add(current.ToString())
        current.Clear()
      Else
        current.Append(c)
      End If
      i = If(ending = -1, i + 1, If(ending <= i, batch.Length, ending))
    End While
    statements.Add(current.ToString())
    Return statements.Where(Function(statement) statement.Trim() <> "").ToList()
  End Function

  ''' <summary>COLMETADATA, one ROW a row and DONE; each column's type follows the values that it holds.</summary>
  Private Sub Result(reader As SqliteDataReader, more As Integer)
    Dim rows As New List(Of Object())
    While reader.Read()
      Dim row(reader.FieldCount - 1) As Object
      reader.GetValues(row)
      rows.Add(row)
    End While
    ' Column types come from the values, not from the table. A column with no non-null value goes
    ' out as nvarchar, decimals go as float, and integers go as int or bigint by their range. SQL
    ' Server sends each column's declared type.
    Dim types(reader.FieldCount - 1) As Byte
    Dim sizes(reader.FieldCount - 1) As Byte
    reply.Write(CByte(&H81))
    reply.Write(CUShort(reader.FieldCount))
    For c As Integer = 0 To reader.FieldCount - 1
      Dim column As Integer = c
      Dim values As Object() = rows.Select(Function(row) row(column)).Where(Function(value) Not IsDBNull(value)).ToArray()
      Dim first As Object = values.FirstOrDefault()
      If TypeOf first Is DateTime Then
        types(c) = &H6F : sizes(c) = 8
      ElseIf TypeOf first Is Double OrElse TypeOf first Is Single OrElse TypeOf first Is Decimal Then
        types(c) = &H6D : sizes(c) = 8
      ElseIf TypeOf first Is Long OrElse TypeOf first Is Integer OrElse TypeOf first Is Short OrElse TypeOf first Is Byte Then
        types(c) = &H26
        sizes(c) = If(values.All(Function(value) CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue), 4, 8)
      Else
        types(c) = &HE7
      End If
      reply.Write(0UI)
      reply.Write(CUShort(1))
      reply.Write(types(c))
      If types(c) = &HE7 Then
        reply.Write(CUShort(8000))
        reply.Write(Collation)
      Else
        reply.Write(sizes(c))
      End If
      reply.Write(BVarChar(reader.GetName(c)))
    Next
    For Each row As Object() In rows
      reply.Write(CByte(&HD1))
      For c As Integer = 0 To row.Length - 1
        If types(c) = &HE7 Then
          If IsDBNull(row(c)) Then
            reply.Write(CUShort(&HFFFF))
          Else
            Dim text As Byte() = Encoding.Unicode.GetBytes(row(c).ToString())
            reply.Write(CUShort(text.Length))
            reply.Write(text)
          End If
        ElseIf IsDBNull(row(c)) Then
          reply.Write(CByte(0))
        Else
          reply.Write(sizes(c))
          Select Case types(c)
            Case &H26 : If sizes(c) = 4 Then reply.Write(CInt(row(c))) Else reply.Write(CLng(row(c)))
            Case &H6D : reply.Write(CDbl(row(c)))
            Case Else
              Dim moment As DateTime = CDate(row(c))
              reply.Write(CInt((moment.Date - New DateTime(1900, 1, 1)).TotalDays))
              reply.Write(CUInt(moment.TimeOfDay.Ticks * 300 \ TimeSpan.TicksPerSecond))
          End Select
        End If
      Next
    Next
    Done(more Or &H10, &HC1, rows.Count)
  End Sub
End Class
