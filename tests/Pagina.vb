' The tests share one database and one host, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The page as a browser holds it: its last HTML, posted back with its form's fields.
''' </summary>
Public Class Pagina

    Public Const URL As String = "http://127.0.0.1:8080/AspxMigradorFicheros.aspx"

    Public Html As String
    ReadOnly _usuario As String

    ''' <summary>
    ''' Opens the page signed in as usuario, whose password is its name.
    ''' </summary>
    Public Sub New(Optional ByVal usuario As String = "admin")
        _usuario = usuario
        Html = _pedir(Nothing)
    End Sub

    Private Function _pedir(ByVal campos As NameValueCollection) As String
        Using cliente As New WebClient
            cliente.Encoding = Encoding.UTF8
            If _usuario IsNot Nothing Then cliente.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_usuario & ":" & _usuario))
            If campos Is Nothing Then Return cliente.DownloadString(URL)
            Return Encoding.UTF8.GetString(cliente.UploadValues(URL, campos))
        End Using
    End Function

    ''' <summary>
    ''' Posts the form back with its text, hidden, checked and selected fields, changed by the
    ''' pairs of cambios (name, value; a value of Nothing leaves the field out).
    ''' </summary>
    Public Function Enviar(ByVal ParamArray cambios() As String) As Pagina
        Dim campos As New NameValueCollection
        For Each entrada As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim atributos As String = entrada.Groups(1).Value
            Dim nombre As String = Regex.Match(atributos, "name=""([^""]*)""").Groups(1).Value
            Dim valor As String = WebUtility.HtmlDecode(Regex.Match(atributos, "value=""([^""]*)""").Groups(1).Value)
            If Regex.IsMatch(atributos, "type=""(hidden|text)""") Then campos(nombre) = valor
            If atributos.Contains("checked=""checked""") Then campos(nombre) = "on"
        Next
        For Each lista As Match In Regex.Matches(Html, "<select name=""(\w+)"".*?</select>", RegexOptions.Singleline)
            campos(lista.Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(lista.Value, "selected=""selected"" value=""([^""]*)""").Groups(1).Value)
        Next
        For i As Int32 = 0 To cambios.Length - 1 Step 2
            campos.Remove(cambios(i))
            If cambios(i + 1) IsNot Nothing Then campos(cambios(i)) = cambios(i + 1)
        Next
        Html = _pedir(campos)
        Return Me
    End Function

    ''' <summary>
    ''' Chooses an origin or destination as its dropdown's change does.
    ''' </summary>
    Public Function Elegir(ByVal lista As String, ByVal valor As String) As Pagina
        Return Enviar(lista, valor, "__EVENTTARGET", lista)
    End Function

    Public Function Migrar(ByVal posInicial As Int32, ByVal numAMover As Int32, Optional ByVal mantenerOrigen As Boolean = False) As Pagina
        Return Enviar("txtPosInicial", posInicial.ToString, "txtNumAMover", numAMover.ToString, "chkMantenerOrigen", If(mantenerOrigen, "on", Nothing), "btnMigrar", "Migrar")
    End Function

    ''' <summary>
    ''' The names of the rows the grid shows, in order.
    ''' </summary>
    Public Function Nombres(ByVal grid As String) As String()
        Dim tabla As String = Regex.Match(Html, "id=""" & grid & """.*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(tabla, "<tr>\s*<td>\d+</td><td>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Public Function Texto(ByVal id As String) As String
        Return Regex.Match(Html, "<span id=""" & id & """>([^<]*)</span>").Groups(1).Value
    End Function

End Class

''' <summary>
''' The host's data: its database and its working folder, where a storage path such as
''' C:\almacen\x is one file name.
''' </summary>
Public Module Datos

    Public ReadOnly Carpeta As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "datos"))

    ''' <summary>
    ''' Runs sql in sqlite3 on the database and returns what it prints.
    ''' </summary>
    Public Function Sql(ByVal texto As String) As String
        Dim inicio As New ProcessStartInfo("sqlite3", Path.Combine(Carpeta, "plan.db")) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using proceso As Process = Process.Start(inicio)
            proceso.StandardInput.Write(texto)
            proceso.StandardInput.Close()
            Dim salida As String = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida.Trim()
        End Using
    End Function

    Public Function Almacen(ByVal nombre As String) As String
        Return Path.Combine(Carpeta, "C:\almacen\" & nombre)
    End Function

    ''' <summary>
    ''' The document that the Livelink stand-in stored for the reference in a row.
    ''' </summary>
    Public Function DocumentoLivelink(ByVal referencia As String, ByVal nombre As String) As String
        Return File.ReadAllText(Path.Combine(Carpeta, "livelink", referencia.Split("|"c)(1), nombre))
    End Function

    ''' <summary>
    ''' ARCHIVO and one catalog table (its names in lower case, its table found as the annex
    ''' because its original table lacks the columns), one catalog entry whose table is missing,
    ''' and the rows: a.txt, b.pdf (the catalog's) with bytes, c.txt moved to Livelink, d.txt
    ''' moved to folder V2, e.txt without bytes.
    ''' </summary>
    Public Sub Preparar(Optional ByVal mas As String = "")
        For Each fichero As String In Directory.GetFiles(Carpeta)
            If Path.GetFileName(fichero).StartsWith("C:\almacen\") Then File.Delete(fichero)
        Next
        Sql("DELETE FROM ARCHIVO; DELETE FROM CATALOGFORMULARIODESIGNER; DELETE FROM CATALOGFORMULARIODESIGNERTABLAANEXA;" _
            & "DROP TABLE IF EXISTS EXPEDIENTE; DROP TABLE IF EXISTS ORIGINAL;" _
            & "CREATE TABLE EXPEDIENTE (IDEXP INTEGER PRIMARY KEY, ANEXO VARCHAR(255), ANEXODATOS IMAGE); CREATE TABLE ORIGINAL (ID INTEGER);" _
            & "INSERT INTO CATALOGFORMULARIODESIGNER VALUES ('F1', 'anexo', 105), ('F2', 'ANEXO', 105), ('F3', 'ANEXO', 1);" _
            & "INSERT INTO CATALOGFORMULARIODESIGNERTABLAANEXA VALUES ('F1', 'expediente', 'ORIGINAL', 'idexp'), ('F2', 'NOEXISTE', NULL, 'IDEXP');" _
            & "INSERT INTO EXPEDIENTE VALUES (7, 'b.pdf', CAST('dos' AS BLOB));" _
            & "INSERT INTO ARCHIVO VALUES (1, 'a.txt', CAST('uno' AS BLOB)), (3, 'c.txt', CAST('LIVELINK|5' AS BLOB))," _
            & "(4, 'd.txt', CAST('FICHERO_V2|ARCHIVO\Datos\|4_d.txt' AS BLOB)), (5, 'e.txt', NULL);" & mas)
    End Sub

End Module
