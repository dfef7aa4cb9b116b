Namespace _Comunes

    ''' <summary>
    ''' The signed-in user's preferences, handed to the page by cUtilMisc.PrepararPagina_. This page
    ''' reads none of them.
    ''' </summary>
    Public Class cPreferenciasDeUsuario
    End Class

End Namespace
