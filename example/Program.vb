' The library's example: does the host program's part against a SQL Server whose port on 127.0.0.1 it is
' given (run.sh starts the stand-in in stubs/SqlServer and passes its port).
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports MPLicense

Module Program
  Sub Main(args As String())
    ' args(0) must hold the port. SqlClient reads "host,port" as a TCP address, so no instance
    ' name or port lookup is needed.
    Dim server As String = "127.0.0.1," & args(0)
    Config.SetRegistryValue("LocalSQLServerName", server)
    Config.SetRegistryValue("NetworkSQLServerName", server)
    Config.SetRegistryValue("LocalDBName", "ExampleDB")
    Config.SetRegistryValue("LocalDBPW", Config.Encrypt("example pw", True))

    Config.DropAndCreateLocalSQLDatabase()
    Using command As IDbCommand = Config.getDBCommand()
      command.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql"))
      command.Connection.Open()
      command.ExecuteNonQuery()
      command.CommandText = "INSERT INTO Invoice (InvoiceID, LOCATIONID) VALUES (@InvoiceID, 1)"
      Dim invoice As IDbDataParameter = command.CreateParameter()
      invoice.ParameterName = "@InvoiceID"
      invoice.Value = 1041
      command.Parameters.Add(invoice)
      command.ExecuteNonQuery()
      command.Connection.Close()
    End Using
    ' This is set only after the schema is loaded. The XPO-based Config calls below, such as
    ' GetNextInvoiceID, go through this default layer.
    XpoDefault.DataLayer = XpoDefault.GetDataLayer(Config.GetXPOConn(), AutoCreateOption.None)

    Console.WriteLine("canConnectToLocalDatabase: {0}", Config.canConnectToLocalDatabase())
    Console.WriteLine("setDBOptionValue(""COUNTRY"", ""ZEALAND""): {0}", Config.setDBOptionValue("COUNTRY", "ZEALAND"))
    Console.WriteLine("getDBOptionValue(""COUNTRY""): {0}", Config.getDBOptionValue("COUNTRY"))
    Console.WriteLine("GetCountry: {0}", Config.GetCountry())
    ' This follows ClientNumbersCountUpAndBack, where prefix C{0}, length 5 and count 41 give
    ' C00042. Here the two calls print C-00001 and then C-00002.
    Config.setDBOptionValue("ClientIDPrefix", "C-{0}")
    Config.setDBOptionValue("ClientIDLength", "5")
    Config.setDBOptionValue("ClientIDCount", "0")
    Console.WriteLine("GetNextFormattedClientID: {0}", Config.GetNextFormattedClientID())
    Console.WriteLine("GetNextFormattedClientID: {0}", Config.GetNextFormattedClientID())
    ' In the tests, rows 5 and 9 give 9. With the single row 1041 inserted above, this prints
    ' 1041.
    Console.WriteLine("GetNextInvoiceID: {0}", Config.GetNextInvoiceID())
    Dim secret As String = Config.Encrypt("example secret", True)
    Console.WriteLine("Encrypt(""example secret"", True): {0}", secret)
    Console.WriteLine("Decrypt: {0}", Config.Decrypt(secret, True))
  End Sub
End Module
