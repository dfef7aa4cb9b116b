' Stand-in for the Livelink document server: an HTTP server on the URL prefix given as its first
' argument (the site's setting LIVELINK_URL). Each POST is a new document: its body is stored as
' <folder>/<number>/<name>, the folder being the second argument and the name the query's
' "nombre", and the answer is the document's number.

Module ServidorLivelink

    Sub Main(ByVal args() As String)
        Dim carpeta As String = args(1)
        Directory.CreateDirectory(carpeta)
        Dim servidor As New HttpListener
        servidor.Prefixes.Add(args(0))
        servidor.Start()
        Do
            Dim contexto As HttpListenerContext = servidor.GetContext()
            Dim respuesta As Byte() = {}
            Try
                Dim numero As Int32 = Directory.GetDirectories(carpeta).Length + 1
                Dim nombre As String = Path.GetFileName(contexto.Request.QueryString("nombre"))
                Dim documento As String = Path.Combine(carpeta, numero.ToString)
                Directory.CreateDirectory(documento)
                Using fichero As FileStream = File.Create(Path.Combine(documento, If(String.IsNullOrEmpty(nombre), "documento", nombre)))
                    contexto.Request.InputStream.CopyTo(fichero)
                End Using
                respuesta = Encoding.UTF8.GetBytes(numero.ToString)
            Catch ex As Exception
                contexto.Response.StatusCode = 500
                respuesta = Encoding.UTF8.GetBytes(ex.Message)
            End Try
            contexto.Response.Close(respuesta, False)
        Loop
    End Sub

End Module
