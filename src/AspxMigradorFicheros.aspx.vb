' Lists the files stored in database tables and moves chosen batches of them from a source store
' (origen) to a target store (destino), both picked from two drop-down lists. Each load builds one
' SQL UNION query over ARCHIVO and every catalog table whose columns exist. It reads the first
' bytes of each stored value and sorts the rows into FicherosOrigen and FicherosDestino by whether
' those bytes pass an EsIdValido check. A migration reads the chosen FicherosOrigen rows, takes
' each file's content from its database column or from a folder set under
' CONFIG_FILE_STORAGE_RUTA, passes it to a handle's SubirFichero, and logs the result per
' position. Each event handler reloads the tables through IntentarCargarFicheros before it shows
' or migrates anything, and each handler stops early unless the user is SUPERADMINISTRADOR.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

Partial Public Class AspxMigradorFicheros
    Inherits System.Web.UI.Page

    #Region " Tipos "

    ''' <summary>
    ''' Byte-backed enum; Indeterminado takes the next value after Destino, which is 2.
    ''' </summary>
    Public Enum TipoRepositorio As Byte
        Origen = 0
        Destino = 1
        Indeterminado
    End Enum

    ''' <summary>
    ''' Chooses the styling in MostrarMensajeEnLog. Indeterminado (value 2) falls into that method's
    ''' Case Else, so it is written for every log level except "ninguno".
    ''' </summary>
    Public Enum LogTipoEntrada As Byte
        [Error] = 0
        Exito = 1
        Indeterminado
    End Enum

    #End Region

    #Region " Miembros "

    ''' <summary>
    ''' Shared scratch text. The handlers store the result of IntentarCargarFicheros here, where
    ''' Nothing means success. MigrarDesdeDir2 also receives the ByRef output of
    ''' _intentarObtenerBinarioEnBd here, so its content depends on whichever call wrote it last.
    ''' </summary>
    Dim _cadena As String
    ''' <summary>
    ''' Set in Page_Load by cUtilMisc.PrepararPagina_. Every loader, migrator and handler uses it
    ''' for BaseDatos, GetOpcionValue or the SUPERADMINISTRADOR check, so it must be assigned before
    ''' any of them runs. Page_Load runs before control events in the page life cycle.
    ''' </summary>
    Dim _com As cComunArea = Nothing
    ''' <summary>
    ''' Both tables stay Nothing until a loader finds at least one row. The _mostrar methods and
    ''' btnMigrar_Click treat Nothing as the no-listing case.
    ''' </summary>
    Dim _ficherosDestino, _ficherosOrigen As DataTable
    ''' <summary>
    ''' Matches an absolute folder path that starts with a drive letter such as C: or with a UNC
    ''' share of the form \\server\share, followed by a backslash and segments without characters
    ''' Windows forbids in names. The match ignores case. MigrarDesdeDir1 tests it against a path
    ''' that always ends in a backslash.
    ''' </summary>
    Dim _reRutaAbsolutaWindowsUnc As New Regex("^(?:\b[a-z]:|\\\\[a-z0-9 %._-]+\\?[a-z0-9 $%._-]+)\\(?:[^\\/:*?""<>|\r\n]+\\)*[^\\/:*?""<>|\r\n]*$", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Matches a relative folder path: an optional leading backslash, then segments with none of \
    ''' / : * ? " &lt; &gt; |. Because the colon is excluded, "C:\x\" fails. "\\server\x\" also
    ''' fails, because the first segment cannot start with a second backslash.
    ''' </summary>
    Dim _reRutaRelativa As New Regex("^(?:\\?[^\\/:*?""<>|\r\n]+\\?)(?:[^\\/:*?""<>|\r\n]+\\)*[^\\/:*?""<>|\r\n]*$", RegexOptions.Compiled)
    ''' <summary>
    ''' Passed to cUtilMisc.PrepararPagina_ in Page_Load; no other code here reads it.
    ''' </summary>
    Dim _PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    #End Region

    #Region " Propiedades "

    ''' <summary>
    ''' Selects the WHERE clause of every branch in _generarConsultaFicheros. When checked, only
    ''' rows whose data column is not NULL are kept. When unchecked, rows with a non-empty name are
    ''' kept, even those with NULL data.
    ''' </summary>
    Public ReadOnly Property DescartarFicherosNulos() As Boolean
        Get
            Return chkDescartarFicherosNulos.Checked
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes ddlDestino directly. Its values are the keys of ListaDestinos, and the
    ''' Select Case blocks in the loaders and migrators compare against these exact strings.
    ''' </summary>
    Public Property DestinoActual() As String
        Get
            Return ddlDestino.SelectedValue
        End Get
        Set( ByVal value As String)
            ' Writing this is how ddlOrigen_SelectedIndexChanged forces the destination back to a
            ' supported pair.
            ddlDestino.SelectedValue = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only by the _cargarFicheros methods. It keeps no value across requests because each
    ''' request builds a new page object.
    ''' </summary>
    Public ReadOnly Property FicherosDestino() As DataTable
        Get
            Return _ficherosDestino
        End Get
    End Property

    ''' <summary>
    ''' Row i of this table, counted from 0, is position i + 1 in the Migrar methods. That position
    ''' is the value its Posición column shows.
    ''' </summary>
    Public ReadOnly Property FicherosOrigen() As DataTable
        Get
            Return _ficherosOrigen
        End Get
    End Property

    ''' <summary>
    ''' Builds a new dictionary on each read. Keys are the values of ddlDestino and values are the
    ''' labels shown in titles and messages. An unknown key read through the indexer in
    ''' _mostrarFicherosDestino would throw KeyNotFoundException.
    ''' </summary>
    Public ReadOnly Property ListaDestinos() As Generic.Dictionary(Of String, String)
        Get
            Dim listaRepositorios As New Generic.Dictionary(Of String, String)(2)
            listaRepositorios.Add("livelink", "Livelink")
            listaRepositorios.Add("dir2", "Directorio V2")
            Return listaRepositorios
        End Get
    End Property

    ''' <summary>
    ''' Holds three entries although created with capacity 2; the dictionary grows to fit. The keys
    ''' bd, dir1 and dir2 are the origins that IntentarCargarFicheros and btnMigrar_Click branch on.
    ''' </summary>
    Public ReadOnly Property ListaOrigenes() As Generic.Dictionary(Of String, String)
        Get
            Dim listaRepositorios As New Generic.Dictionary(Of String, String)(2)
            listaRepositorios.Add("bd", "Base de datos")
            listaRepositorios.Add("dir1", "Directorio V1")
            listaRepositorios.Add("dir2", "Directorio V2")
            Return listaRepositorios
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes ddlOrigen directly. ddlDestino_SelectedIndexChanged sets it to "bd" when a
    ''' directory-to-directory pair is chosen.
    ''' </summary>
    Public Property OrigenActual() As String
        Get
            Return ddlOrigen.SelectedValue
        End Get
        Set( ByVal value As String)
             ddlOrigen.SelectedValue = value
        End Set
    End Property

    #End Region

    #Region " Funciones privadas "

    ''' <summary>
    ''' Splits the listing into two tables. Rows with no data go to FicherosOrigen. Rows whose
    ''' leading bytes are a valid cDatoProcesoArchivo_FileHandle_DORNETECLivelink id go to
    ''' FicherosDestino. Any other row is dropped from both. Returns Nothing on success.
    ''' </summary>
    Private Function _cargarFicherosEnDir1YLivelink(Optional ByVal timeout As Int32 = -1) As String
        ' The generated query cuts each stored value to its first 825 bytes, read as text in the
        ' BYTES column. That text is what the EsIdValido checks below receive.
        Dim select_ficheros As New cSelect_(_com.BaseDatos, _generarConsultaFicheros(825), timeout)
        select_ficheros.MoveFirst()
        ' When the query returns no rows, both fields keep their earlier value, which is Nothing
        ' on a new request. The method still returns Nothing, so callers treat the call as a
        ' success.
        If select_ficheros.DataTable.Rows.Count > 0 Then
            Dim bytesValue As String
            ' As New applies to each name in the declaration, so both tables are new, empty
            ' instances.
            Dim dt_ficheros_sin_accesoDornetec_con_accesoLl, dt_ficheros_con_accesoDornetec_con_accesoLl As New DataTable
            Dim indice_con As Integer
            Dim indice_sin As Integer
            ' Both tables get the same seven columns. The grids bind to them, and the Migrar
            ' methods read Tabla, Campo, CampoId, Id and Nombre by these names.
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Posición")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Nombre")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Tamaño(B)")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Tabla")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Campo")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("CampoId")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Id")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Posición")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Nombre")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Tamaño(B)")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Tabla")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Campo")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("CampoId")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Id")
            Do While Not select_ficheros.EOF
                bytesValue = select_ficheros.Campo("Bytes").ToString
                If String.IsNullOrEmpty(bytesValue) Then
                    ' Each counter advances only for rows added to its own table, so each table's
                    ' Posición runs 1, 2, 3 and so on, independent of query order.
                    indice_sin += 1
                    dt_ficheros_sin_accesoDornetec_con_accesoLl.Rows.Add _
                    ( _
                        indice_sin, _
                        select_ficheros.Campo("Nombre").ToString, _
                        select_ficheros.Campo("Tamano").ToString, _
                        select_ficheros.Campo("Tabla").ToString, _
                        select_ficheros.Campo("Campo").ToString, _
                        select_ficheros.Campo("CampoId").ToString, _
                        select_ficheros.Campo("Id").ToString _
                    )
                Else
                    ' A non-empty value that fails this check is added to neither table, so it
                    ' cannot be selected for migration.
                    If cDatoProcesoArchivo_FileHandle_DORNETECLivelink.EsIdValido(bytesValue) Then
                        indice_con += 1
                        dt_ficheros_con_accesoDornetec_con_accesoLl.Rows.Add _
                        ( _
                            indice_con, _
                            select_ficheros.Campo("Nombre").ToString, _
                            select_ficheros.Campo("Tamano").ToString, _
                            select_ficheros.Campo("Tabla").ToString, _
                            select_ficheros.Campo("Campo").ToString, _
                            select_ficheros.Campo("CampoId").ToString, _
                            select_ficheros.Campo("Id").ToString _
                        )
                    End If
                End If
                select_ficheros.MoveNext()
            Loop
            ' The fields are replaced only after the whole loop finishes. An exception in the loop
            ' reaches IntentarCargarFicheros, which returns its message.
            _ficherosOrigen = dt_ficheros_sin_accesoDornetec_con_accesoLl
            _ficherosDestino = dt_ficheros_con_accesoDornetec_con_accesoLl
        End If
        ' Runs on both the empty and the filled path before the success result is returned.
        select_ficheros.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Used for origin bd and destination dir2. The cut is 787 bytes, and only
    ''' cDatoProcesoArchivo_FileHandle_V2_.EsIdValido decides the split, so every row lands in
    ''' exactly one of the two tables, empty values included. Rows that pass go to FicherosDestino
    ''' and all others to FicherosOrigen.
    ''' </summary>
    Private Function _cargarFicherosEnDir2(Optional ByVal timeout As Int32 = -1) As String
        Dim select_ficheros As New cSelect_(_com.BaseDatos, _generarConsultaFicheros(787), timeout)
        select_ficheros.MoveFirst()
        If select_ficheros.DataTable.Rows.Count > 0 Then
            Dim bytesValue As String
            Dim dt_ficheros_sin_accesoDornetec_con_accesoDir2, dt_ficheros_con_accesoDornetec_con_accesoDir2 As New DataTable
            Dim indice_con As Integer
            Dim indice_sin As Integer
            dt_ficheros_con_accesoDornetec_con_accesoDir2.Columns.Add("Posición")
            dt_ficheros_con_accesoDornetec_con_accesoDir2.Columns.Add("Nombre")
            dt_ficheros_con_accesoDornetec_con_accesoDir2.Columns.Add("Tamaño(B)")
            dt_ficheros_con_accesoDornetec_con_accesoDir2.Columns.Add("Tabla")
            dt_ficheros_con_accesoDornetec_con_accesoDir2.Columns.Add("Campo")
            dt_ficheros_con_accesoDornetec_con_accesoDir2.Columns.Add("CampoId")
            dt_ficheros_con_accesoDornetec_con_accesoDir2.Columns.Add("Id")
            dt_ficheros_sin_accesoDornetec_con_accesoDir2.Columns.Add("Posición")
            dt_ficheros_sin_accesoDornetec_con_accesoDir2.Columns.Add("Nombre")
            dt_ficheros_sin_accesoDornetec_con_accesoDir2.Columns.Add("Tamaño(B)")
            dt_ficheros_sin_accesoDornetec_con_accesoDir2.Columns.Add("Tabla")
            dt_ficheros_sin_accesoDornetec_con_accesoDir2.Columns.Add("Campo")
            dt_ficheros_sin_accesoDornetec_con_accesoDir2.Columns.Add("CampoId")
            dt_ficheros_sin_accesoDornetec_con_accesoDir2.Columns.Add("Id")
            Do While Not select_ficheros.EOF
                bytesValue = select_ficheros.Campo("Bytes").ToString
                ' Example: a value that passes goes to FicherosDestino with the next indice_con;
                ' any other value, including an empty one, takes the next indice_sin in
                ' FicherosOrigen.
                If cDatoProcesoArchivo_FileHandle_V2_.EsIdValido(bytesValue) Then
                    indice_con += 1
                    dt_ficheros_con_accesoDornetec_con_accesoDir2.Rows.Add _
                    ( _
                        indice_con, _
                        select_ficheros.Campo("Nombre").ToString, _
                        select_ficheros.Campo("Tamano").ToString, _
                        select_ficheros.Campo("Tabla").ToString, _
                        select_ficheros.Campo("Campo").ToString, _
                        select_ficheros.Campo("CampoId").ToString, _
                        select_ficheros.Campo("Id").ToString _
                    )
                Else
                    indice_sin += 1
                    dt_ficheros_sin_accesoDornetec_con_accesoDir2.Rows.Add _
                    ( _
                        indice_sin, _
                        select_ficheros.Campo("Nombre").ToString, _
                        select_ficheros.Campo("Tamano").ToString, _
                        select_ficheros.Campo("Tabla").ToString, _
                        select_ficheros.Campo("Campo").ToString, _
                        select_ficheros.Campo("CampoId").ToString, _
                        select_ficheros.Campo("Id").ToString _
                    )
                End If
                select_ficheros.MoveNext()
            Loop
            ' As in the other loaders, the fields change only when the query returned at least one
            ' row.
            _ficherosOrigen = dt_ficheros_sin_accesoDornetec_con_accesoDir2
            _ficherosDestino = dt_ficheros_con_accesoDornetec_con_accesoDir2
        End If
        select_ficheros.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' The cDatoProcesoArchivo_FileHandle_DORNETECLivelink id is checked first, so a value valid
    ''' for both kinds goes to FicherosDestino. Rows valid as cDatoProcesoArchivo_FileHandle_V2_ ids
    ''' go to FicherosOrigen, and all others are dropped.
    ''' </summary>
    Private Function _cargarFicherosEnDir2YLivelink(Optional ByVal timeout As Int32 = -1) As String
        ' Used for origin dir2 and destination livelink. Both checks run on the same 825-byte
        ' text.
        Dim select_ficheros As New cSelect_(_com.BaseDatos, _generarConsultaFicheros(825), timeout)
        select_ficheros.MoveFirst()
        If select_ficheros.DataTable.Rows.Count > 0 Then
            Dim bytesValue As String
            Dim dt_ficheros_con_accesoDornetec_con_accesoLl, dt_ficheros_sin_accesoDornetec_con_accesoLl As New DataTable
            Dim indice_con, indice_sin As Integer
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Posición")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Nombre")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Tamaño(B)")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Tabla")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Campo")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("CampoId")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Id")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Posición")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Nombre")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Tamaño(B)")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Tabla")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Campo")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("CampoId")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Id")
            Do While Not select_ficheros.EOF
                bytesValue = select_ficheros.Campo("Bytes").ToString
                If cDatoProcesoArchivo_FileHandle_DORNETECLivelink.EsIdValido(bytesValue) Then
                    indice_con += 1
                    dt_ficheros_con_accesoDornetec_con_accesoLl.Rows.Add _
                    ( _
                        indice_con, _
                        select_ficheros.Campo("Nombre").ToString, _
                        select_ficheros.Campo("Tamano").ToString, _
                        select_ficheros.Campo("Tabla").ToString, _
                        select_ficheros.Campo("Campo").ToString, _
                        select_ficheros.Campo("CampoId").ToString, _
                        select_ficheros.Campo("Id").ToString _
                    )
                Else
                    ' Rows valid for neither handle kind, including empty ones, end up in neither
                    ' table.
                    If cDatoProcesoArchivo_FileHandle_V2_.EsIdValido(bytesValue) Then
                        indice_sin += 1
                        dt_ficheros_sin_accesoDornetec_con_accesoLl.Rows.Add _
                        ( _
                            indice_sin, _
                            select_ficheros.Campo("Nombre").ToString, _
                            select_ficheros.Campo("Tamano").ToString, _
                            select_ficheros.Campo("Tabla").ToString, _
                            select_ficheros.Campo("Campo").ToString, _
                            select_ficheros.Campo("CampoId").ToString, _
                            select_ficheros.Campo("Id").ToString _
                        )
                    End If
                End If
                select_ficheros.MoveNext()
            Loop
            _ficherosOrigen = dt_ficheros_sin_accesoDornetec_con_accesoLl
            _ficherosDestino = dt_ficheros_con_accesoDornetec_con_accesoLl
        End If
        select_ficheros.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Rows with a valid cDatoProcesoArchivo_FileHandle_DORNETECLivelink id go to FicherosDestino.
    ''' Everything else, including rows with no data, goes to FicherosOrigen.
    ''' </summary>
    Private Function _cargarFicherosEnLivelink(Optional ByVal timeout As Int32 = -1) As String
        ' Used for origin bd and destination livelink; the 825-byte text is checked only against
        ' the Livelink handle.
        Dim select_ficheros As New cSelect_(_com.BaseDatos, _generarConsultaFicheros(825), timeout)
        select_ficheros.MoveFirst()
        If select_ficheros.DataTable.Rows.Count > 0 Then
            Dim bytesValue As String
            Dim dt_ficheros_sin_accesoDornetec_con_accesoLl, dt_ficheros_con_accesoDornetec_con_accesoLl As New DataTable
            Dim indice_con, indice_sin As Integer
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Posición")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Nombre")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Tamaño(B)")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Tabla")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Campo")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("CampoId")
            dt_ficheros_con_accesoDornetec_con_accesoLl.Columns.Add("Id")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Posición")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Nombre")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Tamaño(B)")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Tabla")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Campo")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("CampoId")
            dt_ficheros_sin_accesoDornetec_con_accesoLl.Columns.Add("Id")
            Do While Not select_ficheros.EOF
                bytesValue = select_ficheros.Campo("Bytes").ToString
                If cDatoProcesoArchivo_FileHandle_DORNETECLivelink.EsIdValido(bytesValue) Then
                    indice_con += 1
                    dt_ficheros_con_accesoDornetec_con_accesoLl.Rows.Add _
                    ( _
                        indice_con, _
                        select_ficheros.Campo("Nombre").ToString, _
                        select_ficheros.Campo("Tamano").ToString, _
                        select_ficheros.Campo("Tabla").ToString, _
                        select_ficheros.Campo("Campo").ToString, _
                        select_ficheros.Campo("CampoId").ToString, _
                        select_ficheros.Campo("Id").ToString _
                    )
                Else
                    indice_sin += 1
                    dt_ficheros_sin_accesoDornetec_con_accesoLl.Rows.Add _
                    ( _
                        indice_sin, _
                        select_ficheros.Campo("Nombre").ToString, _
                        select_ficheros.Campo("Tamano").ToString, _
                        select_ficheros.Campo("Tabla").ToString, _
                        select_ficheros.Campo("Campo").ToString, _
                        select_ficheros.Campo("CampoId").ToString, _
                        select_ficheros.Campo("Id").ToString _
                    )
                End If
                select_ficheros.MoveNext()
            Loop
            _ficherosOrigen = dt_ficheros_sin_accesoDornetec_con_accesoLl
            _ficherosDestino = dt_ficheros_con_accesoDornetec_con_accesoLl
        End If
        select_ficheros.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the listing query: one branch over ARCHIVO plus one UNION branch for each TIPO 105
    ''' catalog entry whose table and columns exist. Every branch yields the same seven columns
    ''' NOMBRE, TAMANO, TABLA, CAMPO, CAMPOID, ID and BYTES, which the loaders read by name.
    ''' binarioCorte sets the byte cut of BYTES. timeout applies only to the catalog query run here.
    ''' </summary>
    Private Function _generarConsultaFicheros(ByVal binarioCorte As Int32, Optional ByVal timeout As Int32 = -1) As String
        ' 20480 is only the starting capacity; the builder grows as branches are added.
        Dim consulta As New System.Text.StringBuilder(20480)
        consulta.AppendLine("SELECT F.NOMBRE, F.CAMPO, F.CAMPO + 'DATOS' CAMPODATOS, T.TABLAANEXA, T.NBTABLAORIGINAL TABLAORIGINAL, T.NBCAMPOID CAMPOID")
        consulta.AppendLine("FROM CATALOGFORMULARIODESIGNER F LEFT JOIN CATALOGFORMULARIODESIGNERTABLAANEXA T ON T.CATALOGFORMULARIODESIGNER = F.NOMBRE")
        consulta.Append("WHERE TIPO = 105")
        ' The catalog query runs here, before the builder is emptied and reused for the returned
        ' text, so the order of these two steps matters.
        Dim s_catalogo As New cSelect_(_com.BaseDatos, consulta.ToString, timeout)
        ' Remove(0, Length) empties the builder while keeping its capacity.
        consulta.Remove(0, consulta.Length)
        consulta.AppendLine("SELECT")
        consulta.Append(vbTab)
        consulta.AppendLine("NOMBRE,")
        consulta.Append(vbTab)
        consulta.AppendLine("DATALENGTH(DATOS) TAMANO,")
        consulta.Append(vbTab)
        ' ARCHIVO rows get TABLA 'ARCHIVO', CAMPO '' and CAMPOID 'ID'. MigrarDesdeBd therefore
        ' reads column "DATOS" with "WHERE ID=<Id>", and MigrarDesdeDir1 recognises these rows by
        ' their table name.
        consulta.AppendLine("'ARCHIVO' TABLA,")
        consulta.Append(vbTab)
        consulta.AppendLine("'' CAMPO,")
        consulta.Append(vbTab)
        consulta.AppendLine("'ID' CAMPOID,")
        consulta.Append(vbTab)
        consulta.AppendLine("CAST(ID AS VARCHAR(100)) ID,")
        consulta.Append(vbTab)
        ' Example with binarioCorte 787: CAST(CAST(DATOS AS VARBINARY(787)) AS VARCHAR(787)) BYTES
        ' keeps at most the first 787 bytes and returns them as text.
        consulta.Append("CAST(CAST(DATOS AS VARBINARY(")
        consulta.Append(binarioCorte)
        consulta.AppendLine(")) AS VARCHAR(")
        consulta.Append(binarioCorte)
        consulta.AppendLine(")) BYTES")
        consulta.AppendLine("FROM ARCHIVO")
        ' The same choice is repeated for each catalog branch below, so all parts of the UNION
        ' filter the same way.
        If DescartarFicherosNulos Then
            consulta.AppendLine("WHERE NOT DATOS IS NULL")
        Else
            consulta.AppendLine("WHERE ISNULL(NOMBRE, '') <> ''")
        End If
        Dim campo, campoDatos, campoId, tablaAnexa, tablaOriginal, tablaUsada, tipoTabla As String
        Do While Not s_catalogo.EOF
            campo = s_catalogo.Campo("Campo").ToString
            campoDatos = s_catalogo.Campo("CampoDatos").ToString
            tablaAnexa = s_catalogo.Campo("TablaAnexa").ToString
            tablaOriginal = s_catalogo.Campo("TablaOriginal").ToString
            campoId = s_catalogo.Campo("CampoId").ToString
            ' If cUtilCadena.IsNull reports no original table name, the annex table is used as the
            ' candidate; otherwise the original table is.
            tablaUsada = IIf(cUtilCadena.IsNull(tablaOriginal) = True, tablaAnexa, tablaOriginal)
            tipoTabla = String.Empty
            ' The "normal" layout requires both tables to exist and the name, data and id columns
            ' to be in the chosen table. Otherwise the annex table alone must have all three
            ' columns.
            If _com.BaseDatos.ExisteTabla(tablaUsada) _
                AndAlso _com.BaseDatos.ExisteTabla(tablaAnexa) _
                AndAlso _com.BaseDatos.ExisteColumna(campo, tablaUsada) _
                AndAlso _com.BaseDatos.ExisteColumna(campoDatos, tablaUsada) _
                AndAlso _com.BaseDatos.ExisteColumna(campoId, tablaUsada) Then
                tipoTabla = "normal"
            ElseIf _com.BaseDatos.ExisteTabla(tablaAnexa) _
                AndAlso _com.BaseDatos.ExisteColumna(campo, tablaAnexa) _
                AndAlso _com.BaseDatos.ExisteColumna(campoDatos, tablaAnexa) _
                AndAlso _com.BaseDatos.ExisteColumna(campoId, tablaAnexa) Then
                tipoTabla = "anexa"
            Else
                ' Entries that match neither layout add no branch. MoveNext must run before
                ' Continue Do, or the loop would keep reading the same catalog row.
                s_catalogo.MoveNext()
                Continue Do
            End If
            ' UNION, unlike UNION ALL, merges rows that are equal in all seven columns, so
            ' identical rows from different branches show once.
            consulta.AppendLine("UNION")
            consulta.AppendLine("SELECT")
            consulta.Append(vbTab)
            ' campo names both the column read as NOMBRE and the literal stored in CAMPO. The data
            ' column is the same name plus DATOS, so FOTO gives FOTODATOS.
            consulta.Append(campo)
            consulta.AppendLine(" NOMBRE,")
            consulta.Append(vbTab)
            consulta.Append("DATALENGTH(")
            consulta.Append(campoDatos)
            consulta.AppendLine(") TAMANO,")
            consulta.Append(vbTab)
            consulta.Append("'")
            ' TABLA stores the table this branch actually reads, so later reads by the Migrar
            ' methods target the same table.
            consulta.Append(IIf(tipoTabla = "normal", tablaUsada, tablaAnexa))
            consulta.AppendLine("' TABLA,")
            consulta.Append(vbTab)
            consulta.Append("'")
            consulta.Append(campo)
            consulta.AppendLine("' CAMPO,")
            consulta.Append(vbTab)
            consulta.Append("'")
            consulta.Append(campoId)
            consulta.AppendLine("' CAMPOID,")
            consulta.Append(vbTab)
            consulta.Append("CAST(")
            consulta.Append(campoId)
            ' The id is cast to text so the WHERE clauses built later from CampoId and Id can
            ' concatenate it directly.
            consulta.AppendLine(" AS VARCHAR(100)) AS ID,")
            consulta.Append(vbTab)
            consulta.Append("CAST(CAST(")
            consulta.Append(campoDatos)
            consulta.AppendLine(" AS VARBINARY(")
            consulta.Append(binarioCorte)
            consulta.AppendLine(")) AS VARCHAR(")
            consulta.Append(binarioCorte)
            consulta.AppendLine(")) BYTES")
            ' The FROM table mirrors the TABLA literal chosen above.
            If tipoTabla = "normal" Then
                consulta.Append("FROM ")
                consulta.AppendLine(tablaUsada)
            Else
                consulta.Append("FROM ")
                consulta.AppendLine(tablaAnexa)
            End If
            If DescartarFicherosNulos Then
                consulta.Append("WHERE NOT ")
                consulta.Append(campoDatos)
                consulta.AppendLine(" IS NULL")
            Else
                consulta.Append("WHERE ISNULL(")
                consulta.Append(campo)
                consulta.AppendLine(", '') <> ''")
            End If
            s_catalogo.MoveNext()
        Loop
        ' Closed only after all catalog rows have been read, because the loop reads it until EOF.
        s_catalogo.Close()
        Return consulta.ToString
    End Function

    ''' <summary>
    ''' FicherosDestino is Nothing when the loader found no rows at all. In that case this method
    ''' shows the could-not-query text and does not rebind the grid.
    ''' </summary>
    Private Sub _mostrarFicherosDestino()
        If FicherosDestino Is Nothing Then
            lblDestino.Text = "No se pudo consultar qu&eacute; ficheros se encuentran en " & ListaDestinos(DestinoActual) & "."
        Else
            If FicherosDestino.Rows.Count = 0 Then
                lblDestino.Text = "No hay ficheros que mostrar."
            Else
                ' Example: 1 row gives "Hay 1 fichero en Livelink."; 3 rows give "Hay 3 ficheros
                ' en Livelink.". The character 's'c is formatted as "s".
                lblDestino.Text = String.Format("Hay {0} fichero{1} en {2}.", FicherosDestino.Rows.Count, IIf(FicherosDestino.Rows.Count = 1, String.Empty, "s"c), ListaDestinos(DestinoActual))
            End If
            ' The whole table is bound, and the GridView shows the page chosen by the PageIndex
            ' that callers set before this call.
            gvDestino.DataSource = FicherosDestino
            gvDestino.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors _mostrarFicherosDestino for the source grid, using ListaOrigenes for the label.
    ''' </summary>
    Private Sub _mostrarFicherosOrigen()
        If FicherosOrigen Is Nothing Then
            lblOrigen.Text = "No se pudo consultar qu&eacute; ficheros se encuentran en " & ListaOrigenes(OrigenActual) & "."
        Else
            If FicherosOrigen.Rows.Count = 0 Then
                lblOrigen.Text = "No hay ficheros que mostrar."
            Else
                ' Example: with origin dir1 and 2 rows, the label reads "Hay 2 ficheros en
                ' Directorio V1.".
                lblOrigen.Text = String.Format("Hay {0} fichero{1} en {2}.", FicherosOrigen.Rows.Count, IIf(FicherosOrigen.Rows.Count = 1, String.Empty, "s"c), ListaOrigenes(OrigenActual))
            End If
            gvOrigen.DataSource = FicherosOrigen
            gvOrigen.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Returns True with the first matching value, cut to limite bytes and read as text, in
    ''' resultado. It returns False with a message in resultado when no row matches or anything
    ''' throws, so callers branch on the result and never see an exception from here.
    ''' </summary>
    Private Function _intentarObtenerBinarioEnBd(ByVal tabla As String, ByVal campo As String, ByVal clausulaWhere As String, ByVal limite As Int32, ByVal timeout As Int32, ByRef resultado As String) As Boolean
        Try
            Dim s As New System.Text.StringBuilder(256)
            s.AppendLine("SELECT TOP 1 CAST(CAST(")
            s.Append(campo)
            s.Append(" AS VARBINARY(")
            s.Append(limite)
            s.Append(")) AS VARCHAR(")
            s.Append(limite)
            s.Append("))")
            s.AppendLine("FROM ")
            s.Append(tabla)
            s.Append(" ")
            s.Append(clausulaWhere)
            Dim select_binario As New cSelect_(_com.BaseDatos, s.ToString, timeout)
            ' EOF right after construction means the WHERE clause matched no row.
            If select_binario.EOF Then
                resultado = "No se encontró en la BD la referencia solicitada."
                Return False
            Else
                resultado = select_binario.Campo(0).ToString
                Return True
            End If
        Catch ex As Exception
            ' Line breaks become spaces, and every trailing period is trimmed before one is added.
            ' Example: "Timeout expired..\r\nRetry." becomes "Timeout expired.. Retry.".
            resultado = ex.Message.Replace(ControlChars.CrLf, " ").TrimEnd("."c) & "."
            Return False
        End Try
    End Function

    #End Region

    #Region " Funciones "

    ''' <summary>
    ''' Returns Nothing on success or a message on failure. It loads the tables only for
    ''' bd→livelink, bd→dir2, dir1→livelink and dir2→livelink. Any other pair with a known origin
    ''' falls out of the inner Select and reaches the final Return.
    ''' </summary>
    Public Function IntentarCargarFicheros(Optional ByVal timeout As Int32 = -1) As String
        Try
            Select Case OrigenActual
                Case "bd"
                    Select Case DestinoActual
                        Case "livelink"
                            Return _cargarFicherosEnLivelink(timeout)
                        Case "dir2"
                            Return _cargarFicherosEnDir2(timeout)
                    End Select
                Case "dir1"
                    Select Case DestinoActual
                        Case "livelink"
                            Return _cargarFicherosEnDir1YLivelink(timeout)
                    End Select
                Case "dir2"
                    Select Case DestinoActual
                        Case "livelink"
                            Return _cargarFicherosEnDir2YLivelink(timeout)
                    End Select
                Case Else
                    ' Reached only for an origin key other than bd, dir1 or dir2.
                    Return "No se pueden cargar los datos actuales de los ficheros porque no se ha programado cómo se debe hacer cuando la clave del origen es """ & OrigenActual & """."
            End Select
            ' Example: origin dir1 with destination dir2 gets here, because the dir1 case handles
            ' livelink only.
            Return "No se pueden cargar los datos actuales de los ficheros porque no se ha programado cómo se debe hacer cuando la clave del origen es """ & OrigenActual & """ y la del destino es """ & DestinoActual & """."
        Catch ex As Exception
            ' Exceptions from the loaders, including database errors, become a one-line message,
            ' so callers only ever log text.
            Return ex.Message.Replace(ControlChars.CrLf, " ").TrimEnd("."c) & "."
        End Try
    End Function

    ''' <summary>
    ''' ltlLog only grows through MostrarMensajeEnLog. Page_Load clears it on every postback, and
    ''' btnMigrar_Click clears it again before migrating.
    ''' </summary>
    Public Sub LimpiarLog()
        ltlLog.Text = String.Empty
    End Sub

    ''' <summary>
    ''' posInicial counts from 1 and i counts from 0. Example: posInicial 3 with numAMover 2 gives i
    ''' = 2 to 3, which are rows 3 and 4 of FicherosOrigen. When numAMover is 0 or less the loop
    ''' does not run.
    ''' </summary>
    Public Sub MigrarDesdeBd(ByVal posInicial As Int32, ByVal numAMover As Int32, Optional ByVal timeout As Int32 = -1)
        ' Declared once and reused by every iteration.
        Dim binario As Byte() = {}
        ' SubirFichero is called through this variable whichever destination handle was built.
        Dim accesoDestino As cDatoProcesoArchivo_FileHandle_V2_
        For i As Int32 = posInicial - 1 To posInicial + numAMover - 2
            Select Case DestinoActual
                Case "livelink"
                    ' Arguments are the table, the data column name (Campo & "Datos"), the WHERE
                    ' clause, the id column, the id value and the file name. For an ARCHIVO row
                    ' with Id 42 this gives column "Datos" and "WHERE ID=42".
                    accesoDestino = New cDatoProcesoArchivo_FileHandle_DORNETECLivelink _
                    ( _
                        _com, _
                        FicherosOrigen.Rows(i)("Tabla"), _
                        FicherosOrigen.Rows(i)("Campo") & "Datos", _
                        "WHERE " & FicherosOrigen.Rows(i)("CampoId") & "=" & FicherosOrigen.Rows(i)("Id"), _
                        FicherosOrigen.Rows(i)("CampoId"), _
                        FicherosOrigen.Rows(i)("Id"), _
                        FicherosOrigen.Rows(i)("Nombre") _
                    )
                Case "dir2"
                    accesoDestino = New cDatoProcesoArchivo_FileHandle_V2_ _
                    ( _
                        _com, _
                        FicherosOrigen.Rows(i)("Tabla"), _
                        FicherosOrigen.Rows(i)("Campo") & "Datos", _
                        "WHERE " & FicherosOrigen.Rows(i)("CampoId") & "=" & FicherosOrigen.Rows(i)("Id"), _
                        FicherosOrigen.Rows(i)("CampoId"), _
                        FicherosOrigen.Rows(i)("Id"), _
                        FicherosOrigen.Rows(i)("Nombre") _
                    )
                Case Else
                    ' A throw here ends the whole batch at the current position and leaves this
                    ' method, because nothing in this file catches it.
                    Throw New Exception("No se puede mover porque no ha sido programado cómo se debe hacer cuando la clave del origen es """ & OrigenActual & """ y la del destino es """ & DestinoActual & """.")
            End Select
            ' The content is read in full here; the 787 or 825-byte cut applies only to the
            ' listing query.
            If _com.BaseDatos.LeerArchivo(FicherosOrigen.Rows(i)("Tabla").ToString, FicherosOrigen.Rows(i)("Campo").ToString & "DATOS", String.Format("WHERE {0}={1}", FicherosOrigen.Rows(i)("CampoId"), FicherosOrigen.Rows(i)("Id")), binario, timeout) Then
                Try
                    ' Each upload has its own Try, so a failure is logged for its position and the
                    ' loop goes on to the next one.
                    accesoDestino.SubirFichero(binario, String.Empty, String.Empty, "")
                    MostrarMensajeEnLog(String.Concat("<strong>Pos. ", (i + 1).ToString, ":</strong> OK."), LogTipoEntrada.Exito)
                Catch ex As Exception
                    MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> {1}.", i + 1, ex.Message.Replace(ControlChars.CrLf, " ").TrimEnd("."c)), LogTipoEntrada.Error)
                End Try
            Else
                ' An empty array after a failed read is logged as a file without binary content;
                ' any other failure gets the unspecified-reason message.
                If binario.Length = 0 Then
                    MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> {1}.", i + 1, "No se puede migrar el fichero porque no tiene contenido binario"), LogTipoEntrada.Error)
                Else
                    MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> {1}.", i + 1, "No se puede migrar el fichero (motivo no especificado)"), LogTipoEntrada.Error)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The files sit flat in the single folder named by CONFIG_FILE_STORAGE_RUTA, and each file
    ''' name is derived from the row's values. Only livelink is accepted as the destination.
    ''' </summary>
    Public Sub MigrarDesdeDir1(ByVal posInicial As Int32, ByVal numAMover As Int32, Optional ByVal timeout As Int32 = -1)
        Dim rutaAbsoluta, rutaOrigen, nombreFichero As String
        Dim accesoDestino As cDatoProcesoArchivo_FileHandle_DORNETECLivelink
        rutaAbsoluta = _com.GetOpcionValue("CONFIG_FILE_STORAGE_RUTA")
        ' If() turns Nothing into an empty string, and trailing backslashes collapse to one.
        ' Example: "C:\datos\\" becomes "C:\datos\" and "C:\datos" becomes "C:\datos\".
        rutaOrigen = If(rutaAbsoluta, String.Empty).TrimEnd("\"c) & "\"
        ' The check uses the raw setting, so an empty setting throws before the "\" built above is
        ' ever used.
        If String.IsNullOrEmpty(rutaAbsoluta) Then
            Throw New Exception("PLAN no tiene configurada la ruta donde estarían los ficheros del origen (clave ""CONFIG_FILE_STORAGE_RUTA"").")
        Else
            ' The folder is validated once, before the loop. An invalid folder throws and no file
            ' is moved.
            If _reRutaAbsolutaWindowsUnc.IsMatch(rutaOrigen) Then
                For i As Int32 = posInicial - 1 To posInicial + numAMover - 2
                    Select Case DestinoActual
                        Case "livelink"
                            accesoDestino = New cDatoProcesoArchivo_FileHandle_DORNETECLivelink _
                            ( _
                                _com, _
                                FicherosOrigen.Rows(i)("Tabla"), _
                                FicherosOrigen.Rows(i)("Campo") & "Datos", _
                                "WHERE " & FicherosOrigen.Rows(i)("CampoId") & "=" & FicherosOrigen.Rows(i)("Id"), _
                                FicherosOrigen.Rows(i)("CampoId"), _
                                FicherosOrigen.Rows(i)("Id"), _
                                FicherosOrigen.Rows(i)("Nombre") _
                            )
                        Case Else
                            Throw New Exception("No se puede mover porque no ha sido programado cómo se debe hacer cuando la clave del origen es """ & OrigenActual & """ y la del destino es """ & DestinoActual & """.")
                    End Select
                    If FicherosOrigen.Rows(i)("Tabla").ToString.ToLower = "archivo" Then
                        ' The comparison lowercases the table name, so the "ARCHIVO" literal from
                        ' the query matches. Example: Id 57 gives "TRAM_Archivo_57".
                        nombreFichero = "TRAM_Archivo_" & FicherosOrigen.Rows(i)("Id")
                    Else
                        ' Example: Tabla EXPEDIENTE, Campo FOTO, CampoId IDEXP, Id 9 give
                        ' "EXPEDIENTE-FOTO-IDEXP-9".
                        nombreFichero = FicherosOrigen.Rows(i)("Tabla") & "-" & FicherosOrigen.Rows(i)("Campo") & "-" & FicherosOrigen.Rows(i)("CampoId") & "-" & FicherosOrigen.Rows(i)("Id")
                    End If
                    If File.Exists(rutaOrigen & nombreFichero) Then
                        Try
                            accesoDestino.SubirFichero(File.ReadAllBytes(rutaOrigen & nombreFichero), String.Empty, String.Empty, "")
                            ' The source file is deleted only after SubirFichero returns without
                            ' throwing and only when chkMantenerOrigen is unchecked, so a failed
                            ' upload keeps it.
                            If Not chkMantenerOrigen.Checked Then File.Delete(rutaOrigen & nombreFichero)
                            MostrarMensajeEnLog(String.Concat("<strong>Pos. ", (i + 1).ToString, ":</strong> OK."), LogTipoEntrada.Exito)
                        Catch ex As Exception
                            MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> {1}.", i + 1, ex.Message.Replace(ControlChars.CrLf, " ").TrimEnd("."c)), LogTipoEntrada.Error)
                        End Try
                    Else
                        ' A missing file is logged with the full path that was tried, and the loop
                        ' moves on.
                        MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> No se encontró el fichero de origen. Ruta: ""{1}{2}"".", i + 1, rutaOrigen, nombreFichero), LogTipoEntrada.Error)
                    End If
                Next
            Else
                Throw New Exception("PLAN tiene configurada la ruta donde estarían los ficheros del origen, pero no es válida. Clave: ""CONFIG_FILE_STORAGE_RUTA"". Ruta: """ & rutaOrigen & """.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The database column here holds a text reference instead of the content. Its '|'-separated
    ''' parts give the folder, relative to CONFIG_FILE_STORAGE_RUTA, and the file name. Only
    ''' livelink is accepted as the destination.
    ''' </summary>
    Public Sub MigrarDesdeDir2(ByVal posInicial As Int32, ByVal numAMover As Int32, Optional ByVal timeout As Int32 = -1)
        Dim rutaAbsoluta, rutaBase, rutaRelativa, nombreFichero As String
        Dim accesoDestino As cDatoProcesoArchivo_FileHandle_DORNETECLivelink
        rutaAbsoluta = _com.GetOpcionValue("CONFIG_FILE_STORAGE_RUTA")
        ' Same normalisation as in MigrarDesdeDir1. This base path is not matched against
        ' _reRutaAbsolutaWindowsUnc; only the relative part is checked below.
        rutaBase = If(rutaAbsoluta, String.Empty).TrimEnd("\"c) & "\"
        If String.IsNullOrEmpty(rutaAbsoluta) Then
            Throw New Exception("PLAN no tiene configurada la ruta base donde estarían los ficheros del origen (clave ""CONFIG_FILE_STORAGE_RUTA"").")
        Else
            ' Same 1-based to 0-based mapping as in MigrarDesdeBd.
            For i As Int32 = posInicial - 1 To posInicial + numAMover - 2
                Select Case DestinoActual
                    Case "livelink"
                        accesoDestino = New cDatoProcesoArchivo_FileHandle_DORNETECLivelink _
                        ( _
                            _com, _
                            FicherosOrigen.Rows(i)("Tabla"), _
                            FicherosOrigen.Rows(i)("Campo") & "Datos", _
                            "WHERE " & FicherosOrigen.Rows(i)("CampoId") & "=" & FicherosOrigen.Rows(i)("Id"), _
                            FicherosOrigen.Rows(i)("CampoId"), _
                            FicherosOrigen.Rows(i)("Id"), _
                            FicherosOrigen.Rows(i)("Nombre") _
                        )
                    Case Else
                        Throw New Exception("No se puede mover porque no ha sido programado cómo se debe hacer cuando la clave del origen es """ & OrigenActual & """ y la del destino es """ & DestinoActual & """.")
                End Select
                ' Reads up to 787 bytes of the stored reference as text. On success _cadena holds
                ' that text; on failure it holds the message logged at the end of this iteration.
                If _intentarObtenerBinarioEnBd(FicherosOrigen.Rows(i)("Tabla"), FicherosOrigen.Rows(i)("Campo") & "Datos", "WHERE " & FicherosOrigen.Rows(i)("CampoId") & "=" & FicherosOrigen.Rows(i)("Id"), 787, timeout, _cadena) Then
                    ' Example: "x|docs\anexos|informe.pdf" gives the folder "docs\anexos" and the
                    ' file name "informe.pdf"; the part before the first '|' is not used.
                    rutaRelativa = _cadena.Split("|"c)(1)
                    ' One trailing backslash is added so base, folder and name join cleanly. An
                    ' empty folder means the file sits directly in the base folder.
                    If Not String.IsNullOrEmpty(rutaRelativa) Then rutaRelativa = rutaRelativa.TrimEnd("\"c) & "\"
                    nombreFichero = _cadena.Split("|"c)(2)
                    ' A folder such as "C:\otros\" or "\\srv\x\" fails the relative pattern and is
                    ' logged below instead of being read.
                    If String.IsNullOrEmpty(rutaRelativa) OrElse _reRutaRelativa.IsMatch(rutaRelativa) Then
                        If File.Exists(rutaBase & rutaRelativa & nombreFichero) Then
                            Try
                                accesoDestino.SubirFichero(File.ReadAllBytes(rutaBase & rutaRelativa & nombreFichero), String.Empty, String.Empty, "")
                                ' As in MigrarDesdeDir1, the source is removed only after a
                                ' successful upload and only when chkMantenerOrigen is unchecked.
                                If Not chkMantenerOrigen.Checked Then File.Delete(rutaBase & rutaRelativa & nombreFichero)
                                MostrarMensajeEnLog(String.Concat("<strong>Pos. ", (i + 1).ToString, ":</strong> OK."), LogTipoEntrada.Exito)
                            Catch ex As Exception
                                MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> {1}.", i + 1, ex.Message.Replace(ControlChars.CrLf, " ").TrimEnd("."c)), LogTipoEntrada.Error)
                            End Try
                        Else
                            MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> No se encontró el fichero de origen. Ruta: ""{1}{2}{3}"".", i + 1, rutaBase, rutaRelativa, nombreFichero), LogTipoEntrada.Error)
                        End If
                    Else
                        MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> La ruta de la carpeta referenciada en BD no es relativa. Ruta: ""{1}"".", i + 1, rutaRelativa), LogTipoEntrada.Error)
                    End If
                Else
                    ' Here _cadena holds the message from _intentarObtenerBinarioEnBd, not a
                    ' reference.
                    MostrarMensajeEnLog(String.Format("<strong>Pos. {0}:</strong> No se pudo obtener la referencia en BD al fichero. Mensaje: {1}", i + 1, _cadena), LogTipoEntrada.Error)
                End If
            Next
        End If
    End Sub

    Public Sub MostrarMensajeEnLog(ByVal msg As String, ByVal tipo As LogTipoEntrada)
        If ddlTipoLog.SelectedValue <> "ninguno" Then
            Select Case tipo
                Case LogTipoEntrada.Error
                    If ddlTipoLog.SelectedValue = "errores" OrElse ddlTipoLog.SelectedValue = "todos" Then
                        ltlLog.Text &= "<span class=""rojo"">" & msg & "</span><br/>"
                    End If
                Case LogTipoEntrada.Exito
                    If ddlTipoLog.SelectedValue = "éxitos" OrElse ddlTipoLog.SelectedValue = "todos" Then
                        ltlLog.Text &= "<span class=""verde"">" & msg & "</span><br/>"
                    End If
                Case Else
                    ' Only a type other than Error or Exito reaches this branch, and it is written
                    ' at every level except "ninguno".
                    ltlLog.Text &= "<span>" & msg & "</span><br/>"
            End Select
        End If
    End Sub

    #End Region

    ''' <summary>
    ''' Loads both tables and, on success, sets both titles and rebinds both grids. A failed load or
    ''' an unparsable timeout only adds a log line and leaves the grids as they were.
    ''' </summary>
    Public Sub Refrescar()
        Dim timeout As Int32
        If Int32.TryParse(txtTimeout.Text, timeout) Then
            _cadena = IntentarCargarFicheros(timeout)
            If String.IsNullOrEmpty(_cadena) Then
                ltlOrigenTitulo.Text = ListaOrigenes(OrigenActual)
                _mostrarFicherosOrigen()
                ltlDestinoTitulo.Text = ListaDestinos(DestinoActual)
                _mostrarFicherosDestino()
            Else
                MostrarMensajeEnLog(_cadena, LogTipoEntrada.Error)
            End If
        Else
            MostrarMensajeEnLog("El valor de timeout no es un entero v&aacute;lido.", LogTipoEntrada.Error)
        End If
    End Sub

    #Region " Eventos "

    #Region " (Generales) "

    ''' <summary>
    ''' Page sizes below 1 become 1. The page index goes back to 0 so the new size starts at the
    ''' first page. Both tables are reloaded, but only the destination grid is rebound.
    ''' </summary>
    Protected Sub btnDestinoRefrescar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDestinoRefrescar.Click
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        Dim tamPag, timeout As Int32
        If Int32.TryParse(txtLlNumFilasPagina.Text, tamPag) Then
            If Int32.TryParse(txtTimeout.Text, timeout) Then
                If tamPag < 1 Then tamPag = 1
                gvDestino.PageSize = tamPag
                gvDestino.PageIndex = 0
                _cadena = IntentarCargarFicheros(timeout)
                If String.IsNullOrEmpty(_cadena) Then
                    _mostrarFicherosDestino()
                Else
                    MostrarMensajeEnLog(_cadena, LogTipoEntrada.Error)
                End If
            Else
                MostrarMensajeEnLog("El valor de timeout no es un entero v&aacute;lido.", LogTipoEntrada.Error)
            End If
        Else
            MostrarMensajeEnLog("El tama&ntilde;o de p&aacute;gina del listado de ficheros en destino no es un entero v&aacute;lido.", LogTipoEntrada.Error)
        End If
    End Sub

    ''' <summary>
    ''' The tables are reloaded right before migrating, so positions refer to the current listing
    ''' rather than to the grids on screen.
    ''' </summary>
    Protected Sub btnMigrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMigrar.Click
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        LimpiarLog()
        Dim numAMover, timeout, posInicial As Int32
        If Int32.TryParse(txtTimeout.Text, timeout) Then
            If Int32.TryParse(txtNumAMover.Text, numAMover) AndAlso numAMover > 0 Then
                If Int32.TryParse(txtPosInicial.Text, posInicial) Then
                    ' Positions are 1-based, matching the Posición column. Anything below 1 is
                    ' raised to 1 and written back to the box. numAMover is cut below to the
                    ' rows loaded from posInicial on.
                    If posInicial < 1 Then
                        posInicial = 1
                        txtPosInicial.Text = "1"
                    End If
                    _cadena = IntentarCargarFicheros(timeout)
                    If String.IsNullOrEmpty(_cadena) Then
                        ' With no rows loaded FicherosOrigen stays Nothing. A start past the last
                        ' row leaves nothing to move.
                        numAMover = Math.Min(numAMover, If(FicherosOrigen Is Nothing, 0, FicherosOrigen.Rows.Count) - posInicial + 1)
                        ' This log line does not stop the call below. With numAMover under 1 the
                        ' Migrar loops run zero times, although Dir1 and Dir2 still check the
                        ' configured folder first.
                        If numAMover < 1 Then MostrarMensajeEnLog("Posici&oacute;n inicial no v&aacute;lida.", LogTipoEntrada.Error)
                        Select Case OrigenActual
                            Case "bd" : MigrarDesdeBd(posInicial, numAMover, timeout)
                            Case "dir1" : MigrarDesdeDir1(posInicial, numAMover, timeout)
                            Case "dir2" : MigrarDesdeDir2(posInicial, numAMover, timeout)
                            Case Else
                                Throw New Exception("No se puede mover porque no ha sido programado cómo se debe hacer cuando la clave del origen es """ & OrigenActual & """.")
                        End Select
                        ' Queries again and rebinds both grids, so they show the state after the
                        ' migration.
                        Refrescar()
                    Else
                        MostrarMensajeEnLog(_cadena, LogTipoEntrada.Error)
                    End If
                Else
                    MostrarMensajeEnLog("Posici&oacute;n inicial no v&aacute;lida.", LogTipoEntrada.Error)
                End If
            Else
                MostrarMensajeEnLog("N&uacute;mero de ficheros a mover no v&aacute;lido.", LogTipoEntrada.Error)
            End If
        Else
            MostrarMensajeEnLog("El valor de timeout no es un entero v&aacute;lido.", LogTipoEntrada.Error)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors btnDestinoRefrescar_Click for the source grid and its own page-size box.
    ''' </summary>
    Protected Sub btnOrigenRefrescar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOrigenRefrescar.Click
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        Dim tamPag, timeout As Int32
        If Int32.TryParse(txtBdNumFilasPagina.Text, tamPag) Then
            If Int32.TryParse(txtTimeout.Text, timeout) Then
                If tamPag < 1 Then tamPag = 1
                gvOrigen.PageSize = tamPag
                gvOrigen.PageIndex = 0
                _cadena = IntentarCargarFicheros(timeout)
                If String.IsNullOrEmpty(_cadena) Then
                    _mostrarFicherosOrigen()
                Else
                    MostrarMensajeEnLog(_cadena, LogTipoEntrada.Error)
                End If
            Else
                MostrarMensajeEnLog("El valor de timeout no es un entero v&aacute;lido.", LogTipoEntrada.Error)
            End If
        Else
            MostrarMensajeEnLog("El tama&ntilde;o de p&aacute;gina del listado de ficheros en origen no es un entero v&aacute;lido.", LogTipoEntrada.Error)
        End If
    End Sub

    #End Region

    #Region " (Eventos) "

    ''' <summary>
    ''' A directory origin with destination dir2 has no loader. Example: origin dir1 and a new
    ''' destination dir2 switch the origin to bd, which makes bd→dir2, a supported pair. The
    ''' "Alerta" key lets only one such script block register per request.
    ''' </summary>
    Protected Sub ddlDestino_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlDestino.SelectedIndexChanged
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        gvDestino.PageIndex = 0
        If OrigenActual.StartsWith("dir") AndAlso DestinoActual = "dir2" Then
            OrigenActual = "bd"
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Alerta", "<script>alert('Se cambia el origen porque migrar de Directorio VX a Directorio VX no es requisito actualmente.')</script>")
        End If
        Refrescar()
    End Sub

    ''' <summary>
    ''' The mirror case: a directory origin chosen while the destination is dir2 switches the
    ''' destination to livelink.
    ''' </summary>
    Protected Sub ddlOrigen_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlOrigen.SelectedIndexChanged
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        gvOrigen.PageIndex = 0
        If OrigenActual.StartsWith("dir") AndAlso DestinoActual = "dir2" Then
            DestinoActual = "livelink"
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Alerta", "<script>alert('Se cambia el destino porque migrar de Directorio VX a Directorio VX no es requisito actualmente.')</script>")
        End If
        Refrescar()
    End Sub

    ''' <summary>
    ''' The tables are rebuilt on every request, so paging sets the new index and then reloads and
    ''' rebinds before the GridView can show that page.
    ''' </summary>
    Protected Sub gvDestino_PageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs) Handles gvDestino.PageIndexChanging
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        Dim timeout As Int32
        If Int32.TryParse(txtTimeout.Text, timeout) Then
            gvDestino.PageIndex = e.NewPageIndex
            _cadena = IntentarCargarFicheros(timeout)
            If String.IsNullOrEmpty(_cadena) Then
                _mostrarFicherosDestino()
            Else
                MostrarMensajeEnLog(_cadena, LogTipoEntrada.Error)
            End If
        Else
            MostrarMensajeEnLog("El valor de timeout no es un entero v&aacute;lido.", LogTipoEntrada.Error)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors gvDestino_PageIndexChanging for the source grid.
    ''' </summary>
    Protected Sub gvOrigen_PageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs) Handles gvOrigen.PageIndexChanging
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        Dim timeout As Int32
        If Int32.TryParse(txtTimeout.Text, timeout) Then
            gvOrigen.PageIndex = e.NewPageIndex
            _cadena = IntentarCargarFicheros(timeout)
            If String.IsNullOrEmpty(_cadena) Then
                _mostrarFicherosOrigen()
            Else
                MostrarMensajeEnLog(_cadena, LogTipoEntrada.Error)
            End If
        Else
            MostrarMensajeEnLog("El valor de timeout no es un entero v&aacute;lido.", LogTipoEntrada.Error)
        End If
    End Sub

    #End Region

    #Region " (Carga de página) "

    ''' <summary>
    ''' _com must be set first, since every later step and every event handler depends on it. A
    ''' postback only clears the log, and the event handlers that run afterwards do their own
    ''' loading. The first request binds both lists, using dictionary keys as values and labels as
    ''' text, and then loads the listing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _com = cUtilMisc.PrepararPagina_(Me, _PreferenciasDeUsuario, False, Nothing, True, False, False, 0, True)
        If Not _com.SUPERADMINISTRADOR Then Exit Sub
        If Me.Page.IsPostBack Then
            LimpiarLog()
        Else
            ddlOrigen.DataSource = ListaOrigenes
            ddlOrigen.DataTextField = "Value"
            ddlOrigen.DataValueField = "Key"
            ddlOrigen.DataBind()
            OrigenActual = ddlOrigen.SelectedValue
            ddlDestino.DataSource = ListaDestinos
            ddlDestino.DataTextField = "Value"
            ddlDestino.DataValueField = "Key"
            ddlDestino.DataBind()
            DestinoActual = ddlDestino.SelectedValue
            Refrescar()
        End If
    End Sub

    #End Region

    #End Region

End Class
