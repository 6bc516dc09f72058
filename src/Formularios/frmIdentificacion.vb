Namespace norbeno
    ''' <summary>
    ''' PruebaCliente fills tbUsuario and tbClave and clicks btAceptar each time this form shows.
    ''' </summary>
    Public Class frmIdentificacion
    End Class
End Namespace
