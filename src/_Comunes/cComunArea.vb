Namespace _Comunes

    ''' <summary>
    ''' What a page needs of the signed-in user's session: the database, whether the user is a
    ''' superadministrator, and the application's settings.
    ''' </summary>
    Public Class cComunArea

        Dim _baseDatos As cBaseDatos
        Dim _superadministrador As Boolean

        Public Sub New(ByVal baseDatos As cBaseDatos, ByVal superadministrador As Boolean)
            _baseDatos = baseDatos
            _superadministrador = superadministrador
        End Sub

        Public ReadOnly Property BaseDatos() As cBaseDatos
            Get
                Return _baseDatos
            End Get
        End Property

        Public ReadOnly Property SUPERADMINISTRADOR() As Boolean
            Get
                Return _superadministrador
            End Get
        End Property

        ''' <summary>
        ''' The value of the setting clave in Web.config's appSettings, or Nothing if it is not set.
        ''' </summary>
        Public Function GetOpcionValue(ByVal clave As String) As String
            Return ConfigurationManager.AppSettings(clave)
        End Function

    End Class

End Namespace
