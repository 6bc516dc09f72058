Imports norbeno
Imports norbeno.Datos

Public Class PruebaCliente
    ''' <summary>
    ''' Starts the client without service as the example's main form does, answering each dialog
    ''' from a timer: the configuration with this machine's server, then a wrong and a right password.
    ''' </summary>
    <Fact>
    Sub InicioClienteSinServicio()
        ' This is read first so the database and the copy of the server file exist before the
        ' client starts.
        Dim FicheroBD = FicheroServidor
        ' A fresh folder holds no client configuration, so the first start must show the
        ' configuration dialog and the second must not.
        Dim Carpeta As String = Utilidades.ObtieneDirectorioAleatorio()
        Dim FicheroCliente As String = Path.Combine(Carpeta, "ClienteConfig.xml")
        Dim Vistos As New List(Of String)
        ' The first start uses "mala" and then "clave"; the second start uses "clave". A fourth
        ' identification dialog would empty the queue and make Dequeue throw.
        Dim Claves As New Queue(Of String)({"mala", "clave", "clave"})
        ' Find searches nested controls too, and a missing name throws at (0).
        Dim Campo = Function(f As Form, Nombre As String) f.Controls.Find(Nombre, True)(0)
        ' This is a Windows Forms timer, so Tick runs on the UI thread inside the modal dialogs'
        ' message loops and can answer them.
        Using Reloj As New Timer With {.Interval = 100}
            AddHandler Reloj.Tick, Sub()
                                       ' The list is copied with ToList because closing or
                                       ' accepting a form changes OpenForms during the loop.
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           ' This skips Principal, which is never shown, and any
                                           ' form already hidden.
                                           If Not f.Visible Then Continue For
                                           If f.Name = "frmConfiguracionAplicacion" Then
                                               Campo(f, "tbServidorLocal").Text = "127.0.0.1"
                                               Campo(f, "tbPuertoLocal").Text = "3306"
                                               CType(Campo(f, "btAceptar"), Button).PerformClick()
                                           ElseIf f.Name = "frmIdentificacion" Then
                                               Campo(f, "tbUsuario").Text = "ana"
                                               Campo(f, "tbClave").Text = Claves.Dequeue()
                                               CType(Campo(f, "btAceptar"), Button).PerformClick()
                                           ElseIf f.Text = "Atención" Then
                                               ' This closes the notice shown after the wrong
                                               ' password.
                                               f.Close()
                                           Else
                                               Continue For
                                           End If
                                           Vistos.Add(If(f.Name = "", f.Text, f.Name))
                                       Next
                                   End Sub
            Reloj.Start()
            For Arranque = 1 To 2
                ' These are reset for each start, so the assertions prove this start filled them.
                Dim Conf As DatosConfiguracionCliente = Nothing, Conexion As DatosConexionCliente = Nothing, Sesion As DatosSesionCliente = Nothing
                Using Principal As New Form, Pestañas As New TabControl
                    Principal.Controls.Add(Pestañas)
                    Rutinas.InicioClienteSinServicio(Aplicacion, Principal, Pestañas, FicheroBD, FicheroCliente, FicheroCliente & ".desarrollo",
                                                     Sub(s, e)
                                                     End Sub, Conf, Conexion, Sesion)
                    Assert.Equal(10, Sesion.idGrupoMenu)
                    Assert.Equal("127.0.0.1", Conf.ServidorActivo.Servidor)
                    Assert.Equal({"Ventas", "Archivo"}, Principal.MainMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
                End Using
            Next
        End Using
        ' The configuration dialog appears only once, before the first start's failed login; the
        ' second start goes straight to identification.
        Assert.Equal({"frmConfiguracionAplicacion", "frmIdentificacion", "Atención", "frmIdentificacion", "frmIdentificacion"}, Vistos)
        Dim Guardada = CType(Utilidades.DeserializaFichero(FicheroCliente, GetType(DatosConfiguracionAplicacion)), DatosConfiguracionAplicacion)
        ' The saved file holds a single server with the port typed into the dialog.
        Assert.Equal(3306, Guardada.Servidores.Single().Puerto)
        ' The client creates datos and tmp in the same folder as its configuration file.
        Assert.True(Directory.Exists(Path.Combine(Carpeta, "datos")))
        Assert.True(Directory.Exists(Path.Combine(Carpeta, "tmp")))
    End Sub
End Class
