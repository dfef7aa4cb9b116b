''' <summary>
''' The moves from the Migrar button, what they leave in the rows, the folders and the
''' Livelink stand-in, and the log.
''' </summary>
Public Class MoverTests

    Public Sub New()
        Datos.Preparar()
    End Sub

    <Fact>
    Public Sub MoverDesdeBdALivelink()
        ' With the default bd-to-livelink pair, positions 1 and 2 of the origin list a, b, d, e
        ' are a.txt of ARCHIVO row 1 and b.pdf of EXPEDIENTE.
        Dim pagina As Pagina = New Pagina().Migrar(1, 2)
        Assert.Contains("<strong>Pos. 1:</strong> OK.", pagina.Html)
        Assert.Contains("<strong>Pos. 2:</strong> OK.", pagina.Html)
        Assert.Equal("uno", Datos.DocumentoLivelink(Datos.Sql("SELECT CAST(DATOS AS TEXT) FROM ARCHIVO WHERE ID = 1"), "a.txt"))
        Assert.Equal("dos", Datos.DocumentoLivelink(Datos.Sql("SELECT CAST(ANEXODATOS AS TEXT) FROM EXPEDIENTE"), "b.pdf"))
        Assert.Equal("a.txt b.pdf c.txt", String.Join(" ", pagina.Nombres("gvDestino")))
        Assert.Equal("d.txt e.txt", String.Join(" ", pagina.Nombres("gvOrigen")))
        ' The origin is now d, e, so position 2 is e.txt, whose data column holds no bytes.
        pagina.Migrar(2, 1)
        Assert.Contains("<strong>Pos. 2:</strong> No se puede migrar el fichero porque no tiene contenido binario.</span>", pagina.Html)
    End Sub

    <Fact>
    Public Sub MoverDesdeBdADir2()
        Dim pagina As Pagina = New Pagina().Elegir("ddlDestino", "dir2").Migrar(1, 2)
        ' These are the references SubirFichero builds: the folder Table\Column\ with its trailing
        ' backslash, then Id_Name, as in 1_a.txt.
        Assert.Equal("FICHERO_V2|ARCHIVO\Datos\|1_a.txt", Datos.Sql("SELECT CAST(DATOS AS TEXT) FROM ARCHIVO WHERE ID = 1"))
        Assert.Equal("FICHERO_V2|expediente\anexoDatos\|7_b.pdf", Datos.Sql("SELECT CAST(ANEXODATOS AS TEXT) FROM EXPEDIENTE"))
        Assert.Equal("uno", File.ReadAllText(Datos.Almacen("ARCHIVO\Datos\1_a.txt")))
        Assert.Equal("dos", File.ReadAllText(Datos.Almacen("expediente\anexoDatos\7_b.pdf")))
        Assert.Equal("a.txt b.pdf d.txt", String.Join(" ", pagina.Nombres("gvDestino")))
    End Sub

    <Fact>
    Public Sub MoverDesdeDir1ALivelink()
        ' With no data in its column, EXPEDIENTE row 7 (b.pdf) becomes a dir1 file, read from the
        ' store folder as expediente-anexo-idexp-7.
        Datos.Sql("UPDATE EXPEDIENTE SET ANEXODATOS = NULL")
        File.WriteAllText(Datos.Almacen("expediente-anexo-idexp-7"), "siete")
        ' Position 1, b.pdf, moves. Position 2, e.txt, fails because TRAM_Archivo_5 is missing.
        ' mantenerOrigen keeps the source file.
        Dim pagina As Pagina = New Pagina().Elegir("ddlOrigen", "dir1").Migrar(1, 2, mantenerOrigen:=True)
        Assert.Contains("<strong>Pos. 1:</strong> OK.", pagina.Html)
        Assert.Contains("<strong>Pos. 2:</strong> No se encontró el fichero de origen. Ruta: ""C:\almacen\TRAM_Archivo_5"".", pagina.Html)
        Assert.Equal("siete", Datos.DocumentoLivelink(Datos.Sql("SELECT CAST(ANEXODATOS AS TEXT) FROM EXPEDIENTE"), "b.pdf"))
        Assert.True(File.Exists(Datos.Almacen("expediente-anexo-idexp-7")))
        File.WriteAllText(Datos.Almacen("TRAM_Archivo_5"), "cinco")
        ' b.pdf has left the origin, so position 1 is now e.txt; without mantenerOrigen its file
        ' is deleted after the move.
        pagina.Migrar(1, 1)
        Assert.Equal("cinco", Datos.DocumentoLivelink(Datos.Sql("SELECT CAST(DATOS AS TEXT) FROM ARCHIVO WHERE ID = 5"), "e.txt"))
        Assert.False(File.Exists(Datos.Almacen("TRAM_Archivo_5")))
        Assert.Equal("b.pdf c.txt e.txt", String.Join(" ", pagina.Nombres("gvDestino")))
    End Sub

    <Fact>
    Public Sub MoverDesdeDir2ALivelink()
        ' A fourth, empty field still passes EsIdValido. The folder has no trailing backslash, yet
        ' the file expediente\7_b.pdf is found.
        Datos.Sql("UPDATE EXPEDIENTE SET ANEXODATOS = CAST('FICHERO_V2|expediente|7_b.pdf|' AS BLOB)")
        File.WriteAllText(Datos.Almacen("expediente\7_b.pdf"), "siete")
        File.WriteAllText(Datos.Almacen("ARCHIVO\Datos\4_d.txt"), "cuatro")
        Dim pagina As Pagina = New Pagina().Elegir("ddlOrigen", "dir2").Migrar(1, 1, mantenerOrigen:=True)
        Assert.Equal("siete", Datos.DocumentoLivelink(Datos.Sql("SELECT CAST(ANEXODATOS AS TEXT) FROM EXPEDIENTE"), "b.pdf"))
        Assert.True(File.Exists(Datos.Almacen("expediente\7_b.pdf")))
        pagina.Migrar(1, 1)
        Assert.Equal("cuatro", Datos.DocumentoLivelink(Datos.Sql("SELECT CAST(DATOS AS TEXT) FROM ARCHIVO WHERE ID = 4"), "d.txt"))
        Assert.False(File.Exists(Datos.Almacen("ARCHIVO\Datos\4_d.txt")))
        Assert.Equal("b.pdf c.txt d.txt", String.Join(" ", pagina.Nombres("gvDestino")))
        ' Both dir2 rows have moved, so the origin lists none.
        Assert.Empty(pagina.Nombres("gvOrigen"))
    End Sub

    <Fact>
    Public Sub UnaReferenciaV2SinCarpetaRelativaOSinFicheroSeAnota()
        ' Row 4 names an absolute folder; the EXPEDIENTE row names a relative folder with no such
        ' file in it.
        Datos.Sql("UPDATE ARCHIVO SET DATOS = CAST('FICHERO_V2|D:\otra|4_d.txt' AS BLOB) WHERE ID = 4;" _
                  & "UPDATE EXPEDIENTE SET ANEXODATOS = CAST('FICHERO_V2|sub|falta.pdf' AS BLOB)")
        Dim pagina As Pagina = New Pagina().Elegir("ddlOrigen", "dir2").Migrar(1, 2)
        ' Position 1 is the EXPEDIENTE row, whose path joins the store setting C:\almacen with sub
        ' and falta.pdf. Row 4's folder is shown with a backslash added.
        Assert.Contains("<strong>Pos. 1:</strong> No se encontró el fichero de origen. Ruta: ""C:\almacen\sub\falta.pdf"".", pagina.Html)
        Assert.Contains("<strong>Pos. 2:</strong> La ruta de la carpeta referenciada en BD no es relativa. Ruta: ""D:\otra\"".", pagina.Html)
    End Sub

    ''' <summary>
    ''' The folder V1 must be an absolute Windows path; the page stops with the setting's value.
    ''' The host restarts on each change of Web.config, so each change is awaited.
    ''' </summary>
    <Fact>
    Public Sub UnaRutaV1NoAbsolutaSeInforma()
        ' Web.config lies one folder up from Datos.Carpeta, under src.
        Dim configuracion As String = Path.Combine(Datos.Carpeta, "..", "src", "Web.config")
        Dim original As String = File.ReadAllText(configuracion)
        Try
            ' Turns the store setting into the relative path almacen; the error names it with a
            ' backslash added.
            File.WriteAllText(configuracion, original.Replace("value=""C:\almacen""", "value=""almacen"""))
            _esperar("no es válida. Clave: ""CONFIG_FILE_STORAGE_RUTA"". Ruta: ""almacen\""")
        Finally
            ' Restoring the file and waiting for the usual not-found message leave the host
            ' restarted with the original setting for the tests that follow.
            File.WriteAllText(configuracion, original)
            _esperar("No se encontró el fichero de origen. Ruta: ""C:\almacen\TRAM_Archivo_5""")
        End Try
    End Sub

    ''' <summary>
    ''' Moves the first file of folder V1 until the page, or its error page, shows texto, for at
    ''' most 30 seconds.
    ''' </summary>
    Private Shared Sub _esperar(ByVal texto As String)
        ' One second first, then up to 60 tries 500 ms apart, for at most 1 + 60 × 0.5 = 31
        ' seconds.
        Dim html As String = String.Empty
        Threading.Thread.Sleep(1000)
        For intento As Int32 = 1 To 60
            Try
                html = New Pagina().Elegir("ddlOrigen", "dir1").Migrar(1, 1).Html
            Catch ex As WebException When ex.Response IsNot Nothing
                ' An error page comes back as a WebException with a response; its body is
                ' HTML-decoded so that texto matches unescaped.
                html = WebUtility.HtmlDecode(New StreamReader(ex.Response.GetResponseStream()).ReadToEnd())
            End Try
            If html.Contains(texto) Then Return
            Threading.Thread.Sleep(500)
        Next
        ' Reached only when no try matched, so the failure shows the last HTML read.
        Assert.Contains(texto, html)
    End Sub

    <Theory>
    <InlineData("todos", True, True)>
    <InlineData("errores", True, False)>
    <InlineData("éxitos", False, True)>
    <InlineData("ninguno", False, False)>
    Public Sub ElFiltroDelLogDecideQueSeMuestra(ByVal filtro As String, ByVal errores As Boolean, ByVal exitos As Boolean)
        ' Positions 3 and 4 of a, b, d, e are d.txt, which moves, and e.txt, which fails for
        ' having no bytes; the filter decides which of the two lines shows.
        Dim pagina As Pagina = New Pagina().Enviar("ddlTipoLog", filtro).Migrar(3, 2)
        Assert.Equal(exitos, pagina.Html.Contains("<span class=""verde""><strong>Pos. 3:</strong> OK.</span>"))
        Assert.Equal(errores, pagina.Html.Contains("<span class=""rojo""><strong>Pos. 4:</strong> No se puede migrar"))
    End Sub

    <Fact>
    Public Sub NumerosNoValidosSeAnotanYNoSeMueveNada()
        ' Zero files is refused before any move.
        Dim pagina As Pagina = New Pagina().Enviar("txtNumAMover", "0", "btnMigrar", "Migrar")
        Assert.Contains("N&uacute;mero de ficheros a mover no v&aacute;lido.", pagina.Html)
        pagina.Enviar("txtNumAMover", "1", "txtPosInicial", "x", "btnMigrar", "Migrar")
        Assert.Contains("Posici&oacute;n inicial no v&aacute;lida.", pagina.Html)
        ' 9 lies past the four origin rows, so it is refused like x.
        pagina.Enviar("txtPosInicial", "9", "btnMigrar", "Migrar")
        Assert.Contains("Posici&oacute;n inicial no v&aacute;lida.", pagina.Html)
        ' From position 4 only e.txt is listed, and it fails for having no bytes.
        pagina.Enviar("txtPosInicial", "4", "txtNumAMover", "3", "btnMigrar", "Migrar")
        Assert.Contains("<strong>Pos. 4:</strong> No se puede migrar el fichero porque no tiene contenido binario.", pagina.Html)
        pagina.Enviar("txtPosInicial", "1", "txtTimeout", "x", "btnMigrar", "Migrar")
        Assert.Contains("El valor de timeout no es un entero v&aacute;lido.", pagina.Html)
        ' Row 1 still holds its bytes, so none of these submissions moved a.txt.
        Assert.Equal("uno", Datos.Sql("SELECT CAST(DATOS AS TEXT) FROM ARCHIVO WHERE ID = 1"))
    End Sub

End Class
