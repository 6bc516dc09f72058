Namespace Ejemplo
    Public Class frmPrincipal
        ''' <summary>
        ''' These are the command-line arguments from Main. The "sinservicio" mode needs at least
        ''' three of them: the mode, the application name and the server configuration file.
        ''' </summary>
        Private ReadOnly Argumentos As String()
        ''' <summary>
        ''' These start as Nothing. The start routine called in Load fills all three, as
        ''' PruebaCliente shows for InicioClienteSinServicio.
        ''' </summary>
        Private DatConfCli As DatosConfiguracionCliente
        Private DatConexCli As DatosConexionCliente
        Private DatSesionCli As DatosSesionCliente

        Public Sub New(Argumentos As String())
            InitializeComponent()
            Me.Argumentos = Argumentos
        End Sub

        Private Sub frmPrincipal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            If Argumentos.Length > 0 AndAlso Argumentos(0) = "sinservicio" Then
                ' Of the two client configuration paths, the first is where PruebaCliente finds
                ' the configuration from the dialog saved.
                Rutinas.InicioClienteSinServicio(Argumentos(1), Me, tcFormularios, Argumentos(2),
                    IO.Path.Combine(Application.StartupPath, "ClienteSinServicioConfig.xml"), IO.Path.Combine(Application.StartupPath, "Desarrollo", "ClienteSinServicioConfig.xml"),
                    AddressOf MenuPulsado, DatConfCli, DatConexCli, DatSesionCli)
            Else
                Rutinas.InicioCliente(NombreServicio, Me, tcFormularios,
                    IO.Path.Combine(Application.StartupPath, "ClienteConfig.xml"), IO.Path.Combine(Application.StartupPath, "Desarrollo", "ClienteConfig.xml"),
                    AddressOf MenuPulsado, DatConfCli, DatConexCli, DatSesionCli)
            End If
        End Sub

        Private Sub MenuPulsado(sender As Object, e As EventArgs)
            ' Generated items carry their menu row's Accion in Tag, so a click shows the action
            ' name. The cast throws for a sender that is not a ToolStripItem.
            Dim Accion = CType(sender, ToolStripItem).Tag
            If Accion IsNot Nothing Then MsgBox(Accion, MsgBoxStyle.Information, "Menú")
        End Sub
    End Class
End Namespace
