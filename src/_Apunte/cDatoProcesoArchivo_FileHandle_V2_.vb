Namespace _Apunte

    ''' <summary>
    ''' A stored file of one row kept in a folder under the setting CONFIG_FILE_STORAGE_RUTA. The
    ''' row's data column then holds the V2 reference "FICHERO_V2|folder|file name", the folder
    ''' relative to that setting.
    ''' </summary>
    Public Class cDatoProcesoArchivo_FileHandle_V2_

        Const MARCA_V2 As String = "FICHERO_V2"

        Protected _com As _Comunes.cComunArea
        Protected _tabla, _campoDatos, _clausulaWhere, _id, _nombreFichero As String

        Public Sub New(ByVal com As _Comunes.cComunArea, ByVal tabla As String, ByVal campoDatos As String, ByVal clausulaWhere As String, ByVal campoId As String, ByVal id As String, ByVal nombreFichero As String)
            _com = com
            _tabla = tabla
            _campoDatos = campoDatos
            _clausulaWhere = clausulaWhere
            _id = id
            _nombreFichero = nombreFichero
        End Sub

        ''' <summary>
        ''' A V2 reference: the marker and at least two more '|' fields, in at most 787 bytes.
        ''' </summary>
        Public Shared Function EsIdValido(ByVal texto As String) As Boolean
            Return texto IsNot Nothing AndAlso texto.StartsWith(MARCA_V2 & "|") AndAlso texto.Split("|"c).Length >= 3 AndAlso Encoding.UTF8.GetByteCount(texto) <= 787
        End Function

        ''' <summary>
        ''' Writes referencia into the row's data column, as bytes.
        ''' </summary>
        Protected Sub _guardarReferencia(ByVal referencia As String)
            _com.BaseDatos.Ejecutar("UPDATE " & _tabla & " SET " & _campoDatos & " = @p0 " & _clausulaWhere, -1, Encoding.UTF8.GetBytes(referencia))
        End Sub

        ''' <summary>
        ''' Writes datos to the folder Tabla\DataColumn\ as Id_Name, so two rows never share a path,
        ''' and leaves the V2 reference in the row. The texts the page passes are not used.
        ''' </summary>
        Public Overridable Sub SubirFichero(ByVal datos As Byte(), ByVal ParamArray opciones() As String)
            Dim rutaBase As String = _com.GetOpcionValue("CONFIG_FILE_STORAGE_RUTA").TrimEnd("\"c) & "\"
            Dim carpeta As String = _tabla & "\" & _campoDatos & "\"
            Dim nombre As String = _id & "_" & Regex.Replace(_nombreFichero, "[^\w.-]", "_")
            IO.Directory.CreateDirectory(rutaBase & carpeta)
            IO.File.WriteAllBytes(rutaBase & carpeta & nombre, datos)
            _guardarReferencia(String.Join("|", MARCA_V2, carpeta, nombre))
        End Sub

    End Class

End Namespace
