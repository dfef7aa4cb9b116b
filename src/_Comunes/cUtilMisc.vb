Namespace _Comunes

    Public Class cUtilMisc

        ''' <summary>
        ''' Prepares a page for the signed-in user, whom the web server passes as REMOTE_USER. With
        ''' no user the request ends with 401. The user is a superadministrator when the
        ''' USUARIO row of that LOGIN has SUPERADMINISTRADOR set; an unknown user is not. The other
        ''' options that pages pass are not used here.
        ''' </summary>
        Public Shared Function PrepararPagina_(ByVal pagina As Page, ByRef preferencias As cPreferenciasDeUsuario, ByVal ParamArray opciones() As Object) As cComunArea
            Dim usuario As String = pagina.Request.ServerVariables("REMOTE_USER")
            If String.IsNullOrEmpty(usuario) Then
                pagina.Response.StatusCode = 401
                pagina.Response.End()
            End If
            Dim baseDatos As New cBaseDatos(ConfigurationManager.ConnectionStrings("BaseDatos"))
            Dim usuarios As DataTable = baseDatos.Consultar("SELECT SUPERADMINISTRADOR FROM USUARIO WHERE LOGIN = @p0", -1, usuario)
            preferencias = New cPreferenciasDeUsuario
            Return New cComunArea(baseDatos, usuarios.Rows.Count > 0 AndAlso CBool(usuarios.Rows(0)(0)))
        End Function

    End Class

End Namespace
