' Stand-in for SQL Server: an ADO.NET provider that rewrites the T-SQL forms the site sends into
' SQLite's and hands them to Mono.Data.Sqlite. Registered in src/Web.config's DbProviderFactories
' under the invariant name Sustitutos.SqlServer. Mono.Data.Sqlite's classes are sealed, so the
' connection and the command wrap them.

Namespace Sustitutos

    Public Class FactoriaSqlServer
        Inherits DbProviderFactory

        ''' <summary>
        ''' Only CreateConnection is overridden. CreateCommand and CreateParameter fall back to
        ''' DbProviderFactory's, which return Nothing, unlike SqlClientFactory, so commands must
        ''' come from a connection.
        ''' </summary>
        Public Shared ReadOnly Instance As New FactoriaSqlServer

        Public Overrides Function CreateConnection() As DbConnection
            Return New ConexionSqlServer
        End Function

    End Class

    Public Class ConexionSqlServer
        Inherits DbConnection

        Friend ReadOnly Interna As New SqliteConnection

        Public Overrides Property ConnectionString() As String
            Get
                Return Interna.ConnectionString
            End Get
            Set(ByVal value As String)
                Interna.ConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database() As String
            Get
                Return Interna.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource() As String
            Get
                Return Interna.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion() As String
            Get
                Return Interna.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State() As ConnectionState
            Get
                Return Interna.State
            End Get
        End Property

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return Interna.BeginTransaction(isolationLevel)
        End Function

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Interna.ChangeDatabase(databaseName)
        End Sub

        Public Overrides Sub Close()
            Interna.Close()
        End Sub

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New ComandoSqlServer(Me)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Interna.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Function GetSchema(ByVal collectionName As String, ByVal restrictionValues() As String) As DataTable
            Return Interna.GetSchema(collectionName, restrictionValues)
        End Function

        Public Overrides Sub Open()
            Interna.Open()
        End Sub

    End Class

    Public Class ComandoSqlServer
        Inherits DbCommand

        Dim _conexion As ConexionSqlServer
        ReadOnly _interno As New SqliteCommand

        Public Sub New(ByVal conexion As ConexionSqlServer)
            DbConnection = conexion
        End Sub

        ''' <summary>
        ''' SQLite's form of the T-SQL that the site sends: TOP n, CAST(CAST(x AS VARBINARY(n)) AS
        ''' VARCHAR(n)), DATALENGTH, ISNULL and '+' beside a string literal.
        ''' </summary>
        Public Shared Function Traducir(ByVal sql As String) As String
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase)
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            sql = Regex.Replace(sql, "CAST\(\s*CAST\(\s*([^()]+?)\s+AS\s+VARBINARY\(\s*(\d+)\s*\)\s*\)\s+AS\s+VARCHAR\(\s*\d+\s*\)\s*\)", "CAST(SUBSTR($1, 1, $2) AS TEXT)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bDATALENGTH\(([^()]+)\)", "LENGTH(CAST($1 AS BLOB))", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bISNULL\(", "IFNULL(", RegexOptions.IgnoreCase)
            ' Any T-SQL outside the forms above reaches SQLite unchanged. '+' becomes '||' only
            ' where a quote follows or precedes it.
            Return Regex.Replace(sql, "\+(?=\s*')|(?<='\s*)\+", "||")
        End Function

        Public Overrides Property CommandText() As String
            Get
                Return _interno.CommandText
            End Get
            Set(ByVal value As String)
                ' The getter then returns the rewritten SQLite text, unlike SqlCommand, which
                ' returns the text as set.
                _interno.CommandText = Traducir(value)
            End Set
        End Property

        Public Overrides Property CommandTimeout() As Integer
            Get
                Return _interno.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                _interno.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType() As CommandType
            Get
                Return _interno.CommandType
            End Get
            Set(ByVal value As CommandType)
                _interno.CommandType = value
            End Set
        End Property

        Protected Overrides Property DbConnection() As DbConnection
            Get
                Return _conexion
            End Get
            Set(ByVal value As DbConnection)
                _conexion = CType(value, ConexionSqlServer)
                _interno.Connection = _conexion.Interna
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
            Get
                Return _interno.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction() As DbTransaction
            Get
                Return _interno.Transaction
            End Get
            Set(ByVal value As DbTransaction)
                _interno.Transaction = CType(value, SqliteTransaction)
            End Set
        End Property

        Public Overrides Property DesignTimeVisible() As Boolean

        ''' <summary>
        ''' Starts as None here, unlike SqlCommand, whose default is Both.
        ''' </summary>
        Public Overrides Property UpdatedRowSource() As UpdateRowSource

        Public Overrides Sub Cancel()
            _interno.Cancel()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return _interno.CreateParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return _interno.ExecuteReader(behavior)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return _interno.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return _interno.ExecuteScalar()
        End Function

        Public Overrides Sub Prepare()
            _interno.Prepare()
        End Sub

    End Class

End Namespace
