Imports norbeno.Interfaces

Namespace Ejemplo
    ''' <summary>
    ''' The Remoting service: logs in and hands out the connection data with the server's
    ''' configuration file. Errors go back in ex.
    ''' </summary>
    Public Class ServicioEjemplo
        Inherits MarshalByRefObject
        Implements IServicioNR

        ''' <summary>
        ''' Shared, so every instance of the service reads the one path that Main sets from its
        ''' third argument before the service starts.
        ''' </summary>
        Public Shared FicheroConfiguracion As String

        Public Function IniciaSesion(Usuario As String, Contraseña As String, ByRef idGrupoBD As Integer, ByRef ex As Exception) As DatosSesionCliente Implements IServicioNR.IniciaSesion
            Try
                ' Rutinas gets the hex SHA-1 of "GarsaNor." plus the password, the same form the
                ' tests store with MySQL's SHA1(), so "clave" matches the stored hash.
                Return Rutinas.IniciarSesion(FicheroConfiguracion, Usuario, crypt.SHA1("GarsaNor." & Contraseña), idGrupoBD, "")
            Catch ex2 As Exception
                ' The client gets Nothing back and must look at ex.
                ex = ex2
                Return Nothing
            End Try
        End Function

        Public Function ObtieneDatosConexionCliente(Dcc As DatosConfiguracionCliente, idGrupoBD As Integer, ByRef ex As Exception) As DatosConexionCliente Implements IServicioNR.ObtieneDatosConexionCliente
            Try
                ' Dcc gives only the service name and the active server's location; the location
                ' picks each connection's local or remote address.
                Return Rutinas.ObtieneDatosConexionCliente(FicheroConfiguracion, Dcc.ConstantesCliente.NombreServicio, Dcc.ServidorActivo.Localizacion, idGrupoBD, "")
            Catch ex2 As Exception
                ex = ex2
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
