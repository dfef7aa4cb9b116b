''' <summary>
''' Opening the page and listing the files of each pair.
''' </summary>
Public Class ListadoTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Datos.Preparar runs before every one.
    ''' </summary>
    Public Sub New()
        Datos.Preparar()
    End Sub

    <Fact>
    Public Sub AbrirLaPaginaLlenaLasListasYLosListados()
        Dim pagina As New Pagina()
        ' The origin list offers bd, dir1 and dir2, and the destination list offers livelink and
        ' dir2; a new page selects bd and livelink.
        Assert.Matches("<option selected=""selected"" value=""bd"">Base de datos</option>\s*<option value=""dir1"">Directorio V1</option>\s*<option value=""dir2"">Directorio V2</option>", pagina.Html)
        Assert.Matches("<option selected=""selected"" value=""livelink"">Livelink</option>\s*<option value=""dir2"">Directorio V2</option>", pagina.Html)
        ' 4 counts a.txt, b.pdf, d.txt and e.txt, the bd-livelink origin of the theory below
        ' without its x.txt and y.txt rows; c.txt is the one Livelink row.
        Assert.Equal("Hay 4 ficheros en Base de datos.", pagina.Texto("lblOrigen"))
        Assert.Equal("Hay 1 fichero en Livelink.", pagina.Texto("lblDestino"))
    End Sub

    <Fact>
    Public Sub SinSerSuperadministradorNoSeCargaNadaYSinSesionNoHayPagina()
        ' A user who is not a superadministrator gets no bd option, and refreshing the origin
        ' lists no row.
        Dim pagina As New Pagina("usuario")
        Assert.DoesNotContain("value=""bd""", pagina.Html)
        Assert.Empty(pagina.Enviar("btnOrigenRefrescar", "Refrescar").Nombres("gvOrigen"))
        ' With no user, REMOTE_USER is empty, so PrepararPagina_ ends the request with 401, which
        ' reaches the test as a WebException.
        Dim sinSesion As WebException = Assert.Throws(Of WebException)(Function() New Pagina(Nothing))
        Assert.Equal(HttpStatusCode.Unauthorized, CType(sinSesion.Response, HttpWebResponse).StatusCode)
    End Sub

    ''' <summary>
    ''' Which rows each pair lists in its origin and its destination. x.txt and y.txt look like
    ''' references but are neither kind: a V2 reference with too few fields and a Livelink one
    ''' whose number is not one.
    ''' </summary>
    <Theory>
    <InlineData("bd", "livelink", "a.txt b.pdf d.txt e.txt x.txt y.txt", "c.txt")>
    <InlineData("bd", "dir2", "a.txt b.pdf c.txt e.txt x.txt y.txt", "d.txt")>
    <InlineData("dir1", "livelink", "e.txt", "c.txt")>
    <InlineData("dir2", "livelink", "d.txt", "c.txt")>
    Public Sub CadaParListaSusFilas(ByVal origen As String, ByVal destino As String, ByVal enOrigen As String, ByVal enDestino As String)
        ' Row 8 splits into two fields where the V2 EsIdValido needs three, and row 9's number
        ' fails ^LIVELINK\|\d+$. Neither is a reference, so both list under bd.
        Datos.Preparar("INSERT INTO ARCHIVO VALUES (8, 'x.txt', CAST('FICHERO_V2|x' AS BLOB)), (9, 'y.txt', CAST('LIVELINK|9x' AS BLOB));")
        Dim pagina As Pagina = New Pagina().Elegir("ddlDestino", destino).Elegir("ddlOrigen", origen)
        ' By these rows, bd lists each row that holds no reference of the destination's kind:
        ' d.txt (V2) shows beside livelink, and c.txt (Livelink) shows beside dir2.
        Assert.Equal(enOrigen, String.Join(" ", pagina.Nombres("gvOrigen")))
        Assert.Equal(enDestino, String.Join(" ", pagina.Nombres("gvDestino")))
    End Sub

    <Fact>
    Public Sub UnaCarpetaNoSeMueveADir2()
        ' Picking dir2 as destination while dir1 is the origin sends the origin back to bd with an
        ' alert. Picking dir2 as origin while dir2 is the destination sends the destination back
        ' to livelink.
        Dim pagina As Pagina = New Pagina().Elegir("ddlOrigen", "dir1").Elegir("ddlDestino", "dir2")
        Assert.Contains("<option selected=""selected"" value=""bd"">", pagina.Html)
        Assert.Contains("alert('Se cambia el origen", pagina.Html)
        Assert.Equal("Hay 4 ficheros en Base de datos.", pagina.Texto("lblOrigen"))
        pagina.Elegir("ddlOrigen", "dir2")
        Assert.Contains("<option selected=""selected"" value=""livelink"">", pagina.Html)
        Assert.Contains("alert('Se cambia el destino", pagina.Html)
        Assert.Equal(New String() {"d.txt"}, pagina.Nombres("gvOrigen"))
    End Sub

    <Fact>
    Public Sub RefrescarAplicaElTamanoDePaginaYLosListadosPaginan()
        ' A page size of 0 still shows one row per page. The origin lists a, b, d, e, so page 1
        ' holds a.txt and page 3 holds d.txt.
        Dim pagina As Pagina = New Pagina().Enviar("txtBdNumFilasPagina", "0", "btnOrigenRefrescar", "Refrescar")
        Assert.Equal(New String() {"a.txt"}, pagina.Nombres("gvOrigen"))
        pagina.Enviar("__EVENTTARGET", "gvOrigen", "__EVENTARGUMENT", "Page$3")
        Assert.Equal(New String() {"d.txt"}, pagina.Nombres("gvOrigen"))
        ' Row 1 now holds a Livelink reference, so the destination lists a.txt and c.txt, one per
        ' page.
        Datos.Sql("UPDATE ARCHIVO SET DATOS = CAST('LIVELINK|6' AS BLOB) WHERE ID = 1")
        pagina.Enviar("txtLlNumFilasPagina", "1", "btnDestinoRefrescar", "Refrescar")
        Assert.Equal(New String() {"a.txt"}, pagina.Nombres("gvDestino"))
        pagina.Enviar("__EVENTTARGET", "gvDestino", "__EVENTARGUMENT", "Page$2")
        Assert.Equal(New String() {"c.txt"}, pagina.Nombres("gvDestino"))
    End Sub

    <Fact>
    Public Sub DescartarFicherosNulosQuitaLasFilasSinBytes()
        ' With the box checked, e.txt (row 5), whose data column holds no bytes, drops out.
        Dim pagina As Pagina = New Pagina().Enviar("chkDescartarFicherosNulos", "on", "btnOrigenRefrescar", "Refrescar")
        Assert.Equal("a.txt b.pdf d.txt", String.Join(" ", pagina.Nombres("gvOrigen")))
        ' Row 5 now has an empty name and is still not listed once the box is sent empty.
        Datos.Sql("UPDATE ARCHIVO SET NOMBRE = '' WHERE ID = 5")
        pagina.Enviar("chkDescartarFicherosNulos", Nothing, "btnOrigenRefrescar", "Refrescar")
        Assert.Equal("a.txt b.pdf d.txt", String.Join(" ", pagina.Nombres("gvOrigen")))
    End Sub

    <Fact>
    Public Sub UnTamanoDePaginaOUnTimeoutNoValidoSeAnotaEnElLog()
        ' Each bad number is logged, HTML-encoded, without stopping the page; the timeout is also
        ' checked on a change of origin.
        Dim pagina As Pagina = New Pagina().Enviar("txtBdNumFilasPagina", "x", "btnOrigenRefrescar", "Refrescar")
        Assert.Contains("El tama&ntilde;o de p&aacute;gina del listado de ficheros en origen no es un entero v&aacute;lido.", pagina.Html)
        pagina.Enviar("txtLlNumFilasPagina", "x", "btnDestinoRefrescar", "Refrescar")
        Assert.Contains("El tama&ntilde;o de p&aacute;gina del listado de ficheros en destino no es un entero v&aacute;lido.", pagina.Html)
        pagina.Enviar("txtTimeout", "x", "ddlOrigen", "dir2", "__EVENTTARGET", "ddlOrigen")
        Assert.Contains("El valor de timeout no es un entero v&aacute;lido.", pagina.Html)
    End Sub

End Class
