Namespace _Comunes

    ''' <summary>
    ''' The rows of a query, read at once, with a cursor that stands on the first row when made.
    ''' </summary>
    Public Class cSelect_

        ''' <summary>
        ''' The cursor starts at 0, so a new cSelect_ already stands on the first row; with no rows
        ''' EOF is True at once.
        ''' </summary>
        Dim _posicion As Int32
        Dim _tabla As DataTable

        ''' <summary>
        ''' Reads all rows with one Consultar call, so the query's connection is closed before any
        ''' row is read.
        ''' </summary>
        Public Sub New(ByVal baseDatos As cBaseDatos, ByVal sql As String, ByVal timeout As Int32, ByVal ParamArray valores() As Object)
            _tabla = baseDatos.Consultar(sql, timeout, valores)
        End Sub

        Public ReadOnly Property DataTable() As DataTable
            Get
                Return _tabla
            End Get
        End Property

        ''' <summary>
        ''' Also True after Close, which drops the table.
        ''' </summary>
        Public ReadOnly Property EOF() As Boolean
            Get
                Return _tabla Is Nothing OrElse _posicion >= _tabla.Rows.Count
            End Get
        End Property

        Public Function Campo(ByVal nombre As String) As Object
            Return _tabla.Rows(_posicion)(nombre)
        End Function

        Public Function Campo(ByVal indice As Int32) As Object
            Return _tabla.Rows(_posicion)(indice)
        End Function

        Public Sub Close()
            _tabla = Nothing
        End Sub

        Public Sub MoveFirst()
            _posicion = 0
        End Sub

        ''' <summary>
        ''' MoveNext has no bound check. Stepping past the last row only makes EOF True, and Campo
        ''' then throws because the row index is out of range.
        ''' </summary>
        Public Sub MoveNext()
            _posicion += 1
        End Sub

    End Class

End Namespace
