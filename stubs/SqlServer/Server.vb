' Stand-in for Microsoft SQL Server, which can't be had on this machine. Written from what src/Config.vb, the
' XPO stand-in and src/Schema.sql send through Mono's System.Data.SqlClient: it listens on 127.0.0.1, speaks
' TDS 7.4 (Session.vb) and hands each statement to SQLite (Statements.vb), one SQLite file a database. The
' server's own lists (databases, and logins with their password and default database) are kept in
' server.sqlite in the same folder, which each database's connection attaches as "sys".
'
' Usage: mono SqlServer.exe PORT FOLDER [LOGIN:PASSWORD[:DEFAULTDATABASE]]...
' PORT 0 takes a free port. The first line printed names the port that it listens on.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class Server
  Public ReadOnly Folder As String

  Public Shared Function Main(args As String()) As Integer
    If args.Length < 2 Then
      Console.Error.WriteLine("usage: mono SqlServer.exe PORT FOLDER [LOGIN:PASSWORD[:DEFAULTDATABASE]]...")
      Return 2
    End If
    Dim server As New Server(args(1))
    For Each login As String In args.Skip(2)
      Dim parts As String() = login.Split(":"c)
      server.Run("INSERT OR REPLACE INTO server_principals (name, password, default_database) VALUES (@p0, @p1, @p2)",
                 parts(0), parts(1), If(parts.Length > 2, parts(2), Nothing))
    Next
    Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
    listener.Start()
    Console.WriteLine("listening on 127.0.0.1,{0}", CType(listener.LocalEndpoint, IPEndPoint).Port)
    Do
      Dim session As New Session(server, listener.AcceptTcpClient())
      Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
      worker.Start()
    Loop
  End Function

  Public Sub New(folder As String)
    Me.Folder = Path.GetFullPath(folder)
    Directory.CreateDirectory(Me.Folder)
    Run("CREATE TABLE IF NOT EXISTS databases (name TEXT COLLATE NOCASE PRIMARY KEY)")
    Run("CREATE TABLE IF NOT EXISTS server_principals (name TEXT COLLATE NOCASE PRIMARY KEY, password TEXT, default_database TEXT)")
    If Resolve("master") Is Nothing Then CreateDatabase("master")
  End Sub

  ''' <summary>Runs a statement on the server's own lists, with values as @p0, @p1...; gives the first value.</summary>
  Public Function Run(sql As String, ParamArray values As Object()) As Object
    Using connection As New SqliteConnection(String.Format("Data Source={0};Default Timeout=30", ServerFile)),
          command As New SqliteCommand(sql, connection)
      For i As Integer = 0 To values.Length - 1
        command.Parameters.AddWithValue("@p" & i, values(i))
      Next
      connection.Open()
      Return command.ExecuteScalar()
    End Using
  End Function

  ''' <summary>The database's name as listed, or Nothing where it is not there.</summary>
  Public Function Resolve(database As String) As String
    Return Run("SELECT name FROM databases WHERE name = @p0", database)
  End Function

  Public Sub CreateDatabase(name As String)
    If Resolve(name) IsNot Nothing Then
      Throw New ServerException(1801, String.Format("Database '{0}' already exists. Choose a different database name.", name))
    End If
    SqliteConnection.CreateFile(FileOf(name))
    Run("INSERT INTO databases (name) VALUES (@p0)", name)
  End Sub

  Public Sub DropDatabase(name As String)
    Dim listed As String = Resolve(name)
    If listed Is Nothing Then
      Throw New ServerException(3701, String.Format("Cannot drop the database '{0}', because it does not exist or you do not have permission.", name))
    End If
    Run("DELETE FROM databases WHERE name = @p0", listed)
    File.Delete(FileOf(listed))
  End Sub

  ''' <summary>The database's name as listed; error 911 where it is not there.</summary>
  Public Function Existing(database As String) As String
    Dim listed As String = Resolve(database)
    If listed Is Nothing Then
      Throw New ServerException(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", database))
    End If
    Return listed
  End Function

  ''' <summary>Opens a listed database, with the server's lists attached as "sys".</summary>
  Public Function Open(database As String) As SqliteConnection
    Dim connection As New SqliteConnection(String.Format("Data Source={0};FailIfMissing=True;Default Timeout=30", FileOf(Existing(database))))
    connection.Open()
    Using attach As New SqliteCommand("ATTACH DATABASE @file AS sys", connection)
      attach.Parameters.AddWithValue("@file", ServerFile)
      attach.ExecuteNonQuery()
    End Using
    Return connection
  End Function

  Private ReadOnly Property ServerFile As String
    Get
      Return Path.Combine(Folder, "server.sqlite")
    End Get
  End Property

  Private Function FileOf(database As String) As String
    Return Path.Combine(Folder, database & ".db")
  End Function
End Class

''' <summary>An error that SQL Server reports with its own number.</summary>
Public Class ServerException
  Inherits Exception
  Public ReadOnly Number As Integer

  Public Sub New(number As Integer, message As String)
    MyBase.New(message)
    Me.Number = number
  End Sub
End Class
