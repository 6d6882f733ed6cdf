' Part of the SQL Server stand-in (see Server.vb): one client connection, speaking TDS 7.4 as Mono's
' System.Data.SqlClient does. Requests are PRELOGIN, LOGIN7, SQL batches and RPC sp_executesql; replies are
' the tokens that the client needs, in packets of type 4.
Imports System.Net.Sockets

Partial Public Class Session
  Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
  Private ReadOnly server As Server
  Private ReadOnly client As TcpClient
  Private ReadOnly stream As NetworkStream
  Private ReadOnly reply As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
  Private loginDatabase As String
  Private database As String

  Public Sub New(server As Server, client As TcpClient)
    Me.server = server
    Me.client = client
    client.NoDelay = True
    stream = client.GetStream()
  End Sub

  Public Sub Run()
    Try
      Dim type As Byte, reset As Boolean
      Dim message As Byte() = ReadMessage(type, reset)
      Do While message IsNot Nothing
        ' a pooled connection, opened again, asks for its session as it was at login
        If reset Then database = loginDatabase
        Try
          Select Case type
            Case &H12 : Prelogin()
            Case &H10 : Login(message)
            Case &H1
              Dim headers As Integer = BitConverter.ToInt32(message, 0)
              Batch(Encoding.Unicode.GetString(message, headers, message.Length - headers), New Dictionary(Of String, Object))
            Case &H3 : Rpc(message)
            Case &H6 : Done(&H20, 0, 0)
          End Select
        Catch ex As Exception
          ' Any error that is not a ServerException, such as one raised by SQLite, comes back as
          ' number 50000 with severity 16. SQL Server reports each error under its own number and
          ' severity.
          Fail(If(TypeOf ex Is ServerException, CType(ex, ServerException).Number, 50000), 16, ex.Message)
        End Try
        Send()
        If type = &H10 AndAlso loginDatabase Is Nothing Then Exit Do
        message = ReadMessage(type, reset)
      Loop
    Catch ex As IOException
    Finally
      client.Close()
    End Try
  End Sub

#Region "Packets"
  Private Function ReadMessage(ByRef type As Byte, ByRef reset As Boolean) As Byte()
    Dim message As New MemoryStream()
    Dim header(7) As Byte
    Dim first As Boolean = True
    Do
      If Not ReadExactly(header) Then Return Nothing
      If first Then
        type = header(0)
        reset = (header(1) And &H8) <> 0
        first = False
      End If
      Dim body(header(2) * 256 + header(3) - 9) As Byte
      If Not ReadExactly(body) Then Return Nothing
      message.Write(body, 0, body.Length)
    Loop Until (header(1) And &H1) <> 0
    Return message.ToArray()
  End Function

  Private Function ReadExactly(buffer As Byte()) As Boolean
    Dim count As Integer = 0
    While count < buffer.Length
      Dim read As Integer = stream.Read(buffer, count, buffer.Length - count)
      If read = 0 Then Return False
      count += read
    End While
    Return True
  End Function

  ''' <summary>Sends what the tokens wrote, as packets of at most 4096 bytes, the last one marked.</summary>
  Private Sub Send()
    Dim data As Byte() = CType(reply.BaseStream, MemoryStream).ToArray()
    reply.BaseStream.SetLength(0)
    Dim offset As Integer = 0
    Dim packet As Integer = 1
    Do
      Dim size As Integer = Math.Min(4096 - 8, data.Length - offset)
      Dim last As Boolean = offset + size = data.Length
      Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(packet And 255), 0}
      stream.Write(header, 0, header.Length)
      stream.Write(data, offset, size)
      offset += size
      packet += 1
      If last Then Exit Do
    Loop
  End Sub
#End Region

#Region "Requests"
  Private Sub Prelogin()
    ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID (empty), MARS, terminator; then their data
    reply.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                            14, 0, 0, 0, 0, 0, 2, 0, 0})
  End Sub

  Private Sub Login(message As Byte())
    Dim user As String = LoginText(message, 40, False)
    Dim requested As String = LoginText(message, 68, False)
    Dim defaultDatabase As Object = server.Run("SELECT COALESCE(default_database, 'master') FROM server_principals WHERE name = @p0 AND password = @p1",
                                               user, LoginText(message, 44, True))
    If defaultDatabase Is Nothing Then
      Fail(18456, 14, String.Format("Login failed for user '{0}'.", user))
      Return
    End If
    Dim landed As String = If(requested = "", If(server.Resolve(defaultDatabase), "master"), server.Resolve(requested))
    If landed Is Nothing Then
      Fail(4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", requested))
      Return
    End If
    EnvChange(7, {CByte(Collation.Length)}.Concat(Collation).ToArray(), {0})
    Dim name As Byte() = BVarChar("SqlServer stand-in")
    reply.Write(CByte(&HAD))
    reply.Write(CUShort(1 + 4 + name.Length + 4))
    reply.Write(CByte(1))
    reply.Write(New Byte() {&H74, 0, 0, 4})
    reply.Write(name)
    reply.Write(New Byte() {14, 0, 0, 0})
    EnvChange(1, BVarChar(landed), BVarChar("master"))
    Done(0, 0, 0)
    loginDatabase = landed
    database = landed
  End Sub

  ''' <summary>A string of LOGIN7, by the place of its offset and length; a password is decoded as TDS encodes it.</summary>
  Private Shared Function LoginText(message As Byte(), place As Integer, password As Boolean) As String
    Dim bytes As Byte() = message.Skip(BitConverter.ToUInt16(message, place)).Take(BitConverter.ToUInt16(message, place + 2) * 2).ToArray()
    If password Then
      For i As Integer = 0 To bytes.Length - 1
        Dim b As Integer = bytes(i) Xor &HA5
        bytes(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
      Next
    End If
    Return Encoding.Unicode.GetString(bytes)
  End Function

  ''' <summary>RPC sp_executesql: the statement, its declarations, then the named parameters.</summary>
  Private Sub Rpc(message As Byte())
    Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
    reader.BaseStream.Position = BitConverter.ToInt32(message, 0)
    ' Only sp_executesql, sent by its procedure ID 10, is run here. SQL Server runs any stored
    ' procedure named in an RPC request.
    If reader.ReadUInt16() <> &HFFFF OrElse reader.ReadUInt16() <> 10 Then
      Throw New ServerException(2812, "Only sp_executesql is served here.")
    End If
    reader.ReadUInt16()
    Dim statement As String = Nothing
    Dim parameters As New Dictionary(Of String, Object)
    Dim index As Integer = 0
    Do While reader.BaseStream.Position < message.Length
      Dim name As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
      reader.ReadByte()
      Dim value As Object = ReadValue(reader)
      If index = 0 Then
        statement = value
      ElseIf index > 1 Then
        parameters(name) = value
      End If
      index += 1
    Loop
    Batch(statement, parameters)
  End Sub

  Private Shared Function ReadValue(reader As BinaryReader) As Object
    Dim type As Byte = reader.ReadByte()
    If type = &HE7 OrElse type = &HEF Then
      reader.ReadUInt16()
      reader.ReadBytes(Collation.Length)
      Dim length As Integer = reader.ReadUInt16()
      If length = &HFFFF Then Return DBNull.Value
      Return Encoding.Unicode.GetString(reader.ReadBytes(length))
    End If
    reader.ReadByte()
    Dim data As Byte() = reader.ReadBytes(reader.ReadByte())
    If data.Length = 0 Then Return DBNull.Value
    Select Case type
      Case &H26
        Select Case data.Length
          Case 1 : Return data(0)
          Case 2 : Return BitConverter.ToInt16(data, 0)
          Case 4 : Return BitConverter.ToInt32(data, 0)
          Case Else : Return BitConverter.ToInt64(data, 0)
        End Select
      Case &H6D : Return If(data.Length = 4, BitConverter.ToSingle(data, 0), BitConverter.ToDouble(data, 0))
      Case &H6F : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddTicks(BitConverter.ToUInt32(data, 4) * TimeSpan.TicksPerSecond \ 300)
      Case &H68 : Return data(0) <> 0
    End Select
    ' Parameters of any other type, such as decimal or uniqueidentifier, are refused here. SQL
    ' Server accepts every TDS parameter type.
    Throw New ServerException(8016, String.Format("Parameters of TDS type 0x{0:X2} are not served here.", type))
  End Function
#End Region

#Region "Tokens"
  Private Shared Function BVarChar(text As String) As Byte()
    Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
  End Function

  Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
    reply.Write(CByte(&HE3))
    reply.Write(CUShort(1 + newValue.Length + oldValue.Length))
    reply.Write(type)
    reply.Write(newValue)
    reply.Write(oldValue)
  End Sub

  ''' <summary>DONE: status (1 more, 2 error, 16 count, 32 attention), current command, row count.</summary>
  Private Sub Done(status As Integer, command As Integer, count As Long)
    reply.Write(CByte(&HFD))
    reply.Write(CUShort(status))
    reply.Write(CUShort(command))
    reply.Write(count)
  End Sub

  ''' <summary>An ERROR token and the DONE that ends the request; the client throws SqlException.</summary>
  Private Sub Fail(number As Integer, severity As Integer, text As String)
    Dim serverName As Byte() = BVarChar("SqlServer")
    reply.Write(CByte(&HAA))
    reply.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + serverName.Length + 1 + 4))
    reply.Write(number)
    reply.Write(CByte(1))
    reply.Write(CByte(severity))
    reply.Write(CUShort(text.Length))
    reply.Write(Encoding.Unicode.GetBytes(text))
    reply.Write(serverName)
    reply.Write(CByte(0))
    reply.Write(1)
    Done(2, 0, 0)
  End Sub
#End Region
End Class
