Imports norbeno
Imports norbeno.Datos
Imports norbeno.Enumeraciones

''' <summary>
''' FicheroServidor and Aplicacion come from BaseDatosPrueba, so the first test to run here builds
''' the database.
''' </summary>
Public Class PruebaBaseDatos
    <Fact>
    Sub IniciaSesion()
        Dim idGrupoBD As Integer
        Dim Sesion As DatosSesionCliente = Rutinas.IniciarSesion(FicheroServidor, "ana", crypt.SHA1("GarsaNor.clave"), idGrupoBD, "")
        Assert.Equal(1, Sesion.idUsuario)
        Assert.Equal(10, Sesion.idGrupoMenu)
        ' idGrupoBD is set through the ByRef argument, because ana's row carries database group 2.
        Assert.Equal(2, idGrupoBD)
        ' xUnit's Assert.Throws wants exactly Exception, so a wrong hash must raise a plain
        ' Exception and not a subclass.
        Dim ex = Assert.Throws(Of Exception)(Function() Rutinas.IniciarSesion(FicheroServidor, "ana", crypt.SHA1("GarsaNor.otra"), idGrupoBD, ""))
        Assert.Equal("Usuario no válido", ex.Message)

        Dim Error1 As Exception = Nothing
        ' It is reset so the assertion below proves this call set it again.
        idGrupoBD = 0
        ' Unlike IniciarSesion, this takes the plain password and only the application name, not
        ' the server file.
        Sesion = Rutinas.IniciaSesionSinServicio("ana", "clave", idGrupoBD, Aplicacion, Error1)
        Assert.Null(Error1)
        Assert.Equal(10, Sesion.idGrupoMenu)
        Assert.Equal(2, idGrupoBD)
        ' A wrong password returns Nothing and reports through Error1 instead of throwing.
        Assert.Null(Rutinas.IniciaSesionSinServicio("ana", "mala", idGrupoBD, Aplicacion, Error1))
        Assert.Equal("Usuario no válido", Error1.Message)
    End Sub

    <Fact>
    Sub ObtieneDatosConexion()
        Dim Local As DatosConexionCliente = Rutinas.ObtieneDatosConexionCliente(FicheroServidor, "", LocalizacionesEnum.Local, 2, "")
        ' These are group 2's two connection rows in insertion order, each with its local server
        ' and port.
        Assert.Equal({"127.0.0.1:3306", "servidor-local:3307"}, Local.BasesDatos.Select(Function(b) b.Servidor & ":" & b.Puerto))
        Assert.Equal({"norbeno_pruebas", "contabilidad"}, Local.BasesDatos.Select(Function(b) b.DataBase))
        Assert.Equal("secreto", Local.BasesDatos(1).Password)
        Dim Remoto = Rutinas.ObtieneDatosConexionClienteSinServicio(FicheroServidor, "", LocalizacionesEnum.Remoto, 2, "")
        ' These are the same rows with their remote addresses; the first row's remote server is
        ' localhost.
        Assert.Equal({"localhost:3306", "servidor-remoto:3308"}, Remoto.BasesDatos.Select(Function(b) b.Servidor & ":" & b.Puerto))
        Dim Peticion As New DatosConfiguracionCliente With {
            .ServidorActivo = New Servidor With {.Localizacion = LocalizacionesEnum.Remoto},
            .ConstantesCliente = New ConstantesCliente}
        ' Group 1 has one connection row. Group 9 has none and still gets a list, since
        ' Assert.Empty throws on Nothing.
        Assert.Single(Rutinas.ObtieneDatConexClienteSinServicio(FicheroServidor, Peticion, 1).BasesDatos)
        Assert.Empty(Rutinas.ObtieneDatConexClienteSinServicio(FicheroServidor, Peticion, 9).BasesDatos)
    End Sub

    <Fact>
    Sub GeneraMenus()
        Dim idGrupoBD As Integer
        Dim Sesion = Rutinas.IniciarSesion(FicheroServidor, "ana", crypt.SHA1("GarsaNor.clave"), idGrupoBD, "")
        ' GeneraMenus reads the menus through a real connection, so the login and connection data
        ' come from the calls tested above.
        Dim Conexion = Rutinas.ObtieneDatosConexionCliente(FicheroServidor, "", LocalizacionesEnum.Local, idGrupoBD, "")
        Dim Pulsados As New List(Of Object)
        Using Formulario As New Form
            Rutinas.GeneraMenus(Formulario, Conexion, Sesion, Sub(s, e) Pulsados.Add(CType(s, ToolStripMenuItem).Tag))
            Dim Barra As MenuStrip = Formulario.MainMenuStrip
            ' GeneraMenus both sets MainMenuStrip and adds the strip to the form's controls.
            Assert.Contains(Barra, Formulario.Controls.Cast(Of Control))
            Assert.Equal({"Ventas", "Archivo"}, Barra.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            Dim Ventas = CType(Barra.Items(0), ToolStripMenuItem)
            Assert.Equal({"Clientes", "Facturas"}, Ventas.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            Dim Clientes = CType(Ventas.DropDownItems(0), ToolStripMenuItem)
            ' Tag comes from the row's Accion and ToolTipText from its Ayuda.
            Assert.Equal("frmClientes", Clientes.Tag)
            Assert.Equal("Fichero de clientes", Clientes.ToolTipText)
            Assert.Equal("Nuevo cliente", Clientes.DropDownItems(0).Text)
            Clientes.DropDownItems(0).PerformClick()
            Ventas.DropDownItems(1).PerformClick()
            ' The single handler gets clicks from every menu level, in click order.
            Assert.Equal({"frmNuevoCliente", "frmFacturas"}, Pulsados)
        End Using
    End Sub
End Class
