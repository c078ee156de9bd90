Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    '''   A strongly-typed resource class, for looking up the error messages of ErrorMessages.resx.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class ErrorMessages

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("DalvaNo.Armando.ErrorMessages", GetType(ErrorMessages).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to This class cannot be instantiated.
        ''' </summary>
        Friend Shared ReadOnly Property NotInstanciableClass() As String
            Get
                Return ResourceManager.GetString("NotInstanciableClass")
            End Get
        End Property
    End Class
End Namespace
