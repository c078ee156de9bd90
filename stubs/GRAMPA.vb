' Stand-in for the maker's DalvaNo.GRAMPA library, which no registry serves: only the members
' that this project calls.
Imports System.Web

Namespace DalvaNo.GRAMPA.Diagnostics

  Public NotInheritable Class Raise(Of TException As {Exception, New})

    ''' <summary>Throws a new <typeparamref name="TException"/> when the condition is False.</summary>
    Public Shared Sub IfNot(condition As Boolean)
      If Not condition Then Throw New TException()
    End Sub

  End Class

End Namespace

Namespace DalvaNo.GRAMPA

  Public Module GEnvironment

    ''' <summary>
    ''' Maps a path as the current web request does; elsewhere relative to the application's
    ''' base directory. A rooted path stays as it is.
    ''' </summary>
    Public Function MapPath(path As String) As String
      If HttpContext.Current IsNot Nothing Then Return HttpContext.Current.Server.MapPath(path)
      Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path)
    End Function

  End Module

End Namespace
