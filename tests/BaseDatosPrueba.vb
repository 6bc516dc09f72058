Imports MySql.Data.MySqlClient
Imports norbeno
Imports norbeno.Datos

' The tests share one database, the machine's temporary folder and Windows Forms: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' own database on the MariaDB of this machine (127.0.0.1, user norbeno, created by
''' .ci/run), built once from src/Datos/esquema.sql with the rows below, and the server's
''' configuration files that point at it.
''' </summary>
Public Module BaseDatosPrueba
    ''' <summary>
    ''' The schema is dropped and created again on each test run, so earlier runs leave nothing
    ''' behind.
    ''' </summary>
    Public Const Esquema As String = "norbeno_pruebas"
    ''' <summary>
    ''' Prepara also copies the server file under CommonApplicationData\NorbenoPruebas\Servidor.
    ''' IniciaSesionSinServicio, given only this name, still logs the test user in.
    ''' </summary>
    Public Const Aplicacion As String = "NorbenoPruebas"
    ''' <summary>
    ''' Prepara runs once per test run, on the first read of FicheroServidor. If it throws, Lazy
    ''' keeps the exception and every later read throws it again.
    ''' </summary>
    Private ReadOnly Preparada As New Lazy(Of String)(AddressOf Prepara)

    ''' <summary>The server's configuration file (DatosConfiguracionServicio).</summary>
    Public ReadOnly Property FicheroServidor As String
        Get
            Return Preparada.Value
        End Get
    End Property

    Public Function BaseDatos() As BBDD
        Return New BBDD With {.Servidor = "127.0.0.1", .Puerto = 3306, .Usuario = "norbeno", .Password = "norbeno", .DataBase = Esquema}
    End Function

    Private Function Prepara() As String
        Using cn As New MySqlConnection("Server=127.0.0.1;Port=3306;User ID=norbeno;Password=norbeno")
            cn.Open()
            ' Each value is added as an unnamed parameter, in the order of the ? marks in Sql.
            Dim Ejecuta = Sub(Sql As String, Valores As Object())
                              Using cmd As New MySqlCommand(Sql, cn)
                                  For Each v In Valores
                                      cmd.Parameters.Add(New MySqlParameter() With {.Value = v})
                                  Next
                                  cmd.ExecuteNonQuery()
                              End Using
                          End Sub
            ' The USE makes the schema script and the inserts below act on Esquema over this same
            ' connection.
            Ejecuta("DROP DATABASE IF EXISTS " & Esquema & "; CREATE DATABASE " & Esquema & "; USE " & Esquema, {})
            ' esquema.sql is read from the test output folder, so it has to be copied there.
            Dim script As New MySqlScript(cn, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "esquema.sql")))
            script.Execute()
            ' User group 1 maps to menu group 10, which is what ana, in group 1, gets as
            ' idGrupoMenu.
            Ejecuta("INSERT INTO GruposUsuarios VALUES (1, 10), (2, 20)", {})
            Ejecuta("INSERT INTO grupobd VALUES (1), (2)", {})
            ' MySQL's SHA1 gives the same lower-case hex as crypt.SHA1("GarsaNor.clave"), so
            ' logins hashed in .NET match.
            Ejecuta("INSERT INTO Usuarios (Usuario, SHA1passwd, idGrupo, idGrupobd) VALUES (?, SHA1(?), 1, 2)", {"ana", "GarsaNor.clave"})
            Dim Conexion = "INSERT INTO conexionesbd (idgrupobd, Usuario, Password, Esquema, ServidorLocal, PuertoLocal, ServidorRemoto, PuertoRemoto) VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
            Ejecuta(Conexion, {1, "norbeno", "norbeno", Esquema, "127.0.0.1", 3306, "localhost", 3306})
            Ejecuta(Conexion, {2, "norbeno", "norbeno", Esquema, "127.0.0.1", 3306, "localhost", 3306})
            ' Only this row has distinct local and remote addresses, so the tests can tell Local
            ' (servidor-local:3307) from Remoto (servidor-remoto:3308).
            Ejecuta(Conexion, {2, "contable", "secreto", "contabilidad", "servidor-local", 3307, "servidor-remoto", 3308})
            Dim Menu = "INSERT INTO menus (idMenus, idGrupoMenu, idMenuPadre, Orden, Texto, Accion, Ayuda) VALUES (?, ?, ?, ?, ?, ?, ?)"
            ' Menus sort by Orden, not id: Ventas (1) comes before Archivo (2), and under Ventas,
            ' Clientes (1) comes before Facturas (2).
            Ejecuta(Menu, {1, 10, Nothing, 2, "Archivo", Nothing, Nothing})
            Ejecuta(Menu, {2, 10, Nothing, 1, "Ventas", Nothing, Nothing})
            Ejecuta(Menu, {3, Nothing, 2, 2, "Facturas", "frmFacturas", "Facturas emitidas"})
            Ejecuta(Menu, {4, Nothing, 2, 1, "Clientes", "frmClientes", "Fichero de clientes"})
            Ejecuta(Menu, {5, Nothing, 4, 1, "Nuevo cliente", "frmNuevoCliente", Nothing})
            ' This row is in group 20 only, so ana must never see it.
            Ejecuta(Menu, {6, 20, Nothing, 1, "Otro grupo", Nothing, Nothing})
        End Using
        Dim Configuracion As New DatosConfiguracionServicio
        Configuracion.BasesDatos.Add(BaseDatos())
        ' A new random folder means the returned path is never one left from an earlier run.
        Dim Fichero As String = Path.Combine(Utilidades.ObtieneDirectorioAleatorio(), "ServidorConfig.xml")
        Utilidades.serializar(Configuracion, Fichero)
        Dim Generico As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Aplicacion, "Servidor")
        Directory.CreateDirectory(Generico)
        ' True overwrites a copy left by an earlier run. This step needs write access to
        ' CommonApplicationData.
        File.Copy(Fichero, Path.Combine(Generico, "ServidorConfig.xml"), True)
        Return Fichero
    End Function
End Module
