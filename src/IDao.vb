Imports System.Data

''' <summary>
''' Contract for DAOs. DaoManager calls SetParameters first, then SetContext with the result of
''' CreateContext(). Dispose is the point to release the connection.
''' </summary>
Public Interface IDao
    Inherits IDisposable

    ''' <summary>
    ''' Connection to the data source that the data script needs to use.
    ''' </summary>
    ''' <param name="context">Target connection object.</param>
    Sub SetContext(ByVal context As IDbConnection)

    ''' <summary>
    ''' Allow to specify all the parameters that the script needs to get data.
    ''' </summary>
    ''' <param name="parameters">Parameters specified as arguments to the DAO instance factory.</param>
    Sub SetParameters(ByVal parameters As IDictionary(Of String, Object))

    ''' <summary>
    ''' Before every data script, this method gets called and must return the right DB connection.
    ''' </summary>
    ''' <returns>Database connection.</returns>
    Function CreateContext() As IDbConnection

    ''' <summary>
    ''' Before every data script, this method gets called and must return the right DB connection.
    ''' </summary>
    ''' <returns>Database connection.</returns>
    Function CreateContext(ByVal connectionString As String) As IDbConnection

End Interface
