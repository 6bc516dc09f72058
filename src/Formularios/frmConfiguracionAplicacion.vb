Namespace norbeno
    ''' <summary>
    ''' PruebaCliente fills its tbServidorLocal and tbPuertoLocal boxes and clicks btAceptar.
    ''' </summary>
    Public Class frmConfiguracionAplicacion
    End Class
End Namespace
