Imports norbeno.Datos

Namespace norbeno.Interfaces
    ''' <summary>
    ''' Remoting service that clients reach through Rutinas.ObtieneObjetoServicioNR. Errors come back
    ''' in ex instead of being thrown.
    ''' </summary>
    Public Interface IServicioNR
        Function IniciaSesion(Usuario As String, Contraseña As String, ByRef idGrupoBD As Integer, ByRef ex As Exception) As DatosSesionCliente
        Function ObtieneDatosConexionCliente(Dcc As DatosConfiguracionCliente, idGrupoBD As Integer, ByRef ex As Exception) As DatosConexionCliente
    End Interface
End Namespace
