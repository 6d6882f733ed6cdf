Imports System.Data.SqlClient
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free port with the admin and report logins of
''' Config.vb's fixed connection strings, points the settings at it, makes the database with
''' Config.DropAndCreateLocalSQLDatabase and loads src/Schema.sql through Config.getDBCommand.
''' </summary>
Public Class DatabaseFixture
  Implements IDisposable
  Public Const Base As String = "ConfigDBTests"
  Public Shared ReadOnly Password As String = Config.Encrypt("practice pw", True)
  Private ReadOnly server As Process
  ''' <summary>
  ''' Each fixture gets a new folder, so no server.sqlite or database file from an earlier run is
  ''' picked up.
  ''' </summary>
  Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ConfigTestsSqlServer" & Guid.NewGuid().ToString("N"))

  Public Sub New()
    ' Port 0 lets the server take a free port. Standard output is redirected so that its first
    ' line, which names that port, can be read.
    Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" 0 ""{1}"" YOUR_ADMIN_DB_USER:YOUR_DEFAULT_DB_PASSWORD YOUR_REPORT_DB_USER:YOUR_REPORT_DB_PASSWORD",
                                                            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe"), folder)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
    server = Process.Start(start)
    ' The server prints this line only after its listener has started, so once the line is read,
    ' connections are accepted. The text after the comma is the port.
    Dim address As String = "127.0.0.1," & server.StandardOutput.ReadLine().Split(","c)(1)
    ' Both deletes pass False, so a key that is not there raises nothing. Settings left by an
    ' earlier run are gone before any is written.
    My.Computer.Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\" & Base, False)
    My.Computer.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\" & Base, False)
    ' DatabaseTests sets this again in its constructor, because xUnit makes a new test-class
    ' instance for each test while this fixture is made once.
    Config.RegistryBase(Base)
    Config.SetRegistryValue("LocalSQLServerName", address)
    Config.SetRegistryValue("NetworkSQLServerName", address)
    Config.SetRegistryValue("LocalDBName", "ConfigTestsDB")
    Config.SetRegistryValue("NetworkDBName", "ConfigTestsDB")
    Config.SetRegistryValue("LocalDBUN", "practice")
    Config.SetRegistryValue("NetworkDBUN", Config.Encrypt("practice", True))
    Config.SetRegistryValue("LocalDBPW", Password)
    Config.SetRegistryValue("Password", Password)
    CreateDatabase()
    XpoDefault.DataLayer = XpoDefault.GetDataLayer(Config.GetXPOConn(), AutoCreateOption.None)
  End Sub

  Public Shared Sub CreateDatabase()
    Config.DropAndCreateLocalSQLDatabase()
    Using command As IDbCommand = Config.getDBCommand()
      command.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql"))
      command.Connection.Open()
      command.ExecuteNonQuery()
      command.Connection.Close()
    End Using
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The process is killed and waited for first, so its SQLite files are no longer open when the
    ' folder is deleted.
    server.Kill()
    server.WaitForExit()
    Directory.Delete(folder, True)
  End Sub
End Class

''' <summary>The jobs that talk to SQL Server, each on data that it writes itself.</summary>
Public Class DatabaseTests
  Implements IClassFixture(Of DatabaseFixture)

  Public Sub New(fixture As DatabaseFixture)
    Config.RegistryBase(DatabaseFixture.Base)
  End Sub

  ''' <summary>Runs SQL with values as @p0, @p1... through the given command; gives the first value.</summary>
  Private Shared Function Run(command As IDbCommand, sql As String, ParamArray values As Object()) As Object
    ' The Using disposes of the command it is given, so each call needs a fresh command from
    ' Config. The values become @p0, @p1... in order.
    Using command
      command.CommandText = sql
      For i As Integer = 0 To values.Length - 1
        Dim parameter As IDbDataParameter = command.CreateParameter()
        parameter.ParameterName = "@p" & i
        parameter.Value = values(i)
        command.Parameters.Add(parameter)
      Next
      command.Connection.Open()
      ' The Finally closes the connection even when the statement throws.
      Try
        Return command.ExecuteScalar()
      Finally
        command.Connection.Close()
      End Try
    End Using
  End Function

  <Fact>
  Public Sub CountryFromTheDatabaseOptions()
    ' Only this test writes COUNTRY, so with no option set the country reads Australia. The value
    ' ZEALAND then reads New Zealand.
    Assert.Equal("Australia", Config.GetCountry())
    Config.setDBOptionValue("COUNTRY", "ZEALAND")
    Assert.Equal("New Zealand", Config.GetCountry())
  End Sub

  <Fact>
  Public Sub TyroIsAvailableOnceEnabledAndItsSdkIsInstalled()
    Dim sdk As String = Path.Combine(Path.GetTempPath(), "ConfigTestsTyro")
    Directory.CreateDirectory(Path.Combine(sdk, "bin"))
    ' The file is deleted first, so a file left by an earlier run cannot make availability pass
    ' early. The asserts expect availability only once the option is on and this file exists.
    File.Delete(Path.Combine(sdk, "bin", "managed dll"))
    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Tyro Payments AMP", "SDK Installation", sdk)
    Assert.False(Config.TyroEftposEnabled())
    Config.setDBOptionValue("EFTPOS_STORES", "True")
    Assert.True(Config.TyroEftposEnabled())
    Assert.Equal(sdk, Config.TyroInstallLocation())
    Assert.False(Config.TyroEftposAvailable())
    File.WriteAllText(Path.Combine(sdk, "bin", "managed dll"), "")
    Assert.True(Config.TyroEftposAvailable())
    Directory.Delete(sdk, True)
    My.Computer.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Tyro Payments AMP")
  End Sub

  <Fact>
  Public Sub NetworkDatabaseAnswersWithItsVersion()
    ' The local and network settings name the same server and database, so this test and
    ' LocalDatabaseAnswersWithItsVersion rewrite one table. Each deletes, then inserts, then
    ' reads.
    Run(Config.getNetworkDBCommand(), "DELETE FROM DBVersion; INSERT INTO DBVersion (DBVersion) VALUES (@p0)", 61)
    Assert.True(Config.canConnectToNetworkDatabase())
    Assert.True(Config.canConnectToNetworkDatabase(5))
    Assert.Equal(61, Config.getNetworkDBVersion())
    ' Assert.Equal compares as Object here, so the value must come back as Integer. The server
    ' sends an integer column as int when every value fits in 32 bits, as 61 does.
    Assert.Equal(61, Run(Config.getNetworkDBCommand(5), "SELECT DBVersion FROM DBVersion"))
    ' The server attaches its list of databases as sys, so sys.databases answers here. A count of
    ' 1 shows ConfigTestsDB is listed.
    Assert.Equal(1, Run(Config.getNetworkDBCommandForRestore(), "SELECT COUNT(*) FROM sys.databases WHERE name = @p0", "ConfigTestsDB"))
  End Sub

  <Fact>
  Public Sub LocalDatabaseAnswersWithItsVersion()
    Run(Config.getDBCommand(), "DELETE FROM DBVersion; INSERT INTO DBVersion (DBVersion) VALUES (@p0)", 62)
    Assert.True(Config.canConnectToLocalDatabase())
    Assert.Equal(62, Config.getLocalDBVersion())
    Assert.Equal(62, Run(Config.getDBReportCommand(), "SELECT DBVersion FROM DBVersion"))
  End Sub

  <Fact>
  Public Sub WrongPasswordCannotConnect()
    ' The Finally writes the fixture's password back even if an assert fails, since later tests
    ' connect with it.
    Config.SetRegistryValue("LocalDBPW", Config.Encrypt("wrong", True))
    Try
      Assert.False(Config.canConnectToLocalDatabase())
      Assert.Equal(-1, Config.getLocalDBVersion())
    Finally
      Config.SetRegistryValue("LocalDBPW", DatabaseFixture.Password)
    End Try
    Assert.True(Config.canConnectToLocalDatabase())
  End Sub

  <Fact>
  Public Sub InstanceNameComesThroughTheAdminCommand()
    Assert.Equal("", Config.getInstanceName())
    ' The INSERT has no column list, so its two values fill OptionKey and OptionValue in order.
    ' Clinic then reads back as Login to Clinic.
    Run(Config.getAdminCommandForLocalSQLServer(), "CREATE TABLE DBOptions (OptionKey NVARCHAR(100), OptionValue NVARCHAR(4000)); INSERT INTO DBOptions VALUES ('SessionName', @p0)", "Clinic")
    Assert.Equal("Login to Clinic", Config.getInstanceName())
  End Sub

  <Fact>
  Public Sub DropsOnlyOrDropsAndCreatesTheDatabase()
    ' Dropped is written first, so getting the default back after recreation shows the drop
    ' removed the data. This test rebuilds the shared database, so other tests cannot count on
    ' rows written earlier.
    Config.setDBOptionValue("Dropped", "no")
    Config.DropAndCreateLocalSQLDatabase(DropOnly:=True)
    Assert.False(Config.canConnectToLocalDatabase())
    DatabaseFixture.CreateDatabase()
    Assert.True(Config.canConnectToLocalDatabase())
    Assert.Equal("gone", Config.getDBOptionValue("Dropped", "gone"))
  End Sub

  <Fact>
  Public Sub OptionIsDefaultThenInsertedThenUpdated()
    Assert.Equal("fallback", Config.getDBOptionValue("Colour", "fallback"))
    ' The insert and the later update both return 0. The count of 1 afterwards shows the second
    ' write replaced the row rather than adding one.
    Assert.Equal(0, Config.setDBOptionValue("Colour", "Red"))
    Assert.Equal("Red", Config.getDBOptionValue("Colour"))
    Assert.Equal(0, Config.setDBOptionValue("Colour", "Blue"))
    Assert.Equal("Blue", Config.getDBOptionValue("Colour"))
    Assert.Equal(1, Run(Config.getDBCommand(), "SELECT COUNT(*) FROM DBOptions WHERE OptionKey = @p0", "Colour"))
  End Sub

  <Fact>
  Public Sub CreatesTheDeletedAppointmentsTableOnce()
    Config.CreateAppointmentsDeletedTable()
    Run(Config.getDBCommand(), "INSERT INTO APPOINTMENTS_DELETED (DATE_DELETED, GUID_APPOINTMENT, COMPUTER_NAME) VALUES (@p0, @p1, @p2)",
        DateTime.Now, Guid.NewGuid().ToString(), "FRONTDESK")
    Assert.Equal(1, Run(Config.getDBCommand(), "SELECT ID FROM APPOINTMENTS_DELETED WHERE COMPUTER_NAME = @p0", "FRONTDESK"))
    ' The table already exists from the first call, so the server's error comes through as
    ' SqlException.
    Assert.Throws(Of SqlException)(Sub() Config.CreateAppointmentsDeletedTable())
  End Sub

  <Fact>
  Public Sub ClientNumbersCountUpAndBack()
    Config.setDBOptionValue("ClientIDPrefix", "C{0}")
    Config.setDBOptionValue("ClientIDLength", "5")
    Config.setDBOptionValue("ClientIDCount", "41")
    ' Count 41 plus 1 is 42. That is padded to length 5 as 00042 and put in place of {0} in C{0},
    ' giving C00042.
    Assert.Equal("C00042", Config.GetNextFormattedClientID())
    Config.ResetNextClientID()
    ' The stored count was 42 after the call above, and resetting takes it back to 41.
    Assert.Equal("41", Config.getDBOptionValue("ClientIDCount"))
  End Sub

  <Fact>
  Public Sub NextAppointmentOfAClientOrNone()
    Dim client As Guid = Guid.NewGuid()
    Dim appointment As New DateTime(2027, 1, 5, 9, 30, 0)
    ' A DateTime parameter goes as SQL datetime, which keeps time to 1/300 of a second. 9:30:00
    ' has no fraction, so it reads back equal.
    Run(Config.getDBCommand(), "INSERT INTO Clients (GUID, NEXT_APPOINTMENT_DATE) VALUES (@p0, @p1)", client.ToString(), appointment)
    Assert.Equal(appointment, Config.GetNextAppointmentDate(client))
    Assert.Equal(appointment.ToString(), Config.GetNextAppointmentDateTime(client))
    ' An unknown client gives DateTime.MinValue and the text NoDate, just as a client with a NULL
    ' date does below.
    Assert.Equal(DateTime.MinValue, Config.GetNextAppointmentDate(Guid.NewGuid()))
    Assert.Equal("NoDate", Config.GetNextAppointmentDateTime(Guid.NewGuid()))
    Dim unbooked As Guid = Guid.NewGuid()
    Run(Config.getDBCommand(), "INSERT INTO Clients (GUID) VALUES (@p0)", unbooked.ToString())
    Assert.Equal(DateTime.MinValue, Config.GetNextAppointmentDate(unbooked))
    Assert.Equal("NoDate", Config.GetNextAppointmentDateTime(unbooked))
  End Sub

  <Fact>
  Public Sub DeletesAppointmentsAndTheirBookings()
    Run(Config.getDBCommand(), "INSERT INTO APPOINTMENTS (GUID) VALUES (@p0); INSERT INTO FOLLOWUP_SESSIONS (FOLLOWUP_TYPE) VALUES (@p1), (@p2)",
        Guid.NewGuid().ToString(), "Appointment", "Recall")
    ' @p0 is used twice, giving two Booking rows, one dated yesterday and one tomorrow. There is
    ' also one Exercise row dated yesterday.
    Run(Config.getDBCommand(), "INSERT INTO ENCOUNTER_WORKOUT (WORKOUT_GROUP, CREATE_DATE) VALUES (@p0, @p1), (@p0, @p2), (@p3, @p1)",
        "Booking", DateTime.Today.AddDays(-1), DateTime.Today.AddDays(1), "Exercise")
    ' Afterwards APPOINTMENTS is empty and only the Recall follow-up is left. ENCOUNTER_WORKOUT
    ' loses just yesterday's Booking row.
    Config.DeleteAppointmentsTable()
    Assert.Equal(0, Run(Config.getDBCommand(), "SELECT COUNT(*) FROM APPOINTMENTS"))
    Assert.Equal("Recall", Run(Config.getDBCommand(), "SELECT FOLLOWUP_TYPE FROM FOLLOWUP_SESSIONS"))
    Assert.Equal(2, Run(Config.getDBCommand(), "SELECT COUNT(*) FROM ENCOUNTER_WORKOUT"))
    Assert.Equal(DateTime.Today.AddDays(1), Run(Config.getDBCommand(), "SELECT CREATE_DATE FROM ENCOUNTER_WORKOUT WHERE WORKOUT_GROUP = @p0", "Booking"))
  End Sub

  <Fact>
  Public Sub NumbersOverallAndPerLocationThroughXpo()
    ' Each VALUES pair is an ID and a location ID. Location 3 gets no rows.
    Run(Config.getDBCommand(), "INSERT INTO Invoice VALUES (5, 1), (9, 2); INSERT INTO Payment VALUES (3, 1), (7, 2); INSERT INTO Refund VALUES (2, 1), (4, 2)")
    ' The expected figures are each table's largest ID: 9 from 5 and 9, 7 from 3 and 7, and 4 from
    ' 2 and 4. Location 3 gives 1.
    Assert.Equal({9, 7, 4}, {Config.GetNextInvoiceID(), Config.GetNextPaymentID(), Config.GetNextRefundID()})
    Assert.Equal({5, 3, 2}, {Config.GetNextInvoiceIDByLocationID(1), Config.GetNextPaymentIDByLocationID(1), Config.GetNextRefundIDByLocationID(1)})
    Assert.Equal({1, 1, 1}, {Config.GetNextInvoiceIDByLocationID(3), Config.GetNextPaymentIDByLocationID(3), Config.GetNextRefundIDByLocationID(3)})
  End Sub

  <Fact>
  Public Sub InvoiceNumberingPerLocationFollowsItsOption()
    Assert.False(Config.GetInvoiceNumberingPerLocation())
    Config.setDBOptionValue("InvoiceNumberingPerLocation", "True")
    Assert.True(Config.GetInvoiceNumberingPerLocation())
    Config.setDBOptionValue("InvoiceNumberingPerLocation", "false")
    Assert.False(Config.GetInvoiceNumberingPerLocation())
  End Sub
End Class
