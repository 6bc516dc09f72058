Imports System.Xml
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Remoting
Imports norbeno.Interfaces
Imports norbeno.Datos
Imports norbeno.Enumeraciones
Imports System.Runtime.Remoting.Channels.Tcp

Namespace norbeno
''' <summary>
''' Shared helpers for a client/server application: hosting and locating a .NET Remoting service,
''' looking up users and database connection groups in MySQL, building the main menu from the
''' database, and running the client start-up sequence.
''' </summary>
Public Class Rutinas

    ''' <summary>
    ''' Publishes tipo as a remoting singleton. Every client request at the URI Nombre + ".soap" is
    ''' served by one shared instance, which ObtieneObjetoServicioNR addresses with the same suffix.
    ''' </summary>
    Public Shared Sub IniciaServicioNR(ByVal Puerto As Integer, ByVal Nombre As String, ByVal tipo As Type)
        Dim Propiedades As New Hashtable
        ' The "port" and "name" keys are the channel properties that TcpChannel reads from this
        ' dictionary to pick its listening port and channel name.
        Propiedades("port") = Puerto
        Propiedades("name") = Nombre
        Dim serverSinkProvider As New BinaryServerFormatterSinkProvider
        ' TypeFilterLevel.Low limits which types the binary formatter will deserialize from
        ' incoming calls.
        serverSinkProvider.TypeFilterLevel = TypeFilterLevel.Low
        Dim clientSinkProvider As New BinaryClientFormatterSinkProvider
        Dim chan As New TcpChannel(Propiedades, clientSinkProvider, serverSinkProvider)
        ' With URI "Norbeno" the service is exposed as "Norbeno.soap". Clients must append the
        ' same suffix or the lookup fails.
        RemotingConfiguration.RegisterWellKnownServiceType(tipo, Nombre + ".soap", WellKnownObjectMode.Singleton)
    End Sub
    Public Shared Function ObtieneObjetoServicioNR(ByVal Servidor As String, ByVal Puerto As Integer, ByVal Nombre As String) As IServicioNR
        Return DirectCast(Activator.GetObject(GetType(IServicioNR), "tcp://" & Servidor & ":" & Puerto & "/" & Nombre & ".soap"), IServicioNR)
    End Function
    ''' <summary>
    ''' Checks a user name and an already hashed password against the Usuarios table of the first
    ''' database in the service configuration. It returns session data with the user's id and menu
    ''' group, and writes the user's database group into idGrupoBD. Any failure is rethrown to the
    ''' caller.
    ''' </summary>
    Public Shared Function IniciarSesion(ByVal FicheroConfiguracion As String, ByVal Usuario As String, ByVal SHA1passwd As String, ByRef idGrupoBD As Integer, ByVal dllProcesos As String) As DatosSesionCliente
        Try
            'Conectando con la bd de norbeno
            Dim DCS As DatosConfiguracionServicio = DatosConfiguracionServicio.CargaConfiguracion(FicheroConfiguracion, dllProcesos)
            Dim bd As MySql.Data.MySqlClient.MySqlConnection
            ' Only entry 0 of BasesDatos is used; the configuration must contain at least one
            ' database. The trailing 60 is passed through unchanged to the connection-string
            ' builder.
            bd = New MySql.Data.MySqlClient.MySqlConnection(bbdd.GeneraConnectionStringMySQL(DCS.BasesDatos(0).Servidor, DCS.BasesDatos(0).DataBase, DCS.BasesDatos(0).Usuario, DCS.BasesDatos(0).Password, DCS.BasesDatos(0).Puerto, 60))
            Dim drUsuarios As DataRow
            ' The two ? placeholders are filled in order with Usuario and SHA1passwd, so the
            ' password must already be hashed the way it is stored.
            drUsuarios = bbdd.ObtienePrimeraFilaMysql(bd, "Select * From Usuarios where Usuario=? and SHA1passwd=?", Usuario, SHA1passwd)
            ' No matching row means a wrong user or password; both cases give the same message.
            If drUsuarios Is Nothing Then Throw New Exception("Usuario no válido")
            Dim drGruposUsuarios As DataRow
            ' The user's idGrupo must have a GruposUsuarios row. A missing row leaves
            ' drGruposUsuarios as Nothing, and reading idGrupoMenu from it throws.
            drGruposUsuarios = bbdd.ObtienePrimeraFilaMysql(bd, "Select * From GruposUsuarios where idGrupo=?", drUsuarios("idGrupo"))
            Dim DSC As New DatosSesionCliente
            ' The session id is always set to 1 here rather than generated.
            DSC.IdSesion = 1
            DSC.idUsuario = drUsuarios("idUsuarios")
            DSC.idGrupoMenu = drGruposUsuarios("idGrupoMenu")
            ' This ByRef output is what callers later pass to the connection lookup to fetch the
            ' user's own database group.
            idGrupoBD = drUsuarios("idGrupobd")
            Return DSC
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Variant of ObtieneDatosConexionCliente for clients that read the server configuration file
    ''' directly. It takes the service name and the Local/Remote choice from the client request, and
    ''' wraps any error in a new exception that keeps the original as InnerException.
    ''' </summary>
    Public Shared Function ObtieneDatConexClienteSinServicio(ByVal FicheroConf As String, ByVal Peticion As DatosConfiguracionCliente, ByVal idGrupoBD As Integer) As DatosConexionCliente
        Try
            ' dllProcesos is passed as an empty string, so configuration loading gets no process
            ' library.
            Return ObtieneDatosConexionCliente(FicheroConf, Peticion.ConstantesCliente.NombreServicio, Peticion.ServidorActivo.Localizacion, idGrupoBD, "")
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Reads every connection row of one database group and turns each into a BBDD entry. Server
    ''' and port come from either the local or the remote columns. The group list itself is stored
    ''' in the first database of the service configuration.
    ''' </summary>
    Public Shared Function ObtieneDatosConexionClienteSinServicio(ByVal FicheroConfiguracion As String, ByVal NombreServicio As String, ByVal Localizacion As LocalizacionesEnum, ByVal idGrupoBD As Integer, ByVal dllProcesos As String) As DatosConexionCliente
        'idGrupoBD es el grupo de bases de datos al que pertenece el usuario que se ha conectado, su valor hay que obtenerlo en iniciarsesion
        Try

            Dim DCS As DatosConfiguracionServicio = DatosConfiguracionServicio.CargaConfiguracion(FicheroConfiguracion, dllProcesos)
            'Obteniendo la lista de las bases de datos
            Dim bd As MySql.Data.MySqlClient.MySqlConnection
            bd = New MySql.Data.MySqlClient.MySqlConnection(bbdd.GeneraConnectionStringMySQL(DCS.BasesDatos(0).Servidor, DCS.BasesDatos(0).DataBase, DCS.BasesDatos(0).Usuario, DCS.BasesDatos(0).Password, DCS.BasesDatos(0).Puerto, 60))
            Dim DT As DataTable
            ' The join keeps only connections whose group exists in grupobd. A group with no rows
            ' yields an empty BasesDatos list, not an error.
            DT = bbdd.ObtieneTablaMysql(bd, "SELECT * FROM conexionesbd inner join grupobd on grupobd.idgrupobd=conexionesbd.idgrupobd where grupobd.idgrupobd=?", idGrupoBD)
            Dim Result As New DatosConexionCliente
            Dim DR As Object
            ' Entries are added in the order the query returns rows. Callers that index BasesDatos
            ' depend on that order.
            For Each DR In DT.Rows
                Dim BBDD As New BBDD

                BBDD.Usuario = DR("Usuario")
                BBDD.Password = DR("Password")
                BBDD.DataBase = DR("Esquema")

                ' Any Localizacion other than Local, such as Remoto, reads the ServidorRemoto and
                ' PuertoRemoto columns.
                If Localizacion = LocalizacionesEnum.Local Then
                    BBDD.Servidor = DR("ServidorLocal")
                    BBDD.Puerto = DR("PuertoLocal")
                Else
                    BBDD.Servidor = DR("ServidorRemoto")
                    BBDD.Puerto = DR("PuertoRemoto")
                End If
                Result.BasesDatos.Add(BBDD)
            Next
            Return Result

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as ObtieneDatosConexionClienteSinServicio: loads the service configuration,
    ''' queries conexionesbd joined with grupobd for idGrupoBD, and builds one BBDD per row. It is
    ''' the variant the direct-connection client path calls through
    ''' ObtieneDatConexClienteSinServicio.
    ''' </summary>
    Public Shared Function ObtieneDatosConexionCliente(ByVal FicheroConfiguracion As String, ByVal NombreServicio As String, ByVal Localizacion As LocalizacionesEnum, ByVal idGrupoBD As Integer, ByVal dllProcesos As String) As DatosConexionCliente
        'idGrupoBD es el grupo de bases de datos al que pertenece el usuario que se ha conectado, su valor hay que obtenerlo en iniciarsesion
        Try

            Dim DCS As DatosConfiguracionServicio = DatosConfiguracionServicio.CargaConfiguracion(FicheroConfiguracion, dllProcesos)
            'Obteniendo la lista de las bases de datos
            Dim bd As MySql.Data.MySqlClient.MySqlConnection
            bd = New MySql.Data.MySqlClient.MySqlConnection(bbdd.GeneraConnectionStringMySQL(DCS.BasesDatos(0).Servidor, DCS.BasesDatos(0).DataBase, DCS.BasesDatos(0).Usuario, DCS.BasesDatos(0).Password, DCS.BasesDatos(0).Puerto, 60))
            Dim DT As DataTable
            ' For idGrupoBD = 1, the value the start-up routines use for their first probe, only
            ' group 1's connections are returned.
            DT = bbdd.ObtieneTablaMysql(bd, "SELECT * FROM conexionesbd inner join grupobd on grupobd.idgrupobd=conexionesbd.idgrupobd where grupobd.idgrupobd=?", idGrupoBD)
            Dim Result As New DatosConexionCliente
            Dim DR As Object
            For Each DR In DT.Rows
                Dim BBDD As New BBDD

                BBDD.Usuario = DR("Usuario")
                BBDD.Password = DR("Password")
                BBDD.DataBase = DR("Esquema")

                ' The user, password and schema columns are shared by both locations; only server
                ' and port switch with Localizacion.
                If Localizacion = LocalizacionesEnum.Local Then
                    BBDD.Servidor = DR("ServidorLocal")
                    BBDD.Puerto = DR("PuertoLocal")
                Else
                    BBDD.Servidor = DR("ServidorRemoto")
                    BBDD.Puerto = DR("PuertoRemoto")
                End If
                Result.BasesDatos.Add(BBDD)
            Next
            Return Result

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Client-side wrapper for a remote login. The service reports failure through a ByRef
    ''' exception instead of throwing across the remoting boundary, and this wrapper turns that back
    ''' into a thrown exception.
    ''' </summary>
    Public Shared Function IniciaSesion(ByVal sr As IServicioNR, ByVal Usuario As String, ByVal Contraseña As String, ByVal idGrupoBD As Integer) As DatosSesionCliente
        Dim Ex As Exception = Nothing
        ' Ex starts as Nothing so that any non-Nothing value after the call can only have come
        ' from the service.
        Dim DSC As DatosSesionCliente = sr.IniciaSesion(Usuario, Contraseña, idGrupoBD, Ex)
        If Not Ex Is Nothing Then Throw Ex
        Return DSC
    End Function
    ''' <summary>
    ''' Logs in without the remoting service by reading the application's server configuration file
    ''' directly. Errors never propagate: they are stored in ex and Nothing is returned, so callers
    ''' must check ex before using the result.
    ''' </summary>
    Public Shared Function IniciaSesionSinServicio(ByVal Usuario As String, ByVal Contraseña As String, ByRef idGrupoBD As Integer, ByVal Aplicacion As String, ByRef ex As Exception) As DatosSesionCliente
        Try
            ' Clears any exception left from a previous attempt, because callers reuse the same
            ' variable across login retries.
            ex = Nothing
            Dim ficheroConfGenerico As String
            ' A fixed prefix is prepended to the plain password before hashing. The stored
            ' SHA1passwd values must have been produced the same way, or every login fails.
            Dim sha As String = crypt.SHA1("GarsaNor." + Contraseña)
            ficheroConfGenerico = ObtieneFicheroConfiguracionGenerico(Aplicacion)
            ' Assigning the function name sets the return value. idGrupoBD is passed on ByRef, so
            ' the user's database group reaches the caller.
            IniciaSesionSinServicio = IniciarSesion(ficheroConfGenerico, Usuario, sha, idGrupoBD, "")
        Catch ex2 As Exception
            ' Stores the failure for the caller; the Return Nothing below tells the caller the
            ' login did not succeed.
            ex = ex2
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the server configuration file for an application under the common application data
    ''' folder. A debug copy takes precedence over the normal one.
    ''' </summary>
    Public Shared Function ObtieneFicheroConfiguracionGenerico(ByVal Aplicacion) As String
        Dim ficheroConfGenerico As String
        ' For Aplicacion "X" the first candidate is
        ' "<CommonApplicationData>\Depuracion\X\Servidor\ServidorConfig.xml".
        ficheroConfGenerico = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Depuracion\" & Aplicacion & "\Servidor\ServidorConfig.xml"
        If Not System.IO.File.Exists(ficheroConfGenerico) Then
            ' The fallback path is returned whether or not it exists, so a missing file only shows
            ' up when the configuration is loaded.
            ficheroConfGenerico = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\" & Aplicacion & "\Servidor\ServidorConfig.xml"
        End If
        Return ficheroConfGenerico
    End Function
    ''' <summary>
    ''' Connects to the active server of the client configuration and asks the service for the
    ''' connection data of a database group. The proxy is handed back through sr, so the caller can
    ''' reuse it for the login that follows.
    ''' </summary>
    Public Shared Function ObtieneDatConexCliente(ByVal Dcc As DatosConfiguracionCliente, ByRef sr As IServicioNR, ByVal idGrupoBD As Integer) As DatosConexionCliente
        Dim ex As Exception = Nothing
        ' sr is overwritten on every call, so after a loop over several servers it points at the
        ' last server tried.
        sr = ObtieneObjetoServicioNR(Dcc.ServidorActivo.Servidor, Dcc.ServidorActivo.Puerto, Dcc.ConstantesCliente.NombreServicio)
        ' As with IniciaSesion, the service returns errors in ex and they are rethrown here.
        Dim dcc2 As DatosConexionCliente = sr.ObtieneDatosConexionCliente(Dcc, idGrupoBD, ex)
        If Not ex Is Nothing Then Throw ex
        Return dcc2
    End Function
    ''' <summary>
    ''' Builds the form's main menu strip from the menus table of the configuration database
    ''' selected by NumeroBDConfiguracion. Top-level items come from the session's menu group, and
    ''' submenus are built by generamenurecursivo. Every item raises Evento when clicked.
    ''' </summary>
    Public Shared Sub GeneraMenus(ByVal Formulario As Form, ByVal datconexcli As DatosConexionCliente, ByVal datsesioncli As DatosSesionCliente, ByVal Evento As System.EventHandler)
        Dim menus As List(Of tsl5Model.menus)

        Dim mnsP As New MenuStrip
        mnsP.Location = New System.Drawing.Point(0)

        Dim bd As tsl5Model.tsl5Entities

        ' The database type decides which entity connection is opened. MySQL needs a port; LocalDB
        ' uses a file instead of user credentials.
        Select Case datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Tipo
            Case TipoBD.MySQL
                bd = bbdd.ConectarTsl5EntityMySQL( _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Servidor, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).DataBase, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Puerto, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Usuario, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Password, "tsl5Model")
            Case TipoBD.SQLServer
                bd = bbdd.ConectarTsl5EntitySQLServer( _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Servidor, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).DataBase, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Usuario, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Password, "tsl5Model")
            Case TipoBD.LocalDB
                bd = bbdd.ConectarTsl5EntityLocalDB( _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Servidor, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).Fichero, _
                    datconexcli.BasesDatos(datconexcli.NumeroBDConfiguracion).DataBase, "tsl5Model")
            ' Any other TipoBD stops menu generation, so no menu strip is added to the form.
            Case Else
                Throw New Exception("Tipo de bd no soportado")
        End Select

        ' Definicion del menú raiz
        menus = (From m In bd.menus Where (m.idGrupoMenu = datsesioncli.idGrupoMenu) Order By m.Orden Select m).ToList


        Dim Menu As ToolStripMenuItem

        ' Every menus row whose idGrupoMenu matches the session's group becomes a top-level item,
        ' in Orden order. These items get no Tag or tooltip, only the shared click handler.
        For Each mnu As tsl5Model.menus In menus
            ' The image argument is Nothing, so menu items show text only.
            Menu = New ToolStripMenuItem(mnu.Texto, Nothing, Evento)
            generamenurecursivo(bd, Menu, mnu, Evento)
            mnsP.Items.Add(Menu)
        Next
        ' Setting MainMenuStrip as well as adding the control lets the form use this strip as its
        ' menu, which matters once the form becomes an MDI container.
        Formulario.Controls.Add(mnsP)
        Formulario.MainMenuStrip = mnsP
    End Sub
    ''' <summary>
    ''' Adds to tsmi one item for each menu row whose idMenuPadre equals mi's idMenus, sorted by
    ''' Orden, then recurses into each new item. Recursion ends at rows with no children; the parent
    ''' links must form a tree, since a cycle would never end it. One query runs per menu node.
    ''' </summary>
    Private Shared Sub generamenurecursivo(ByVal bd As tsl5Model.tsl5Entities, ByRef tsmi As ToolStripMenuItem, ByVal mi As tsl5Model.menus, ByVal Evento As System.EventHandler)
        Dim menus As List(Of tsl5Model.menus)
        menus = (From m In bd.menus Where (m.idMenuPadre = mi.idMenus) Order By m.Orden Select m).ToList
        Dim Menu As ToolStripMenuItem
        For Each mnu As tsl5Model.menus In menus
            Menu = New ToolStripMenuItem(mnu.Texto, Nothing, Evento)
            ' Accion is kept in Tag so the shared Evento handler can tell which option was clicked
            ' from the sender.
            Menu.Tag = mnu.Accion
            Menu.ToolTipText = mnu.Ayuda

            ' Children are filled before the item is attached to its parent, so the whole subtree
            ' is built first.
            generamenurecursivo(bd, Menu, mnu, Evento)
            tsmi.DropDownItems.Add(Menu)
        Next
    End Sub
#Region "Rutina obtención de valor de etiqueta dentro de estructura de |"
    ''' <summary>
    ''' Returns the value of key sToken from a string of "key=value" pairs separated by "|". The key
    ''' match ignores case; a missing key gives "".
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function Ttagi(ByVal sValortag As String, ByVal sToken As String) As String

        Ttagi = ""

        Try
            ' Wrapping in "|" lets the first and last pairs be found with the same "|key=" and
            ' "...|" patterns as the middle ones.
            sValortag = "|" & sValortag & "|"

            ' The leading "|" in the search pattern prevents a partial key match, so token "b"
            ' does not match "ab=".
            If InStr(1, "|" & sValortag & "|", "|" & sToken & "=", CompareMethod.Text) > 0 Then
                ' Example: "a=1|b=22" becomes "|a=1|b=22|"; "|b=" is found at position 5, so the
                ' value starts at 5 + 1 + 2 = 8. Mid from 8 is "22|", whose "|" is at 3, giving
                ' length 2 and the value "22". A pair written as "b=" gives "".
                Ttagi = Mid(sValortag, InStr(1, sValortag, "|" & sToken & "=", CompareMethod.Text) + Len(sToken) + 2, InStr(1, Mid(sValortag, InStr(1, sValortag, "|" & sToken & "=", CompareMethod.Text) + Len(sToken) + 2), "|", CompareMethod.Binary) - 1)
            End If

        Catch Ex As Exception
            Throw Ex
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Resolves a type name case-insensitively. It searches the entry assembly, then the assembly
    ''' containing this code, then every assembly loaded in the AppDomain, and throws if none has
    ''' the type.
    ''' </summary>
    Public Shared Function FindType(ByVal name As String) As Type
        Dim result As Type
        ' The False argument makes GetType return Nothing instead of throwing, so the search can
        ' move on to the next assembly.
        result = System.Reflection.Assembly.GetEntryAssembly.GetType(name, False, True)
        If Not result Is Nothing Then Return result
        result = System.Reflection.Assembly.GetExecutingAssembly.GetType(name, False, True)
        If Not result Is Nothing Then Return result
        ' Assemblies not yet loaded into the AppDomain are not searched, so a type is only found
        ' once its assembly has been loaded.
        For Each asem As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies
            result = asem.GetType(name, False, True)
            If Not result Is Nothing Then Return result
        Next
        Throw New Exception("Clase no encontrada")
    End Function
    ''' <summary>
    ''' Client start-up through the remoting service. It loads or asks for the server list, connects
    ''' to the first reachable server, logs the user in, fetches the user's connection data, builds
    ''' the menu and turns the form into an MDI container. Results return through the three ByRef
    ''' arguments. Cancelling a dialog, or any unexpected error, ends the process.
    ''' </summary>
    Public Shared Sub InicioCliente(ByVal NombreServicio As String, ByVal Formulario As Form, ByVal tcFormularios As TabControl, _
                                    ByVal FichConfProduccion As String, ByVal FichConfDesarrollo As String, _
                                    ByVal Evento As System.EventHandler, _
                                    ByRef datconfcli As DatosConfiguracionCliente, ByRef datconexcli As DatosConexionCliente, ByRef datsesioncli As DatosSesionCliente)
        Try
            Dim frm As New frmIdentificacion
            Dim HayQueSerializar As Boolean
            Dim NuevoFichConf As Boolean
            Dim intIdGrupoBD As Integer
            Dim sr As IServicioNR = Nothing
            Dim datconfconexapp As DatosConfiguracionAplicacion = Nothing
            Dim FicheroConfiguracion As String
            ' The development file wins whenever it exists. The chosen path is used both for
            ' reading and for saving the configuration.
            If System.IO.File.Exists(FichConfDesarrollo) Then
                FicheroConfiguracion = FichConfDesarrollo
            Else
                FicheroConfiguracion = FichConfProduccion
            End If

            ' Repetir controls whether the configuration is rebuilt or reloaded before the next
            ' connection attempt. "Yes" in the error box clears it to retry with the same server
            ' list.
            Dim Repetir As Boolean = True
            While True
                If Repetir Then
                    ' The configuration dialog is shown when there is no saved file. After a "No"
                    ' answer the file has been deleted, so this branch runs again.
                    If Not System.IO.File.Exists(FicheroConfiguracion) Or NuevoFichConf Then
                        Dim frmca As New frmConfiguracionAplicacion
                        Dim ServidorLocal As New Servidor
                        Dim ServidorRemoto As New Servidor
                        ' On the first pass the data and temp paths default to "datos" and "tmp"
                        ' folders beside the configuration file. On later passes the previous
                        ' values are shown for editing.
                        If datconfconexapp Is Nothing Then
                            frmca.tbRutaDatos.Text = System.IO.Path.GetDirectoryName(FicheroConfiguracion) + "\datos\"
                            frmca.tbRutaTemporales.Text = System.IO.Path.GetDirectoryName(FicheroConfiguracion) + "\tmp\"
                        Else
                            frmca.tbRutaDatos.Text = datconfcli.ConstantesCliente.RutaDatos
                            frmca.tbRutaTemporales.Text = datconfcli.ConstantesCliente.RutaTmp
                            For Each dcs2 As Servidor In datconfconexapp.Servidores
                                Try
                                    If dcs2.Localizacion = LocalizacionesEnum.Local Then
                                        frmca.tbServidorLocal.Text = dcs2.Servidor
                                        frmca.tbPuertoLocal.Text = dcs2.Puerto
                                    Else
                                        frmca.tbServidorRemoto.Text = dcs2.Servidor
                                        frmca.tbPuertoRemoto.Text = dcs2.Puerto
                                    End If
                                Catch ex2 As Exception
                                End Try
                            Next
                        End If

                        frmca.tbServidorLocal.Focus()
                        frmca.ShowDialog()


                        Dim ctc As New ConstantesCliente
                        ctc.NombreServicio = NombreServicio
                        ctc.RutaDatos = frmca.tbRutaDatos.Text
                        ctc.RutaTmp = frmca.tbRutaTemporales.Text
                        ctc.RutaAplicacion = Application.StartupPath
                        datconfconexapp = New DatosConfiguracionAplicacion
                        datconfconexapp.ConstantesCliente = ctc
                        ' A server is added only when its name is not blank. The local server is
                        ' added before the remote one, so it is tried first; leaving both blank
                        ' leaves the list empty and the connection step fails.
                        If Not (frmca.tbServidorLocal.Text.Trim = "") Then
                            ServidorLocal.Localizacion = LocalizacionesEnum.Local
                            ServidorLocal.Servidor = frmca.tbServidorLocal.Text
                            ServidorLocal.Puerto = frmca.tbPuertoLocal.Text
                            datconfconexapp.Servidores.Add(ServidorLocal)
                        End If
                        If Not (frmca.tbServidorRemoto.Text.Trim = "") Then
                            ServidorRemoto.Localizacion = LocalizacionesEnum.Remoto
                            ServidorRemoto.Servidor = frmca.tbServidorRemoto.Text
                            ServidorRemoto.Puerto = frmca.tbPuertoRemoto.Text
                            datconfconexapp.Servidores.Add(ServidorRemoto)
                        End If
                        ' A configuration typed into the dialog is saved only after a server
                        ' answers, so a wrong entry is never written to disk.
                        HayQueSerializar = True
                    Else
                        ' An existing file is deserialized as-is; its servers are tried without
                        ' showing the dialog.
                        datconfconexapp = Utilidades.DeserializaFichero(FicheroConfiguracion, GetType(DatosConfiguracionAplicacion))
                    End If
                End If

                Try
                    Dim conectado As Boolean = False

                    ' Servers are tried in list order. The first one that returns connection data
                    ' wins, and errors from the others are discarded.
                    For Each dcs As Servidor In datconfconexapp.Servidores
                        Try
                            datconfcli = New DatosConfiguracionCliente
                            datconfcli.ServidorActivo = dcs
                            datconfcli.ConstantesCliente = datconfconexapp.ConstantesCliente
                            datconfcli.NombreEjecutable = Process.GetCurrentProcess.ProcessName & ".exe"

                            ' Group 1 is used for this probe because the user's own group is not
                            ' known until after login.
                            datconexcli = ObtieneDatConexCliente(datconfcli, sr, 1)

                            conectado = True
                            Exit For
                        Catch Ex3 As Exception

                        End Try
                    Next
                    ' Reached when every server failed or the list was empty; the message box in
                    ' the catch below offers retry, reconfigure or exit.
                    If Not conectado Then Throw New Exception("No se ha podido conectar con ninguno de los servidores")

                    If HayQueSerializar Then
                        ' The old file is deleted before saving. The configuration folder and the
                        ' client data and temp folders are created first, so later file use under
                        ' them does not fail.
                        If System.IO.File.Exists(FicheroConfiguracion) Then System.IO.File.Delete(FicheroConfiguracion)
                        Utilidades.CreaEstructuraDirectorio(System.IO.Path.GetDirectoryName(FicheroConfiguracion))
                        Utilidades.CreaEstructuraDirectorio(datconfcli.ConstantesCliente.RutaDatos)
                        Utilidades.CreaEstructuraDirectorio(datconfcli.ConstantesCliente.RutaTmp)
                        Utilidades.serializar(datconfconexapp, FicheroConfiguracion)
                    End If
                    Exit While

                Catch ex As Exception
                    ' Yes keeps the current server list and retries. No deletes the saved file and
                    ' reopens the configuration dialog. Cancel ends the process.
                    Select Case MsgBox(ex.Message & vbNewLine & "Pulse si para volver a intentar, 'no' para modificar la configuración, cancelar para salir de la aplicación", MsgBoxStyle.YesNoCancel, "¡Atención!")
                        Case MsgBoxResult.No
                            Repetir = True
                            If System.IO.File.Exists(FicheroConfiguracion) Then System.IO.File.Delete(FicheroConfiguracion)
                        Case MsgBoxResult.Yes
                            Repetir = False
                        Case MsgBoxResult.Cancel
                            Environment.Exit(0)
                    End Select
                End Try
            End While
            Dim ex1 As Exception = Nothing
            ' Shows the login dialog until a login succeeds. A failed login shows the error and
            ' reopens the dialog; closing it without OK ends the process.
            Do
                ex1 = Nothing
                Try
                    If frm.ShowDialog = DialogResult.OK Then

                        ' The proxy left in sr by the last connection attempt, which is the server
                        ' that answered, is reused here.
                        datsesioncli = sr.IniciaSesion(frm.tbUsuario.Text, frm.tbClave.Text, intIdGrupoBD, ex1)
                        If Not ex1 Is Nothing Then Throw ex1
                        Exit Do
                    Else
                        Environment.Exit(0)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Atención")
                End Try
            Loop
            ' When intIdGrupoBD differs from the group 1 used for the probe, connection data is
            ' fetched again for the user's own group before the menus are built.
            If intIdGrupoBD <> 1 Then
                datconexcli = ObtieneDatConexCliente(datconfcli, sr, intIdGrupoBD)
            End If
            GeneraMenus(Formulario, datconexcli, datsesioncli, Evento)
            tcFormularios.CausesValidation = False

            ' Making the form an MDI container creates an MdiClient control; the loop below finds
            ' it and gives the child-window area a white background.
            Formulario.IsMdiContainer = True
            Dim ctl As Control
            For Each ctl In Formulario.Controls
                If TypeOf ctl Is MdiClient Then
                    ctl.BackColor = Color.White
                    Exit For
                End If
            Next ctl

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation, "Error frmInicio_Load")
            Environment.Exit(0)
        Finally
            ' Runs on both success and failure, so the form is re-enabled even when start-up
            ' failed.
            Formulario.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Start-up for clients that reach the databases directly instead of through the remoting
    ''' service. It has the same configuration, retry and login loops as InicioCliente, but
    ''' connection data comes from FicheroConfServidor and the login goes through
    ''' IniciaSesionSinServicio using the configuration file of Aplicacion.
    ''' </summary>
    Public Shared Sub InicioClienteSinServicio(ByVal Aplicacion As String, ByVal Formulario As Form, ByVal tcFormularios As TabControl, ByVal FicheroConfServidor As String, _
                                    ByVal FichConfProduccion As String, ByVal FichConfDesarrollo As String, _
                                    ByVal Evento As System.EventHandler, _
                                    ByRef datconfcli As DatosConfiguracionCliente, ByRef datconexcli As DatosConexionCliente, ByRef datsesioncli As DatosSesionCliente, Optional ByVal NumeroBDServicio As Integer = 0)
        Try
            Dim frm As New frmIdentificacion
            Dim HayQueSerializar As Boolean
            Dim NuevoFichConf As Boolean
            Dim intIdGrupoBD As Integer
            Dim datconfconexapp As DatosConfiguracionAplicacion = Nothing
            Dim FicheroConfiguracion As String
            If System.IO.File.Exists(FichConfDesarrollo) Then
                FicheroConfiguracion = FichConfDesarrollo
            Else
                FicheroConfiguracion = FichConfProduccion
            End If

            Dim Repetir As Boolean = True
            While True
                If Repetir Then
                    If Not System.IO.File.Exists(FicheroConfiguracion) Or NuevoFichConf Then
                        Dim frmca As New frmConfiguracionAplicacion
                        Dim ServidorLocal As New Servidor
                        Dim ServidorRemoto As New Servidor
                        If datconfconexapp Is Nothing Then
                            frmca.tbRutaDatos.Text = System.IO.Path.GetDirectoryName(FicheroConfiguracion) + "\datos\"
                            frmca.tbRutaTemporales.Text = System.IO.Path.GetDirectoryName(FicheroConfiguracion) + "\tmp\"
                        Else
                            frmca.tbRutaDatos.Text = datconfcli.ConstantesCliente.RutaDatos
                            frmca.tbRutaTemporales.Text = datconfcli.ConstantesCliente.RutaTmp
                            For Each dcs2 As Servidor In datconfconexapp.Servidores
                                Try
                                    If dcs2.Localizacion = LocalizacionesEnum.Local Then
                                        frmca.tbServidorLocal.Text = dcs2.Servidor
                                        frmca.tbPuertoLocal.Text = dcs2.Puerto
                                    Else
                                        frmca.tbServidorRemoto.Text = dcs2.Servidor
                                        frmca.tbPuertoRemoto.Text = dcs2.Puerto
                                    End If
                                Catch ex2 As Exception
                                End Try
                            Next
                        End If

                        frmca.tbServidorLocal.Focus()
                        frmca.ShowDialog()


                        Dim ctc As New ConstantesCliente
                        ' No service name is stored, since this path never looks up a remoting
                        ' service.
                        ctc.NombreServicio = ""
                        ctc.RutaDatos = frmca.tbRutaDatos.Text
                        ctc.RutaTmp = frmca.tbRutaTemporales.Text
                        ctc.RutaAplicacion = Application.StartupPath
                        datconfconexapp = New DatosConfiguracionAplicacion
                        datconfconexapp.ConstantesCliente = ctc
                        If Not (frmca.tbServidorLocal.Text.Trim = "") Then
                            ServidorLocal.Localizacion = LocalizacionesEnum.Local
                            ServidorLocal.Servidor = frmca.tbServidorLocal.Text
                            ServidorLocal.Puerto = frmca.tbPuertoLocal.Text
                            datconfconexapp.Servidores.Add(ServidorLocal)
                        End If
                        If Not (frmca.tbServidorRemoto.Text.Trim = "") Then
                            ServidorRemoto.Localizacion = LocalizacionesEnum.Remoto
                            ServidorRemoto.Servidor = frmca.tbServidorRemoto.Text
                            ServidorRemoto.Puerto = frmca.tbPuertoRemoto.Text
                            datconfconexapp.Servidores.Add(ServidorRemoto)
                        End If
                        HayQueSerializar = True
                    Else
                        datconfconexapp = Utilidades.DeserializaFichero(FicheroConfiguracion, GetType(DatosConfiguracionAplicacion))
                    End If
                End If

                Try
                    Dim conectado As Boolean = False

                    ' Here the server entry only supplies Localizacion. Connection data is read
                    ' from the database named in FicheroConfServidor, so success depends on
                    ' reaching that database rather than the listed host and port.
                    For Each dcs As Servidor In datconfconexapp.Servidores
                        Try
                            datconfcli = New DatosConfiguracionCliente
                            datconfcli.ServidorActivo = dcs
                            datconfcli.ConstantesCliente = datconfconexapp.ConstantesCliente
                            datconfcli.NombreEjecutable = Process.GetCurrentProcess.ProcessName & ".exe"

                            ' Group 1 is probed first, as in InicioCliente, because the user's
                            ' group is only known after login.
                            datconexcli = ObtieneDatConexClienteSinServicio(FicheroConfServidor, datconfcli, 1)

                            conectado = True
                            Exit For
                        Catch Ex3 As Exception

                        End Try
                    Next
                    If Not conectado Then Throw New Exception("No se ha podido conectar con ninguno de los servidores")

                    If HayQueSerializar Then
                        If System.IO.File.Exists(FicheroConfiguracion) Then System.IO.File.Delete(FicheroConfiguracion)
                        Utilidades.CreaEstructuraDirectorio(System.IO.Path.GetDirectoryName(FicheroConfiguracion))
                        Utilidades.CreaEstructuraDirectorio(datconfcli.ConstantesCliente.RutaDatos)
                        Utilidades.CreaEstructuraDirectorio(datconfcli.ConstantesCliente.RutaTmp)
                        Utilidades.serializar(datconfconexapp, FicheroConfiguracion)
                    End If
                    Exit While

                Catch ex As Exception
                    Select Case MsgBox(ex.Message & vbNewLine & "Pulse si para volver a intentar, 'no' para modificar la configuración, cancelar para salir de la aplicación", MsgBoxStyle.YesNoCancel, "¡Atención!")
                        Case MsgBoxResult.No
                            Repetir = True
                            If System.IO.File.Exists(FicheroConfiguracion) Then System.IO.File.Delete(FicheroConfiguracion)
                        Case MsgBoxResult.Yes
                            Repetir = False
                        Case MsgBoxResult.Cancel
                            Environment.Exit(0)
                    End Select
                End Try
            End While
            Dim ex1 As Exception = Nothing
            Do
                ex1 = Nothing
                Try
                    If frm.ShowDialog = DialogResult.OK Then

                        ' The user's database group comes back ByRef in intIdGrupoBD. Failures
                        ' arrive in ex1 instead of being thrown, so they are rethrown here to
                        ' reach the message box and show the dialog again.
                        datsesioncli = IniciaSesionSinServicio(frm.tbUsuario.Text, frm.tbClave.Text, intIdGrupoBD, Aplicacion, ex1)
                        If Not ex1 Is Nothing Then Throw ex1
                        Exit Do
                    Else
                        Environment.Exit(0)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Atención")
                End Try
            Loop
            ' When the logged-in user's group is not 1, connection data is read again from the
            ' server configuration for that group.
            If intIdGrupoBD <> 1 Then
                datconexcli = ObtieneDatConexClienteSinServicio(FicheroConfServidor, datconfcli, intIdGrupoBD)
            End If
            GeneraMenus(Formulario, datconexcli, datsesioncli, Evento)
            tcFormularios.CausesValidation = False

            Formulario.IsMdiContainer = True
            Dim ctl As Control
            For Each ctl In Formulario.Controls
                If TypeOf ctl Is MdiClient Then
                    ctl.BackColor = Color.White
                    Exit For
                End If
            Next ctl

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation, "Error frmInicio_Load")
            Environment.Exit(0)
        Finally
            ' Re-enables the form whether start-up finished or failed, as in InicioCliente.
            Formulario.Enabled = True
        End Try

    End Sub

End Class
End Namespace
