Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports Dapper
Imports DalvaNo.Armando

''' <summary>What the data script's DAO offers.</summary>
Public Interface IPeopleDao
  Inherits IDao
  ''' <summary>
  ''' The data script's PeopleDao implements this. Main reaches it only through the IPeopleDao that
  ''' DaoManager(Of IPeopleDao) creates, so the example never names the script's class.
  ''' </summary>
  Function Describe(name As String) As String
End Interface

''' <summary>Base of both DAOs: the context comes from the global parameter "ConnectionString".</summary>
Public MustInherit Class SqliteDao
  Inherits DaoBase

  ''' <summary>
  ''' Parameters is the DaoManager's shared dictionary. Main must therefore call
  ''' AddParameter("ConnectionString", ...) before DaoManager creates any DAO derived from this
  ''' class.
  ''' </summary>
  Public Overrides Function CreateContext() As IDbConnection
    Return CreateContext(CStr(Parameters("ConnectionString")))
  End Function

  Public Overrides Function CreateContext(connectionString As String) As IDbConnection
    ' The connection is returned unopened. That works with the Dapper calls here, which open a
    ' closed connection themselves and close it again afterwards.
    Dim connection As IDbConnection = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
    connection.ConnectionString = connectionString
    Return connection
  End Function

End Class

''' <summary>A DAO from a concrete class.</summary>
Public Class CityDao
  Inherits SqliteDao

  Public Function CityOf(name As String) As String
    ' The existence check comes first because QueryFirst throws on an empty result. For "Grace",
    ' who was never inserted, this returns "no city".
    If Not DapperExtensions.Exists(Context, "SELECT 1 FROM People WHERE Name = @name", New With {name}) Then Return "no city"
    Return Context.QueryFirst(Of String)("SELECT City FROM People WHERE Name = @name", New With {name})
  End Function

End Class

Module Program

  Sub Main(args As String())
    Dim section As Configuration = Configuration.Instance
    Console.WriteLine("ArmandoConfiguration: ScriptsPath={0}, CompiledScriptsPath={1}, ScriptsFileExtension={2}, EnableScriptsDebug={3}",
                      section.ScriptsPath, section.CompiledScriptsPath, section.ScriptsFileExtension, section.EnableScriptsDebug)

    ' Deleting the file first gives each run an empty database, so the CREATE TABLE below cannot
    ' fail on a table left from an earlier run. File.Delete does nothing if the file is missing.
    Dim database As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "people.db")
    File.Delete(database)
    ' This must come before the CreateInstance calls below, because SqliteDao.CreateContext()
    ' reads this parameter.
    DaoManager.AddParameter("ConnectionString", "Data Source=" & database)
    ' CityDao is built with New here only to borrow its CreateContext(String) overload, which
    ' needs no parameters from DaoManager.
    Using connection As IDbConnection = New CityDao().CreateContext(DaoManager.GetParameter(Of String)("ConnectionString"))
      connection.Execute("CREATE TABLE People (Name TEXT, City TEXT, Age INTEGER)")
      ' Dapper runs the INSERT once for each element of the array, so two rows go in.
      connection.Execute("INSERT INTO People (Name, City, Age) VALUES (@Name, @City, @Age)",
                         {New With {.Name = "Ada", .City = "London", .Age = 36}, New With {.Name = "Linus", .City = "Helsinki", .Age = 21}})
    End Using

    ' "Grace" is left out of the table on purpose, so the default run also shows the not-found
    ' answers.
    Dim names As String() = If(args.Length > 0, args, {"Ada", "Linus", "Grace"})
    Using cities As CityDao = DaoManager(Of CityDao).CreateInstance(),
          people As IPeopleDao = DaoManager(Of IPeopleDao).CreateInstance()
      For Each name As String In names
        ' For "Ada" this prints "Ada: London; 36 years old"; for "Grace" it prints "Grace: no
        ' city; not in the table".
        Console.WriteLine("{0}: {1}; {2}", name, cities.CityOf(name), people.Describe(name))
      Next
    End Using
  End Sub

End Module
