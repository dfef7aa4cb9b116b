Namespace _Comunes

    Public Class cUtilCadena

        ''' <summary>
        ''' True for Nothing, DBNull and the empty string, so a column read with ToString counts as
        ''' null when it held none.
        ''' </summary>
        Public Shared Function IsNull(ByVal valor As Object) As Boolean
            Return valor Is Nothing OrElse IsDBNull(valor) OrElse valor.ToString.Length = 0
        End Function

    End Class

End Namespace
