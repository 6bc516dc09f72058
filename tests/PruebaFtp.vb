Imports norbeno
Imports norbeno.FTP

Public Class PruebaFtp
    ''' <summary>
    ''' Runs once in active mode and once in passive mode.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Sub EnviaFichero(Pasivo As Boolean)
        Dim Origen As String = Path.Combine(norbeno.Utilidades.ObtieneDirectorioAleatorio(), "origen.bin")
        ' 70000 bytes of a pattern that repeats every 251 bytes, so a block written at the wrong
        ' offset would not match the source.
        Dim Datos As Byte() = Enumerable.Range(0, 70000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(Origen, Datos)
        Using Servidor As New ServidorFtpPrueba
            FTP.Utilidades.EnviaFichero(Origen, "subida/datos.bin", New ServidorFTP("127.0.0.1", Servidor.Puerto, "anonymous", "prueba@example.com", Pasivo:=Pasivo))
            ' Only the final name ends up in the folder, with no other file left behind.
            Assert.Equal({"datos.bin"}, Directory.GetFiles(Servidor.Carpeta).Select(Function(f) Path.GetFileName(f)))
            Assert.Equal(Datos, File.ReadAllBytes(Path.Combine(Servidor.Carpeta, "datos.bin")))
        End Using
    End Sub

    <Fact>
    Sub EnviaFichero_LoginRechazado()
        Dim Origen As String = Path.Combine(norbeno.Utilidades.ObtieneDirectorioAleatorio(), "origen.txt")
        File.WriteAllText(Origen, "x")
        Using Servidor As New ServidorFtpPrueba
            ' The server accepts only anonymous logins, so "nadie" is refused; the failure comes
            ' as a TSException with code FTP_ERROR.DESCONOCIDO that wraps the WebException, and no
            ' file arrives.
            Dim ex = Assert.Throws(Of PKICOAATSE.TSException)(Sub() FTP.Utilidades.EnviaFichero(Origen, "subida/datos.txt", New ServidorFTP("127.0.0.1", Servidor.Puerto, "nadie", "clave", Pasivo:=True)))
            Assert.Equal("FTP_ERROR.DESCONOCIDO", ex.Codigo)
            Assert.IsType(Of Net.WebException)(ex.InnerException)
            Assert.Empty(Directory.GetFiles(Servidor.Carpeta))
        End Using
    End Sub
End Class
