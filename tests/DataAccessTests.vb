Imports System.ComponentModel
Imports System.Data
Imports Xunit

Public Class DataAccessTests

  <Fact>
  Public Sub ExistsTellsWhetherTheQueryReturnsARow()
    ' Sqlite.Open returns the connection already open.
    Using connection As IDbConnection = Sqlite.Open(Sqlite.ConnectionString)
      Assert.True(DapperExtensions.Exists(connection, "SELECT 1 FROM Customers WHERE Name = 'Ada'"))
      Assert.False(DapperExtensions.Exists(connection, "SELECT 1 FROM Customers WHERE Name = 'Bob'"))
      ' Exists accepts a query with or without a parameters object.
      Assert.True(DapperExtensions.Exists(connection, "SELECT 1 FROM Customers WHERE Name = @name", New With {.name = "Ada"}))
      Assert.False(DapperExtensions.Exists(connection, "SELECT 1 FROM Customers WHERE Name = @name", New With {.name = "Bob"}))
    End Using
  End Sub

  <Fact>
  Public Sub DisposeDisposesTheContextOnce()
    ' This class has no constructor registering the parameter, and the DAO's context needs it.
    DaoManager.AddParameter("ConnectionString", Sqlite.ConnectionString)
    Dim dao As CustomerDao = DaoManager(Of CustomerDao).CreateInstance()
    Dim disposals As Integer = 0
    ' The cast works because the provider's connection derives from DbConnection, a Component,
    ' which gives access to the Disposed event.
    AddHandler DirectCast(dao.Context, Component).Disposed, Sub() disposals += 1
    dao.Dispose()
    ' The second Dispose must not dispose the context again; the counter below would reach 2.
    dao.Dispose()
    Assert.Equal(1, disposals)
    ' Context stays readable after Dispose and reports a closed connection.
    Assert.Equal(ConnectionState.Closed, dao.Context.State)
  End Sub

End Class
