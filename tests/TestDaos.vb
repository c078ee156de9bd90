Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports Dapper

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A file database made once per run, through Mono's Mono.Data.Sqlite provider.</summary>
Public Module Sqlite

  ''' <summary>
  ''' The module's field initializer runs once, on first use, so the database file is rebuilt once
  ''' per test run.
  ''' </summary>
  Public ReadOnly ConnectionString As String = CreateDatabase()

  ''' <summary>
  ''' Unlike the example's SqliteDao, this returns the connection already open.
  ''' </summary>
  Public Function Open(connectionString As String) As IDbConnection
    Dim connection As IDbConnection = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
    connection.ConnectionString = connectionString
    connection.Open()
    Return connection
  End Function

  Private Function CreateDatabase() As String
    Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Customers.db")
    ' Deleting the old file keeps CREATE TABLE from failing. Delete does nothing if the file is
    ' absent.
    IO.File.Delete(file)
    Dim result As String = "Data Source=" & file
    Using connection As IDbConnection = Open(result)
      ' Only "Ada" is inserted; the tests rely on "Bob" being absent.
      connection.Execute("CREATE TABLE Customers (Name TEXT); INSERT INTO Customers VALUES ('Ada');")
    End Using
    Return result
  End Function

End Module

''' <summary>Base of the tests' DAOs, concrete or scripted: its context comes from the global parameter.</summary>
Public MustInherit Class SqliteDao
  Inherits DaoBase

  ''' <summary>
  ''' The scripted DAOs in DaoManagerTests derive from this class by name, so renaming it breaks
  ''' their source strings.
  ''' </summary>
  Public Overrides Function CreateContext() As IDbConnection
    Return CreateContext(CStr(Parameters("ConnectionString")))
  End Function

  Public Overrides Function CreateContext(connectionString As String) As IDbConnection
    Return Sqlite.Open(connectionString)
  End Function

End Class

''' <summary>
''' Built directly by DaoManager(Of CustomerDao), unlike the scripted class of the same name that
''' implements ICustomerDao.
''' </summary>
Public Class CustomerDao
  Inherits SqliteDao

  Public Function HasCustomer(name As String) As Boolean
    Return DapperExtensions.Exists(Context, "SELECT 1 FROM Customers WHERE Name = @name", New With {name})
  End Function

End Class

Public Interface ICustomerDao
  Inherits IDao
  Function HasCustomer(name As String) As Boolean
End Interface

''' <summary>
''' It adds no members. Being a separate interface gives DaoManager a distinct type argument, so its
''' cached state stays apart from ICustomerDao's.
''' </summary>
Public Interface IVbCustomerDao
  Inherits ICustomerDao
End Interface

Public Interface IVersionDao
  Inherits IDao
  Function Version() As String
End Interface

''' <summary>
''' The broken script cannot implement this, because its compilation fails first.
''' </summary>
Public Interface IBrokenDao
  Inherits IDao
End Interface

Public Interface IBadLanguageDao
  Inherits IDao
End Interface

''' <summary>An IDao that does not derive from DaoBase.</summary>
Public Class NotADao
  Implements IDao

  ''' <summary>
  ''' The members do nothing, because DaoManager(Of NotADao) fails in its type initializer before
  ''' any of them could matter.
  ''' </summary>
  Public Sub SetContext(context As IDbConnection) Implements IDao.SetContext
  End Sub

  Public Sub SetParameters(parameters As IDictionary(Of String, Object)) Implements IDao.SetParameters
  End Sub

  Public Function CreateContext() As IDbConnection Implements IDao.CreateContext
    Return Nothing
  End Function

  Public Function CreateContext(connectionString As String) As IDbConnection Implements IDao.CreateContext
    Return Nothing
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
  End Sub

End Class
