Imports System.Configuration
Imports System.Runtime.Serialization
Imports System.Text.Json

Namespace norbeno.Datos
<Serializable()>
<System.Runtime.Serialization.DataContract(IsReference:=True)>
Public Class BBDD

    ''' <summary>
    ''' Toma las bases de datos definidas en la configuración del ensamblado y toma la espeficada, almacena en unos nuevos objetos todos los datos necesarios y los devuelve en 
    ''' un texto JSON
    ''' </summary>
    ''' <returns>Devuelve un texto JSON con los datos de conexión de la bbdd especificada</returns>
    Public Shared Function ObtieneJSONBD(idBD As String, idUsuarioBD As String, idServidor As String, tipo As Enumeraciones.TipoBD) As String
        ' Configuration keys are built from the ids. For idBD "X", idUsuarioBD "U" and idServidor
        ' "1", they are "U", "XEsquema", "XPassU" and "XServ1".
        Dim BD As New BBDD()
        With BD
            .Usuario = ConfigurationManager.AppSettings(idUsuarioBD)
            ' A missing key yields Nothing, which VB compares equal to "", so it also throws. Only
            ' the user is checked; other missing keys serialize as null.
            If .Usuario = "" Then
                Throw New Exception("Usuario bd " & idUsuarioBD & " no encontrado en la configuracion")
            End If
            .DataBase = ConfigurationManager.AppSettings(idBD & "Esquema")
            .Password = ConfigurationManager.AppSettings(idBD & "Pass" & idUsuarioBD)
            .Servidor = ConfigurationManager.AppSettings(idBD & "Serv" & idServidor)
            .Tipo = tipo
        End With
        'convertir a JSON
        Return JsonSerializer.Serialize(BD, New JsonSerializerOptions() With {.IncludeFields = True})
    End Function

    Public Property Tipo As Enumeraciones.TipoBD
    Public Property Servidor As String
    Public Property DataBase As String
    Public Property Puerto As Integer
    Public Property Usuario As String
    Public Property Password As String
    Public Property Fichero As String
    ''' <summary>
    ''' Tiempo de espera de la conexión o ejecución de consultas 5 Minutos por defecto
    ''' </summary>
    ''' <returns></returns>
    Public Property SegundosTimeout As Integer = 300

    ''' <summary>
    ''' Utilizar un pool de conexiones
    ''' </summary>
    Public Property Pooling As Boolean

    Public Property SSL As Boolean

    ''' <summary>
    ''' Si SSL en True se puede especificar un certificado para la conexión
    ''' </summary>
    Public Property FicheroCertificado As String
    ''' <summary>
    ''' Permite indicar el password para el certificado cliente si este requiere contraseña para su acceso
    ''' </summary>
    ''' <returns></returns>
    Public Property PasswordCertificado As String
    Public Property id As String

    Public Shared Function GeneraConnectionStringMySQL(Servidor As String, Esquema As String, Usuario As String, Password As String, Puerto As Integer, SegundosTimeout As Integer) As String
        Dim csb As New MySql.Data.MySqlClient.MySqlConnectionStringBuilder With {
            .Server = Servidor, .Database = Esquema, .UserID = Usuario, .Password = Password, .Port = Puerto,
            .ConnectionTimeout = SegundosTimeout, .DefaultCommandTimeout = SegundosTimeout}
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' Runs the SQL with each value bound in order to its positional "?".
    ''' </summary>
    Public Shared Function ObtieneTablaMysql(Conexion As MySql.Data.MySqlClient.MySqlConnection, Sql As String, ParamArray Valores() As Object) As DataTable
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(Sql, Conexion)
            For Each Valor As Object In Valores
                cmd.Parameters.Add(New MySql.Data.MySqlClient.MySqlParameter() With {.Value = Valor})
            Next
            Dim dt As New DataTable
            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' The first row of the result, or Nothing when there is none.
    ''' </summary>
    Public Shared Function ObtienePrimeraFilaMysql(Conexion As MySql.Data.MySqlClient.MySqlConnection, Sql As String, ParamArray Valores() As Object) As DataRow
        Dim dt As DataTable = ObtieneTablaMysql(Conexion, Sql, Valores)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Public Shared Function ConectarTsl5EntityMySQL(Servidor As String, Esquema As String, Puerto As Integer, Usuario As String, Password As String, Modelo As String) As tsl5Model.tsl5Entities
        Return New tsl5Model.tsl5Entities(New MySql.Data.MySqlClient.MySqlConnection(GeneraConnectionStringMySQL(Servidor, Esquema, Usuario, Password, Puerto, 60)))
    End Function

    Public Shared Function ConectarTsl5EntitySQLServer(Servidor As String, Esquema As String, Usuario As String, Password As String, Modelo As String) As tsl5Model.tsl5Entities
        Dim csb As New SqlClient.SqlConnectionStringBuilder With {.DataSource = Servidor, .InitialCatalog = Esquema, .UserID = Usuario, .Password = Password}
        Return New tsl5Model.tsl5Entities(New SqlClient.SqlConnection(csb.ConnectionString))
    End Function

    Public Shared Function ConectarTsl5EntityLocalDB(Servidor As String, Fichero As String, Esquema As String, Modelo As String) As tsl5Model.tsl5Entities
        Dim csb As New SqlClient.SqlConnectionStringBuilder With {.DataSource = Servidor, .AttachDBFilename = Fichero, .InitialCatalog = Esquema, .IntegratedSecurity = True}
        Return New tsl5Model.tsl5Entities(New SqlClient.SqlConnection(csb.ConnectionString))
    End Function

End Class
End Namespace
