Imports norbeno.Enumeraciones

Namespace norbeno.Datos
    ''' <summary>
    ''' It is serializable so the service can hand it back by value to a Remoting client, as
    ''' ServicioEjemplo.IniciaSesion does.
    ''' </summary>
    <Serializable()>
    Public Class DatosSesionCliente
        Public Property IdSesion As Integer
        Public Property idUsuario As Integer
        ''' <summary>
        ''' This picks the menu rows shown. The tests' user is in group 1, gets 10, and sees Ventas
        ''' and Archivo but not the row of group 20.
        ''' </summary>
        Public Property idGrupoMenu As Integer
    End Class

    <Serializable()>
    Public Class DatosConexionCliente
        ''' <summary>
        ''' There is one entry per connection row of the database group, in the order the tests
        ''' inserted them, each with that row's user and password.
        ''' </summary>
        Public Property BasesDatos As New List(Of BBDD)
        ''' <summary>
        ''' Index in BasesDatos of the database that holds the menus.
        ''' </summary>
        Public Property NumeroBDConfiguracion As Integer
    End Class

    <Serializable()>
    Public Class ConstantesCliente
        Public Property NombreServicio As String
        Public Property RutaDatos As String
        Public Property RutaTmp As String
        Public Property RutaAplicacion As String
    End Class

    <Serializable()>
    Public Class Servidor
        Public Property Localizacion As LocalizacionesEnum
        Public Property Servidor As String
        Public Property Puerto As Integer
    End Class

    <Serializable()>
    Public Class DatosConfiguracionCliente
        Public Property ServidorActivo As Servidor
        Public Property ConstantesCliente As ConstantesCliente
        Public Property NombreEjecutable As String
    End Class

    ''' <summary>
    ''' The client's configuration file.
    ''' </summary>
    <Serializable()>
    Public Class DatosConfiguracionAplicacion
        Public Property ConstantesCliente As ConstantesCliente
        Public Property Servidores As New List(Of Servidor)
    End Class

    ''' <summary>
    ''' The server's configuration file (ServidorConfig.xml). BasesDatos(0) is the database holding
    ''' the users, groups, connections and menus.
    ''' </summary>
    <Serializable()>
    Public Class DatosConfiguracionServicio
        Public Property BasesDatos As New List(Of BBDD)

        ''' <summary>
        ''' This reads the XML that Utilidades.serializar writes. A missing file, or XML of another
        ''' type, throws.
        ''' </summary>
        Public Shared Function CargaConfiguracion(Fichero As String, dllProcesos As String) As DatosConfiguracionServicio
            Return Utilidades.DeserializaFichero(Fichero, GetType(DatosConfiguracionServicio))
        End Function
    End Class
End Namespace
