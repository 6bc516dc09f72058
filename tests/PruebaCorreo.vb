Imports System.IO.Compression
Imports System.Net.Mail
Imports norbeno
Imports norbeno.Correo

Public Class PruebaCorreo
    ''' <summary>
    ''' Wraps the UTF-8 bytes of a text in a new MemoryStream whose position starts at 0, so the
    ''' whole content is read as an attachment body.
    ''' </summary>
    Private Shared Function Flujo(Texto As String) As IO.MemoryStream
        Return New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(Texto))
    End Function

    <Fact>
    Sub EnviaCorreoConAdjuntos()
        ' The random folder holds a real file, while NoExiste is never created; the assertions
        ' below show that a path to a missing file is dropped without an error.
        Dim Fichero As String = Path.Combine(Utilidades.ObtieneDirectorioAleatorio(), "informe.txt")
        File.WriteAllText(Fichero, "informe")
        Dim NoExiste As String = Fichero & ".no"
        ' The local SMTP server records every message it accepts, and Using stops it at the end
        ' even when an assertion fails.
        Using Servidor As New ServidorSmtpPrueba
            Dim p As Integer = Servidor.Puerto
            ' The To text is empty here, so delivery depends on the CC addresses, and the BCC
            ' address must appear in the envelope only.
            Funciones.EnviaCorreo("127.0.0.1", "yo@example.com", "", "Lista", "Cuerpo uno", New List(Of Attachment) From {New Attachment(Flujo("a"), "a.txt")},
                                  Nothing, "ana@example.com;luis@example.com", "oculto@example.com", Puerto:=p, ResponderA:="resp@example.com")
            ' Streams and file names are paired by position, so the first stream is sent under the
            ' first name.
            Funciones.EnviaCorreo("127.0.0.1", "yo@example.com", "ana@example.com;luis@example.com", "Flujos", "Cuerpo dos",
                                  New IO.MemoryStream() {Flujo("b")}, {"b.txt"}, "cc@example.com", Puerto:=p)
            ' The existing path is attached and the missing one is skipped, while the CC text
            ' holds two addresses split by a semicolon.
            Funciones.EnviaCorreo("127.0.0.1", "yo@example.com", "ana@example.com", "Rutas", "Cuerpo tres", New List(Of String) From {Fichero, NoExiste}, "cc1@example.com;cc2@example.com", Puerto:=p)
            Funciones.EnviaCorreo("127.0.0.1", "yo@example.com", New List(Of String) From {"ana@example.com", "luis@example.com"}, "Lista destinatarios", "Cuerpo cuatro",
                                  New List(Of String) From {Fichero}, Puerto:=p)
            ' The subject contains a line break, which reaches the server as a single space
            ' ("Array List").
            Funciones.EnviaCorreo("127.0.0.1", "yo@example.com", "ana@example.com", "Array" & Environment.NewLine & "List", "Cuerpo cinco", New ArrayList From {Fichero, NoExiste}, Puerto:=p)
            ' The trailing semicolon leaves an empty entry, and that entry adds no recipient.
            Funciones.EnviaCorreoHtml("127.0.0.1", "yo@example.com", "ana@example.com;", "Html", "<b>Cuerpo seis</b>", Nothing, Nothing, Puerto:=p, CuerpoenHTML:=True)
            ' The second attachment has no path, so its content comes from the two bytes in
            ' Fichero and its name comes from NombreFichero.
            Funciones.EnviaCorreoVariosAdjuntos("127.0.0.1", "yo@example.com", "ana@example.com", "Varios" & Environment.NewLine & "adjuntos", "Cuerpo siete", New List(Of FicheroAdjunto) From {
                New FicheroAdjunto With {.Ruta = Fichero, .NombreFichero = "renombrado.txt"},
                New FicheroAdjunto With {.Ruta = "", .NombreFichero = "bytes.txt", .Fichero = {65, 66}}}, "cc1@example.com;cc2@example.com", Puerto:=p)
            ' Each dictionary key is the name under which its stream is attached.
            Funciones.EnviarCorreoElectrónico("127.0.0.1", "yo@example.com", "ana@example.com", "Diccionario", "Cuerpo ocho",
                                              New Dictionary(Of String, IO.Stream) From {{"c.txt", Flujo("c")}}, bcc:="b1@example.com;b2@example.com", puerto:=p)

            Dim m = Servidor.Mensajes
            ' Messages arrive in call order, so m(i) belongs to the i-th call above.
            Assert.Equal({"Lista", "Flujos", "Rutas", "Lista destinatarios", "Array List", "Html", "Varios adjuntos", "Diccionario"}, m.Select(Function(x) x.Cabecera("Subject")))
            Assert.All(m, Sub(x) Assert.Equal("yo@example.com", x.Remitente))
            ' An empty To takes the CC addresses; BCC only reaches the envelope.
            Assert.Equal({"ana@example.com", "luis@example.com", "oculto@example.com"}, m(0).Destinatarios)
            Assert.Contains("<luis@example.com>", m(0).Cabecera("To"))
            Assert.Null(m(0).Cabecera("Cc"))
            Assert.Null(m(0).Cabecera("Bcc"))
            Assert.Contains("resp@example.com", m(0).Cabecera("Reply-To"))
            ' For Flujos, both To addresses and the CC address reach the envelope.
            Assert.Equal({"ana@example.com", "luis@example.com", "cc@example.com"}, m(1).Destinatarios)
            ' The list overload without CC sends only to the two list entries.
            Assert.Equal({"ana@example.com", "luis@example.com"}, m(3).Destinatarios)
            ' Semicolon lists and empty entries, as every overload takes them.
            Assert.Equal({"ana@example.com", "cc1@example.com", "cc2@example.com"}, m(2).Destinatarios)
            Assert.Equal({"ana@example.com"}, m(5).Destinatarios)
            Assert.Equal({"ana@example.com", "cc1@example.com", "cc2@example.com"}, m(6).Destinatarios)
            Assert.Equal({"ana@example.com", "b1@example.com", "b2@example.com"}, m(7).Destinatarios)
            ' Only TLS 1.2 is switched on for the process.
            Assert.Equal(Net.SecurityProtocolType.Tls12, Net.ServicePointManager.SecurityProtocol)
            Assert.Equal({"a.txt"}, m(0).Adjuntos())
            Assert.Equal({"b.txt"}, m(1).Adjuntos())
            Assert.Equal({"informe.txt"}, m(2).Adjuntos())
            Assert.Equal({"informe.txt"}, m(3).Adjuntos())
            Assert.Equal({"informe.txt"}, m(4).Adjuntos())
            ' With CuerpoenHTML set, the body is marked as text/html.
            Assert.Contains("text/html", m(5).Datos)
            ' Mono names a file attachment after its path, whatever ContentDisposition.FileName says.
            Assert.Equal({"informe.txt", "bytes.txt"}, m(6).Adjuntos())
            Assert.Equal({"c.txt"}, m(7).Adjuntos())
            ' Each body is found by a fragment of its own, because every body shares the word
            ' Cuerpo; the HTML body must arrive with its markup unchanged.
            Dim Cuerpos = {"uno", "dos", "tres", "cuatro", "cinco", "<b>Cuerpo seis</b>", "siete", "ocho"}
            For i = 0 To 7
                Assert.Contains(Cuerpos(i), m(i).Texto())
            Next

            ' An address that cannot be parsed makes the call throw a plain Exception that wraps
            ' the FormatException, and nothing is sent, so the count stays at 8.
            Dim ex = Assert.Throws(Of Exception)(Sub() Funciones.EnviaCorreo("127.0.0.1", "yo@example.com", "no es una dirección", "Mala", "x", New List(Of String), Puerto:=p))
            Assert.IsType(Of FormatException)(ex.InnerException)
            Assert.Equal(8, Servidor.Mensajes.Count)
        End Using
    End Sub

    <Fact>
    Sub EnviaPaginaHtmlComprimida()
        Dim Zip As New IO.MemoryStream
        ' The third argument leaves Zip open after the archive is disposed, so the finished ZIP
        ' can still be read for sending.
        Using Archivo As New ZipArchive(Zip, ZipArchiveMode.Create, True)
            Using w As New IO.StreamWriter(Archivo.CreateEntry("pagina_prueba.html").Open())
                ' The page refers to the image as cid:logo, and this must match the Content-ID
                ' given to the packed image.
                w.Write("<html><body>Hola <img src=""cid:logo""></body></html>")
            End Using
            Using w = Archivo.CreateEntry("imagenes/logo.png").Open()
                w.Write({137, 80, 78, 71}, 0, 4)
            End Using
        End Using
        ' Records the temporary folders that exist now, so the final check looks only at folders
        ' created by the send.
        Dim Antes = Directory.GetDirectories(Path.GetTempPath())
        Using Servidor As New ServidorSmtpPrueba
            ' A name ending in .html.zip turns the page inside the ZIP into the message body, with
            ' its image embedded as a related part instead of an attachment.
            Funciones.EnviaCorreoCompruebaHTML("127.0.0.1", "yo@example.com", "ana@example.com", "Pagina", "Texto plano", {Zip}, {"pagina.html.zip"}, Puerto:=Servidor.Puerto)
            ' A name ending only in .zip is sent as an ordinary attachment.
            Funciones.EnviaCorreoCompruebaHTML("127.0.0.1", "yo@example.com", "ana@example.com", "Adjunto", "Texto plano", {Flujo("x")}, {"otro.zip"}, Puerto:=Servidor.Puerto)
            Dim Pagina = Servidor.Mensajes(0)
            Assert.Contains("multipart/related", Pagina.Datos)
            ' Header names are compared without regard to case.
            Assert.Contains("Content-ID: <logo>", Pagina.Datos, StringComparison.OrdinalIgnoreCase)
            Assert.Contains("image/png", Pagina.Datos)
            Assert.Contains("cid:logo", Pagina.Texto())
            Assert.Empty(Pagina.Adjuntos())
            Assert.Equal({"otro.zip"}, Servidor.Mensajes(1).Adjuntos())
        End Using
        ' The folder the page was extracted to is gone.
        Assert.Empty(Directory.GetDirectories(Path.GetTempPath()).Except(Antes).Where(Function(d) File.Exists(Path.Combine(d, "pagina_prueba.html"))))
    End Sub

    <Fact>
    Sub EnviaUnMensajePorDestinatario()
        Using Servidor As New ServidorSmtpPrueba
            ' Sends one message for each list entry, and each message is addressed to that entry
            ' alone.
            Funciones.EnviaCorreoMultiplesDestinatarios("127.0.0.1", "yo@example.com", New List(Of String) From {"ana@example.com", "luis@example.com"},
                                                        "Aviso", "Cuerpo", Nothing, puerto:=Servidor.Puerto)
            Assert.Equal({"ana@example.com", "luis@example.com"}, Servidor.Mensajes.Select(Function(x) String.Join(",", x.Destinatarios)))
        End Using
    End Sub

    <Fact>
    Sub EnviaConTokenOAuth2()
        Using Servidor As New ServidorSmtpPrueba
            ' GetAwaiter().GetResult() blocks on the async send and rethrows its exception
            ' directly, not wrapped in an AggregateException.
            Dim Envia = Sub(Cliente As String, Puerto As Integer)
                            CorreoOAuth2.EnviaCorreoOffice365("127.0.0.1", Cliente, "inquilino", "secreto", "yo@example.com", "ana@example.com", "OAuth2", "Cuerpo",
                                                              Nothing, Nothing, Puerto:=Puerto, UsarSSL:=False).GetAwaiter().GetResult()
                        End Sub
            ' Makes two sends as cliente1 and one as cliente2, and the server records the token
            ' each send presents as its password.
            Envia("cliente1", Servidor.Puerto)
            Envia("cliente1", Servidor.Puerto)
            Envia("cliente2", Servidor.Puerto)
            Dim Tokens = Servidor.Mensajes.Select(Function(x) x.Contraseña).ToList()
            Assert.False(String.IsNullOrEmpty(Tokens(0)))
            ' The same client presents the same token again, while a different client presents a
            ' different token.
            Assert.Equal(Tokens(0), Tokens(1))
            Assert.NotEqual(Tokens(0), Tokens(2))
            Assert.Equal({"ana@example.com"}, Servidor.Mensajes(0).Destinatarios)
            ' Every message authenticates with the XOAUTH2 mechanism.
            Assert.All(Servidor.Mensajes, Sub(x) Assert.Equal("XOAUTH2", x.Mecanismo))
            ' The empty entries left by the doubled and trailing semicolons add no recipient, and
            ' both CC and BCC reach the envelope.
            CorreoOAuth2.EnviaCorreoOffice365("127.0.0.1", "cliente1", "inquilino", "secreto", "yo@example.com", "ana@example.com", "Copias", "Cuerpo",
                                              Nothing, Nothing, "copia@example.com;;", "oculto@example.com;", Puerto:=Servidor.Puerto, UsarSSL:=False).GetAwaiter().GetResult()
            Assert.Equal({"ana@example.com", "copia@example.com", "oculto@example.com"}, Servidor.Mensajes(3).Destinatarios)
            ' Binding to port 0 gets a free port from the system; stopping the listener right away
            ' leaves nothing listening there, so the connection is refused.
            Dim Cerrado As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            Cerrado.Start()
            Dim PuertoCerrado = CType(Cerrado.LocalEndpoint, Net.IPEndPoint).Port
            Cerrado.Stop()
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Envia("cliente1", PuertoCerrado))
            ' The failure is rethrown with this prefix added to its message.
            Assert.StartsWith("Error al enviar correo: ", ex.Message)
        End Using
    End Sub
End Class
