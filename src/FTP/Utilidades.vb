' Uploads a local file to the FTP server described by a ServidorFTP, sending it under a temporary
' name and renaming it only after a Complete transfer status. Every failure leaves as a
' PKICOAATSE.TSException: the method's own incomplete-transfer error is rethrown as is, and any
' other exception is wrapped with the code FTP_ERROR.DESCONOCIDO.
Imports Dart.PowerTCP.SecureFtp
Imports PKICOAATSE

Namespace norbeno.FTP
Public Class Utilidades

    Public Shared Sub EnviaFichero(FicheroOrigen As String,
                                   FicheroDestino As String,
                                   ServidorFTP As ServidorFTP)
        Try
            ' The Using block disposes the component on both normal and exception exits.
            Using GestorFTP As New Dart.PowerTCP.SecureFtp.Ftp
                With GestorFTP
                    .Server = ServidorFTP.Servidor
                    .ServerPort = ServidorFTP.Puerto
                    .Security = ServidorFTP.Seguridad
                    .Passive = ServidorFTP.Pasivo
                    .Timeout = ServidorFTP.Timeout
                    .Username = ServidorFTP.Usuario
                    .Password = ServidorFTP.Contraseña
                End With ' GestorFTP

                ' The upload targets FicheroDestino plus ".tmp", so "datos.xml" is written as
                ' "datos.xml.tmp".
                Dim FicheroTransferido As FtpFile =
                    GestorFTP.Put(FicheroOrigen, FicheroDestino & ".tmp")

                ' Any status other than Complete throws before the rename, so the final name never
                ' appears.
                Select Case FicheroTransferido.Status
                    Case FtpFileStatus.Complete
                    Case Else
                        Throw New PKICOAATSE.TSException("Fichero No Transferido. Status: " &
                                                         FicheroTransferido.Status.ToString,
                                                         "FTP_ERROR.NOCOMPLETO")

                End Select

                GestorFTP.Rename(FicheroDestino & ".tmp",
                                 FicheroDestino)
            End Using


        Catch ex As PKICOAATSE.TSException
            Throw ex
        Catch ex As Exception
            Throw New PKICOAATSE.TSException(ex.Message,
                                             ex,
                                             "FTP_ERROR.DESCONOCIDO")
        End Try

    End Sub
End Class
End Namespace
