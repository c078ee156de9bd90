Imports System.IO
Imports Xunit

Public Class DaoManagerTests

  ''' <summary>
  ''' Both folders are resolved against the base directory, as DaoManager resolves them, so scripts
  ''' written here are the ones it compiles.
  ''' </summary>
  Private Shared ReadOnly ScriptsPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Global.DalvaNo.Armando.My.MySettings.Default.ScriptsPath)
  Private Shared ReadOnly CompiledPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Global.DalvaNo.Armando.My.MySettings.Default.CompiledScriptsPath)

  ''' <summary>
  ''' xUnit builds a new instance for each test, so every test starts with this connection string
  ''' registered. The test at 344 shows that AddParameter replaces an existing value.
  ''' </summary>
  Public Sub New()
    DaoManager.AddParameter("ConnectionString", Sqlite.ConnectionString)
  End Sub

  Private Shared Function WriteScript(fileName As String, code As String) As String
    Directory.CreateDirectory(ScriptsPath)
    Dim file As String = Path.Combine(ScriptsPath, fileName)
    ' Each call overwrites the file, which changes its last-write time and with it the compiled
    ' name.
    IO.File.WriteAllText(file, code)
    Return file
  End Function

  Private Shared Function CompiledName(script As String) As String
    ' The name is the script's base name, "@", and its UTC last-write time down to milliseconds.
    ' For example, "VersionDao.cs" becomes "VersionDao@<time>.dll", so a new write time means a
    ' new DLL.
    Return Path.Combine(CompiledPath, String.Format("{0}@{1:yyyy-MM-dd-HH-mm-ss-fff}.dll", Path.GetFileNameWithoutExtension(script), File.GetLastWriteTimeUtc(script)))
  End Function

  Private Shared Sub WithLanguage(language As String, action As Action)
    ' Finally puts back "C#" even when the action throws, so the tests that follow, which run one
    ' at a time, see the default language.
    Global.DalvaNo.Armando.My.MySettings.Default("ScriptsLanguage") = language
    Try
      action()
    Finally
      Global.DalvaNo.Armando.My.MySettings.Default("ScriptsLanguage") = "C#"
    End Try
  End Sub

  Private Shared Function VersionScript(version As String) As String
    Return "public class VersionDao : DalvaNo.Armando.Tests.SqliteDao, DalvaNo.Armando.Tests.IVersionDao { public string Version() { return """ & version & """; } }"
  End Function

  <Fact>
  Public Sub GlobalParametersAreAddedReadAndRemovedThroughALiveReadOnlyView()
    DaoManager.AddParameter("Region", "North")
    DaoManager.AddParameter("Region", "South")
    Assert.True(DaoManager.HasParameter("Region"))
    Assert.Equal("South", DaoManager.GetParameter(Of String)("Region"))
    Assert.Equal("South", DaoManager.Parameters("Region"))
    ' Parameters is read-only: the underlying ReadOnlyDictionary refuses Add with
    ' NotSupportedException.
    Assert.Throws(Of NotSupportedException)(Sub() DaoManager.Parameters.Add("Other", 1))
    DaoManager.RemoveParameter("Region")
    Assert.False(DaoManager.HasParameter("Region"))
    ' The view is live: a removal through RemoveParameter shows up without fetching Parameters
    ' again.
    Assert.False(DaoManager.Parameters.ContainsKey("Region"))
    ' A missing key gives Nothing rather than an exception.
    Assert.Null(DaoManager.GetParameter(Of String)("Region"))
  End Sub

  <Fact>
  Public Sub ConcreteDaoGetsParametersThenItsOwnContext()
    Dim dao As CustomerDao = DaoManager(Of CustomerDao).CreateInstance()
    ' Each call makes a new DAO, but all of them share the one Parameters dictionary checked
    ' below.
    Assert.NotSame(dao, DaoManager(Of CustomerDao).CreateInstance())
    Assert.Same(DaoManager.Parameters, dao.Parameters)
    Assert.True(dao.HasCustomer("Ada"))
    Assert.False(dao.HasCustomer("Bob"))
  End Sub

  <Fact>
  Public Sub TypeThatIsNotADaoBaseFails()
    ' The failure surfaces as TypeInitializationException, so the DaoBase check runs when
    ' DaoManager(Of NotADao) is initialized. The CLR will not retry that initializer for the same
    ' type argument.
    Dim failure As TypeInitializationException = Assert.Throws(Of TypeInitializationException)(Function() DaoManager(Of NotADao).CreateInstance())
    Assert.IsType(Of InvalidCastException)(failure.InnerException)
  End Sub

  <Fact>
  Public Sub ScriptedDaoIsCompiledOnceLoadedAndAlignedToItsInterface()
    Dim script As String = WriteScript("CustomerDao.cs",
      "public class CustomerDao : DalvaNo.Armando.Tests.SqliteDao, DalvaNo.Armando.Tests.ICustomerDao {" &
      " public bool HasCustomer(string name) { return DalvaNo.Armando.DapperExtensions.Exists(Context, ""SELECT 1 FROM Customers WHERE Name = @name"", new { name }); } }")
    Dim dao As ICustomerDao = DaoManager(Of ICustomerDao).CreateInstance()
    Assert.True(File.Exists(CompiledName(script)))
    Assert.True(dao.HasCustomer("Ada"))
    Assert.False(dao.HasCustomer("Bob"))
    ' The same Type on both calls shows the second call reused the loaded assembly instead of
    ' compiling again.
    Assert.Same(dao.GetType(), DaoManager(Of ICustomerDao).CreateInstance().GetType())
  End Sub

  <Fact>
  Public Sub EditedScriptIsCompiledAgainUnderANewName()
    Dim script As String = WriteScript("VersionDao.cs", VersionScript("first"))
    Assert.Equal("first", DaoManager(Of IVersionDao).CreateInstance().Version())
    Dim firstName As String = CompiledName(script)
    WriteScript("VersionDao.cs", VersionScript("second"))
    ' Without this step, both writes could share one last-write time and so one compiled name. The
    ' first assembly would then be reused and "second" never seen.
    File.SetLastWriteTimeUtc(script, File.GetLastWriteTimeUtc(script).AddSeconds(1))
    Assert.Equal("second", DaoManager(Of IVersionDao).CreateInstance().Version())
    Assert.True(File.Exists(CompiledName(script)))
    ' Older DLLs stay on disk; ClearCompiledScripts is what removes them.
    Assert.True(File.Exists(firstName))
  End Sub

  <Fact>
  Public Sub ScriptInVisualBasicIsCompiledWhenTheLanguageIsVbNet()
    WriteScript("VbCustomerDao.vb",
      "Public Class VbCustomerDao" & vbLf & " Inherits DalvaNo.Armando.Tests.SqliteDao" & vbLf & " Implements DalvaNo.Armando.Tests.IVbCustomerDao" & vbLf &
      " Public Function HasCustomer(name As String) As Boolean Implements DalvaNo.Armando.Tests.ICustomerDao.HasCustomer" & vbLf &
      "  Return DalvaNo.Armando.DapperExtensions.Exists(Context, ""SELECT 1 FROM Customers WHERE Name = @name"", New With {name})" & vbLf &
      " End Function" & vbLf & "End Class")
    WithLanguage("vb.net", Sub() Assert.True(DaoManager(Of IVbCustomerDao).CreateInstance().HasCustomer("Ada")))
  End Sub

  <Fact>
  Public Sub BadScriptsLanguageFails()
    WithLanguage("Cobol", Sub()
                            ' An unknown language is rejected during DaoManager's type
                            ' initialization. IBadLanguageDao is used nowhere else, so no other
                            ' test runs into the failed initializer.
                            Dim failure As TypeInitializationException = Assert.Throws(Of TypeInitializationException)(Function() DaoManager(Of IBadLanguageDao).CreateInstance())
                            Assert.IsType(Of System.Configuration.ConfigurationException)(failure.InnerException)
                          End Sub)
  End Sub

  <Fact>
  Public Sub ScriptTheCompilerRejectsFailsWithItsMessages()
    ' The class body is never closed, so the C# compiler reports errors.
    WriteScript("BrokenDao.cs", "public class BrokenDao : DalvaNo.Armando.Tests.SqliteDao {")
    Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Function() DaoManager(Of IBrokenDao).CreateInstance())
    ' Compiler diagnostics read like "error CS" plus a number, so this checks that their text
    ' reaches the exception message.
    Assert.Contains("error CS", failure.Message)
  End Sub

  <Fact>
  Public Sub ClearCompiledScriptsKeepsTheNewestDllAndPdbOfEachScript()
    Directory.CreateDirectory(CompiledPath)
    ' Grouping is by the part before "@". Three "Cleared" builds compete, while "Kept" has only
    ' one build and so is always the newest.
    Dim names As String() = {"Cleared@2020-01-02-00-00-00-000", "Cleared@2020-01-01-00-00-00-000", "Cleared@2019-12-31-00-00-00-000", "Kept@2019-01-01-00-00-00-000"}
    For Each name As String In names
      ' Empty files are enough, because only the names are compared.
      File.WriteAllText(Path.Combine(CompiledPath, name & ".dll"), "")
      File.WriteAllText(Path.Combine(CompiledPath, name & ".pdb"), "")
    Next
    DaoManager.ClearCompiledScripts()
    Dim left As String() = names.SelectMany(Function(name) {name & ".dll", name & ".pdb"}).Where(Function(file) IO.File.Exists(Path.Combine(CompiledPath, file))).ToArray()
    ' The order follows the names array. What remains is the newest "Cleared" build and the lone
    ' "Kept" build, each with its PDB.
    Assert.Equal({"Cleared@2020-01-02-00-00-00-000.dll", "Cleared@2020-01-02-00-00-00-000.pdb", "Kept@2019-01-01-00-00-00-000.dll", "Kept@2019-01-01-00-00-00-000.pdb"}, left)
  End Sub

End Class
