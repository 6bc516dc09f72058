' Holds the connection settings that Utilidades.EnviaFichero copies one by one onto a PowerTCP Ftp
' component before uploading a file.
Imports Dart.PowerTCP.SecureFtp

Namespace norbeno.FTP
Public Class ServidorFTP
    Public Property Servidor As String
    Public Property Puerto As Integer
    Public Property Seguridad As SeguridadFTP
    Public Property Pasivo As Boolean
    Public Property Timeout As Integer
    Public Property Usuario As String
    Public Property Contraseña As String

    ''' <summary>
    ''' The optional arguments default to no security (SeguridadFTP.Ninguna), active mode because
    ''' Pasivo is False, and a timeout of 10000.
    ''' </summary>
    Public Sub New(Servidor As String,
                   Puerto As Integer,
                   Usuario As String,
                   Contraseña As String,
                   Optional Seguridad As SeguridadFTP = SeguridadFTP.Ninguna,
                   Optional Pasivo As Boolean = False,
                   Optional timeout As Integer = 10000)
        _Servidor = Servidor
        _Puerto = Puerto
        _Seguridad = Seguridad
        _Pasivo = Pasivo
        _Timeout = timeout
        _Usuario = Usuario
        _Contraseña = Contraseña
    End Sub
End Class
End Namespace
