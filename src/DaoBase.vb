Imports System.Data

''' <summary>
''' Base for concrete DAOs. It keeps the injected connection and parameters, and leaves creating
''' the connection to subclasses.
''' </summary>
<Serializable()> _
Public MustInherit Class DaoBase
    Implements IDao

    ''' <summary>Context connection used to access to stored data (db, xml files...).</summary>
    Private _context As IDbConnection

    ''' <summary>Flag which tells me if this instance has been already disposed.</summary>
    Private _disposed As Boolean = False

    ''' <summary>Parameters injected from outside at script instance creation time.</summary>
    Private _parameters As IDictionary(Of String, Object)

    Protected Sub New()
    End Sub

    ''' <see cref="IDao.SetContext"/>
    Public ReadOnly Property Context() As IDbConnection
        Get
            Return _context
        End Get
    End Property

    ''' <see cref="IDao.SetParameters"/>
    Public ReadOnly Property Parameters() As IDictionary(Of String, Object)
        Get
            Return _parameters
        End Get
    End Property

    ''' <see cref="IDao.SetContext"/>
    Public Sub SetContext(ByVal ctx As IDbConnection) Implements IDao.SetContext
        ' Replaces the stored reference without disposing the previous connection. Only the
        ' last connection set is disposed by Dispose.
        _context = ctx
    End Sub

    ''' <see cref="IDao.SetParameters"/>
    Public Sub SetParameters(ByVal params As IDictionary(Of String, Object)) Implements IDao.SetParameters
        ' Stores the given dictionary reference as is. DaoManager passes its global parameters
        ' wrapper here.
        _parameters = params
    End Sub

    ''' <see cref="IDao.CreateContext()"/>
    Public MustOverride Function CreateContext() As IDbConnection Implements IDao.CreateContext

    ''' <see cref="IDao.CreateContext(String)"/>
    Public MustOverride Function CreateContext(connectionString As String) As IDbConnection Implements IDao.CreateContext

    ''' <see cref="IDisposable.Dispose"/>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Repeated calls return here, so the connection is disposed once.
        If _disposed Then Return
        If Not _context Is Nothing Then
            _context.Dispose()
        End If
        GC.SuppressFinalize(Me)
        ' Set last: if disposing the connection throws, the instance stays not disposed and a
        ' later call tries again.
        _disposed = True
    End Sub

End Class
