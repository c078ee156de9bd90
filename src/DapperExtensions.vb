Imports Dapper
Imports System.Data

Public Module DapperExtensions

    ''' <summary>
    ''' Executes a query and tells whether it returns at least one row.
    ''' </summary>
    ''' <param name="connection">The connection to query on.</param>
    ''' <param name="query">The SQL to execute for this query.</param>
    ''' <returns>True if one or more rows exist, false otherwise.</returns>
    Public Function Exists(connection As IDbConnection, query As String) As Boolean
        ' Dapper buffers the whole result (the True argument) before Any checks for a first
        ' row, so cost grows with the row count. The first column of each row is read as
        ' Integer.
        Return connection.Query(Of Integer)(query, CObj(Nothing), Nothing, True, Nothing, Nothing).Any
    End Function

    ''' <summary>
    ''' Executes a query and tells whether it returns at least one row.
    ''' </summary>
    ''' <param name="connection">The connection to query on.</param>
    ''' <param name="query">The SQL to execute for this query.</param>
    ''' <param name="parameters">The parameters to pass, if any, to the query.</param>
    ''' <returns>True if one or more rows exist, false otherwise.</returns>
    Public Function Exists(connection As IDbConnection, query As String, parameters As Object) As Boolean
        ' Same check, with parameters passed as Dapper's parameter object. Nothing means no
        ' parameters.
        Return connection.Query(Of Integer)(query, parameters, Nothing, True, Nothing, Nothing).Any
    End Function

End Module
