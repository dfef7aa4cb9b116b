Namespace _Apunte

    ''' <summary>
    ''' A stored file of one row kept as a document of the Livelink server at the setting
    ''' LIVELINK_URL. The row's data column then holds "LIVELINK|document number".
    ''' </summary>
    Public Class cDatoProcesoArchivo_FileHandle_DORNETECLivelink
        Inherits cDatoProcesoArchivo_FileHandle_V2_

        Public Sub New(ByVal com As _Comunes.cComunArea, ByVal tabla As String, ByVal campoDatos As String, ByVal clausulaWhere As String, ByVal campoId As String, ByVal id As String, ByVal nombreFichero As String)
            MyBase.New(com, tabla, campoDatos, clausulaWhere, campoId, id, nombreFichero)
        End Sub

        ''' <summary>
        ''' A Livelink reference: the marker and a document number, in at most 825 bytes.
        ''' </summary>
        Public Shared Shadows Function EsIdValido(ByVal texto As String) As Boolean
            Return texto IsNot Nothing AndAlso Regex.IsMatch(texto, "^LIVELINK\|\d+$") AndAlso Encoding.UTF8.GetByteCount(texto) <= 825
        End Function

        ''' <summary>
        ''' Posts datos with the file name to the server, which answers the new document's number.
        ''' A refused connection, an error answer or an answer that is not a number throws.
        ''' </summary>
        Public Overrides Sub SubirFichero(ByVal datos As Byte(), ByVal ParamArray opciones() As String)
            Using cliente As New Net.WebClient
                Dim respuesta As Byte() = cliente.UploadData(_com.GetOpcionValue("LIVELINK_URL") & "?nombre=" & Uri.EscapeDataString(_nombreFichero), datos)
                _guardarReferencia("LIVELINK|" & Int64.Parse(Encoding.UTF8.GetString(respuesta)))
            End Using
        End Sub

    End Class

End Namespace
