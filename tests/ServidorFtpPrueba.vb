Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' vsftpd from Debian's packages on 127.0.0.1, started with its own configuration in a temporary
''' folder: anonymous users may upload to and rename in the folder "subida".
''' </summary>
Public Class ServidorFtpPrueba
    Implements IDisposable

    ''' <summary>
    ''' The port is chosen free on loopback, and the server is configured to listen on it.
    ''' </summary>
    Public ReadOnly Puerto As Integer
    ''' <summary>
    ''' This is the "subida" folder inside the FTP root, where uploads land.
    ''' </summary>
    Public ReadOnly Carpeta As String
    Private ReadOnly Proceso As Process
    Private ReadOnly Raiz As String
    Private ReadOnly Configuracion As String

    Public Sub New()
        Dim Libre As New TcpListener(IPAddress.Loopback, 0)
        Libre.Start()
        Puerto = CType(Libre.LocalEndpoint, IPEndPoint).Port
        Libre.Stop()
        Raiz = norbeno.Utilidades.ObtieneDirectorioAleatorio()
        Carpeta = Path.Combine(Raiz, "subida")
        Directory.CreateDirectory(Carpeta)
        ' The root stays 755 while "subida" is 777, so the anonymous FTP account can write only in
        ' "subida".
        Process.Start("chmod", "755 " & Raiz).WaitForExit()
        Process.Start("chmod", "777 " & Carpeta).WaitForExit()
        ' The folder named by secure_chroot_dir must exist before vsftpd starts.
        Directory.CreateDirectory("/var/run/vsftpd/empty")
        ' The configuration file sits beside Raiz rather than inside it, so it is not served and
        ' Dispose deletes it separately.
        Configuracion = Path.Combine(Path.GetDirectoryName(Raiz), Path.GetFileName(Raiz) & ".conf")
        ' background=NO keeps vsftpd in the foreground, so Proceso is the server itself and Kill
        ' stops it.
        File.WriteAllText(Configuracion, String.Join(vbLf, {
            "listen=YES", "listen_address=127.0.0.1", "listen_port=" & Puerto, "background=NO",
            "anonymous_enable=YES", "no_anon_password=YES", "anon_root=" & Raiz, "local_enable=NO",
            "write_enable=YES", "anon_upload_enable=YES", "anon_other_write_enable=YES", "anon_umask=022",
            "pasv_enable=YES", "port_enable=YES", "connect_from_port_20=NO", "seccomp_sandbox=NO",
            "secure_chroot_dir=/var/run/vsftpd/empty"}) & vbLf)
        Proceso = Process.Start(New ProcessStartInfo("/usr/sbin/vsftpd", Configuracion) With {.UseShellExecute = False})
        ' Waits up to 50 × 100 ms, about 5 seconds, for a connection to succeed; after that the
        ' constructor returns anyway.
        For i = 1 To 50
            Try
                Using c As New TcpClient("127.0.0.1", Puerto)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Proceso.Kill()
        ' Waiting for the process to exit before deleting keeps the server from still holding the
        ' folder.
        Proceso.WaitForExit()
        Directory.Delete(Raiz, True)
        File.Delete(Configuracion)
    End Sub
End Class
