' Stand-in for PKICOAATSE.TSException, an outside exception type that carries an error code such
' as "FTP_ERROR.NOCOMPLETO" beside its message.
Namespace PKICOAATSE
    <Serializable()>
    Public Class TSException
        Inherits Exception

        Public ReadOnly Property Codigo As String

        Public Sub New(Mensaje As String, Codigo As String)
            MyBase.New(Mensaje)
            _Codigo = Codigo
        End Sub

        Public Sub New(Mensaje As String, Interna As Exception, Codigo As String)
            MyBase.New(Mensaje, Interna)
            _Codigo = Codigo
        End Sub
    End Class
End Namespace
