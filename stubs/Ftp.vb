' Stand-in for the commercial Dart.PowerTCP.SecureFtp client used by src/FTP. Only the members that
' the library calls; the transfers are real FTP, handed on to the framework's FtpWebRequest.
Imports System.Net

Namespace Dart.PowerTCP.SecureFtp
    Public Enum Security
        None
    End Enum

    Public Enum FtpFileStatus
        Complete
        ''' <summary>The server did not confirm the end of the transfer.</summary>
        Incomplete
    End Enum

    Public Class FtpFile
        Public Property Status As FtpFileStatus
    End Class

    Public Class Ftp
        Inherits System.ComponentModel.Component

        Public Property Server As String
        Public Property ServerPort As Integer = 21
        Public Property Security As Security
        Public Property Passive As Boolean
        ''' <summary>Milliseconds.</summary>
        Public Property Timeout As Integer = 10000
        Public Property Username As String
        Public Property Password As String

        Private Function CreaPeticion(RutaRemota As String, Metodo As String) As FtpWebRequest
            Dim peticion As FtpWebRequest = WebRequest.Create("ftp://" & Server & ":" & ServerPort & "/" & RutaRemota)
            peticion.Method = Metodo
            peticion.UsePassive = Passive
            peticion.UseBinary = True
            peticion.KeepAlive = False
            peticion.Timeout = Timeout
            peticion.ReadWriteTimeout = Timeout
            peticion.Credentials = New NetworkCredential(Username, Password)
            Return peticion
        End Function

        Public Function Put(FicheroLocal As String, FicheroRemoto As String) As FtpFile
            Dim peticion As FtpWebRequest = CreaPeticion(FicheroRemoto, WebRequestMethods.Ftp.UploadFile)
            Dim datos As Byte() = IO.File.ReadAllBytes(FicheroLocal)
            peticion.ContentLength = datos.Length
            Using destino As IO.Stream = peticion.GetRequestStream()
                destino.Write(datos, 0, datos.Length)
            End Using
            Using respuesta As FtpWebResponse = peticion.GetResponse()
                Dim resultado As New FtpFile
                If respuesta.StatusCode = FtpStatusCode.ClosingData OrElse respuesta.StatusCode = FtpStatusCode.FileActionOK Then
                    resultado.Status = FtpFileStatus.Complete
                Else
                    resultado.Status = FtpFileStatus.Incomplete
                End If
                Return resultado
            End Using
        End Function

        Public Sub Rename(NombreActual As String, NombreNuevo As String)
            Dim peticion As FtpWebRequest = CreaPeticion(NombreActual, WebRequestMethods.Ftp.Rename)
            ' FtpWebRequest reads the new name from the old one's folder; both names are given from
            ' the login folder.
            peticion.RenameTo = String.Concat(Enumerable.Repeat("../", NombreActual.Split("/"c).Length - 1)) & NombreNuevo
            Using respuesta As FtpWebResponse = peticion.GetResponse()
            End Using
        End Sub
    End Class
End Namespace
