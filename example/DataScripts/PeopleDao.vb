' A data script: DaoManager(Of IPeopleDao) compiles it when the program runs, and again after
' it is edited.
Imports Dapper
Imports DalvaNo.Armando

Public Class PeopleDao
  Inherits Example.SqliteDao
  Implements Example.IPeopleDao

  Public Function Describe(name As String) As String Implements Example.IPeopleDao.Describe
    If Not DapperExtensions.Exists(Context, "SELECT 1 FROM People WHERE Name = @name", New With {name}) Then Return "not in the table"
    Return String.Format("{0} years old", Context.QueryFirst(Of Integer)("SELECT Age FROM People WHERE Name = @name", New With {name}))
  End Function

End Class
