' Stand-in for DevExpress XPO (not served by any registry here), written from the calls that src/Config.vb
' and its host program make: a connection string for SQL Server, the default data layer made from it, and
' UnitOfWork.ExecuteScalar, which runs its SQL on that server through System.Data.SqlClient. UnitOfWork is a
' Component, so that its callers can dispose of it; it holds no connection between calls.
Imports System.Data.SqlClient

Namespace DevExpress.Xpo.DB
  Public Enum AutoCreateOption
    None
  End Enum

  Public Class MSSqlConnectionProvider
    Public Shared Function GetConnectionString(server As String, userId As String, password As String, database As String) As String
      Dim builder As New SqlConnectionStringBuilder
      builder.DataSource = server
      builder.UserID = userId
      builder.Password = password
      builder.InitialCatalog = database
      Return builder.ConnectionString
    End Function
  End Class
End Namespace

Namespace DevExpress.Xpo
  ''' <summary>A data layer on one SQL Server database, named by its connection string.</summary>
  Public Class SqlDataLayer
    Public ReadOnly ConnectionString As String

    Public Sub New(connectionString As String)
      Me.ConnectionString = connectionString
    End Sub
  End Class

  Public Class XpoDefault
    Public Shared Property DataLayer As SqlDataLayer

    Public Shared Function GetDataLayer(connectionString As String, autoCreateOption As DB.AutoCreateOption) As SqlDataLayer
      Return New SqlDataLayer(connectionString)
    End Function
  End Class

  Public Class UnitOfWork
    Inherits System.ComponentModel.Component
    Private ReadOnly layer As SqlDataLayer

    Public Sub New(dataLayer As SqlDataLayer)
      layer = dataLayer
    End Sub

    ''' <summary>Runs the SQL and returns the first column of the first row (Nothing where there is no row).</summary>
    Public Function ExecuteScalar(sql As String) As Object
      Using connection As New SqlConnection(layer.ConnectionString), command As New SqlCommand(sql, connection)
        connection.Open()
        Return command.ExecuteScalar()
      End Using
    End Function
  End Class
End Namespace
