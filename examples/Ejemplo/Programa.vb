Namespace Ejemplo
    ''' <summary>
    ''' Example of the library's two callers:
    '''   Ejemplo.exe servidor puerto ficheroConfiguracionServidor      hosts the Remoting service
    '''   Ejemplo.exe cliente                                            client through the service
    '''   Ejemplo.exe sinservicio aplicacion ficheroConfiguracionServidor  client without service
    ''' </summary>
    Public Module Programa
        Public Const NombreServicio As String = "ServicioNorbeno"

        <STAThread()>
        Sub Main(args As String())
            If args.Length > 0 AndAlso args(0) = "servidor" Then
                ServicioEjemplo.FicheroConfiguracion = args(2)
                Rutinas.IniciaServicioNR(CInt(args(1)), NombreServicio, GetType(ServicioEjemplo))
                Console.WriteLine("Servicio " & NombreServicio & " en el puerto " & args(1))
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            Else
                Application.EnableVisualStyles()
                Application.Run(New frmPrincipal(args))
            End If
        End Sub
    End Module
End Namespace
