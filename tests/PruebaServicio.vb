Imports System.Net
Imports norbeno
Imports norbeno.Datos
Imports norbeno.Enumeraciones

Public Class PruebaServicio
    <Fact>
    Sub SesionYConexionAtraviesanElServicio()
        ' Port 0 yields a free port, and the listener is stopped so that the service can bind that
        ' port.
        Dim Libre As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Libre.Start()
        Dim Puerto As Integer = CType(Libre.LocalEndpoint, IPEndPoint).Port
        Libre.Stop()
        Ejemplo.ServicioEjemplo.FicheroConfiguracion = FicheroServidor
        Rutinas.IniciaServicioNR(Puerto, "ServicioPrueba", GetType(Ejemplo.ServicioEjemplo))

        Dim Dcc As New DatosConfiguracionCliente With {
            .ServidorActivo = New Servidor With {.Servidor = "127.0.0.1", .Puerto = Puerto, .Localizacion = LocalizacionesEnum.Local},
            .ConstantesCliente = New ConstantesCliente With {.NombreServicio = "ServicioPrueba"}}
        Dim sr As Interfaces.IServicioNR = Nothing
        ' Fills sr with a remoting proxy to the service and returns the connection data; the
        ' databases come in the order of the configuration.
        Dim Conexion As DatosConexionCliente = Rutinas.ObtieneDatConexCliente(Dcc, sr, 2)
        Assert.True(Runtime.Remoting.RemotingServices.IsTransparentProxy(sr))
        Assert.Equal({"norbeno_pruebas", "contabilidad"}, Conexion.BasesDatos.Select(Function(b) b.DataBase))

        ' Logging in through Rutinas returns the session, and the direct call below returns the
        ' database group through its ByRef argument.
        Dim Sesion As DatosSesionCliente = Rutinas.IniciaSesion(sr, "ana", "clave", 0)
        Assert.Equal(10, Sesion.idGrupoMenu)
        Dim idGrupoBD As Integer
        Dim ex As Exception = Nothing
        sr.IniciaSesion("ana", "clave", idGrupoBD, ex)
        Assert.Equal(2, idGrupoBD)
        ' A wrong password, sent through a new proxy for the same port and service name, ends in
        ' an Exception with this message.
        Dim Mala = Assert.Throws(Of Exception)(Function() Rutinas.IniciaSesion(Rutinas.ObtieneObjetoServicioNR("127.0.0.1", Puerto, "ServicioPrueba"), "ana", "otra", 0))
        Assert.Equal("Usuario no válido", Mala.Message)
    End Sub
End Class
