Namespace _Comunes

    ''' <summary>
    ''' The application's database. The ADO.NET provider comes from the connection string's
    ''' providerName through DbProviderFactories, so no provider is named here. Each call opens and
    ''' closes its own connection.
    ''' </summary>
    Public Class cBaseDatos

        Dim _cadenaConexion As String
        Dim _factoria As DbProviderFactory

        Public Sub New(ByVal conexion As ConnectionStringSettings)
            _factoria = DbProviderFactories.GetFactory(conexion.ProviderName)
            _cadenaConexion = conexion.ConnectionString
        End Sub

        Private Function _abrir() As DbConnection
            Dim conexion As DbConnection = _factoria.CreateConnection()
            conexion.ConnectionString = _cadenaConexion
            conexion.Open()
            Return conexion
        End Function

        ''' <summary>
        ''' valores become the parameters @p0, @p1... of sql. A negative timeout keeps the
        ''' provider's default.
        ''' </summary>
        Private Function _crearComando(ByVal conexion As DbConnection, ByVal sql As String, ByVal timeout As Int32, ByVal valores() As Object) As DbCommand
            Dim comando As DbCommand = conexion.CreateCommand()
            comando.CommandText = sql
            If timeout >= 0 Then comando.CommandTimeout = timeout
            For i As Int32 = 0 To valores.Length - 1
                Dim parametro As DbParameter = comando.CreateParameter()
                parametro.ParameterName = "@p" & i
                parametro.Value = valores(i)
                comando.Parameters.Add(parametro)
            Next
            Return comando
        End Function

        ''' <summary>
        ''' Whether a row of the schema collection coleccion, restricted to tabla, has nombre in its
        ''' column columnaNombre, ignoring case.
        ''' </summary>
        Private Function _existeEnEsquema(ByVal coleccion As String, ByVal columnaNombre As String, ByVal nombre As String, ByVal tabla As String) As Boolean
            Using conexion As DbConnection = _abrir()
                For Each fila As DataRow In conexion.GetSchema(coleccion, New String() {Nothing, Nothing, tabla, Nothing}).Rows
                    If String.Equals(fila(columnaNombre).ToString, nombre, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End Using
            Return False
        End Function

        Public Function Consultar(ByVal sql As String, ByVal timeout As Int32, ByVal ParamArray valores() As Object) As DataTable
            Using conexion As DbConnection = _abrir(), comando As DbCommand = _crearComando(conexion, sql, timeout, valores), lector As DbDataReader = comando.ExecuteReader()
                Dim tabla As New DataTable
                tabla.Load(lector)
                Return tabla
            End Using
        End Function

        Public Function Ejecutar(ByVal sql As String, ByVal timeout As Int32, ByVal ParamArray valores() As Object) As Int32
            Using conexion As DbConnection = _abrir(), comando As DbCommand = _crearComando(conexion, sql, timeout, valores)
                Return comando.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExisteColumna(ByVal columna As String, ByVal tabla As String) As Boolean
            Return _existeEnEsquema("Columns", "COLUMN_NAME", columna, tabla)
        End Function

        Public Function ExisteTabla(ByVal tabla As String) As Boolean
            Return _existeEnEsquema("Tables", "TABLE_NAME", tabla, tabla)
        End Function

        ''' <summary>
        ''' Reads the column campo of the first row of tabla that clausulaWhere selects. Returns True
        ''' with its bytes in binario, or False with binario empty when there is no such row or
        ''' the column holds no bytes.
        ''' </summary>
        Public Function LeerArchivo(ByVal tabla As String, ByVal campo As String, ByVal clausulaWhere As String, ByRef binario As Byte(), ByVal timeout As Int32) As Boolean
            Dim filas As DataRowCollection = Consultar("SELECT " & campo & " FROM " & tabla & " " & clausulaWhere, timeout).Rows
            binario = New Byte() {}
            If filas.Count > 0 AndAlso TypeOf filas(0)(0) Is Byte() Then binario = CType(filas(0)(0), Byte())
            Return binario.Length > 0
        End Function

    End Class

End Namespace
