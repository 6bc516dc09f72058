' Sends mail through an SMTP server that accepts OAuth2 access tokens from the Microsoft identity
' platform. EnviaCorreoOffice365 builds a System.Net.Mail MailMessage from semicolon-separated
' address lists, attachments and alternate views, converts it to a MimeKit message and sends it
' with MailKit. GetOAuthToken supplies the token and caches one per client and tenant pair in a
' shared list for 30 minutes. With a client secret it uses the client-credentials flow, otherwise
' an interactive sign-in.
Imports System.Net.Mail
Imports System.Text
Imports Microsoft.Identity.Client

Namespace norbeno.Correo
Public Class FicheroAdjunto
    Public Property Ruta As String
    Public Property NombreFichero As String
    Public Property Fichero As Byte()
End Class
End Namespace
Namespace norbeno
Public Class CorreoOAuth2
    ''' <summary>
    ''' Cache entry keyed by "ClientId-TenantId"; a FechaCreacion of Nothing means no token has been
    ''' fetched yet.
    ''' </summary>
    Private Class TokenMicrosoft
        Public Property id As String
        Public Property FechaCreacion As DateTime?
        Public Property Token As String
    End Class

    ''' <summary>
    ''' Shared by every call and thread for the life of the process; lookup and insert run under
    ''' SyncLock, and entries are never removed.
    ''' </summary>
    Private Shared ListadoTokens As New List(Of TokenMicrosoft)

    Public Shared Async Function EnviaCorreoOffice365(ByVal ServidorSMTP As String, ByVal ClientId As String, ByVal TenantId As String, ByVal ClientSecret As String, ByVal Remitente As String, ByVal Destinatario As String, ByVal Asunto As String, ByVal Cuerpo As String, ByVal AttachMents As List(Of Attachment), ByVal AlternateViews As List(Of AlternateView), Optional ByVal CC As String = "", Optional ByVal BCC As String = "", Optional ByVal Puerto As Integer = 587, Optional ByVal UsarSSL As Boolean = True, Optional ByVal CuerpoenHTML As Boolean = False, Optional ResponderA As String = "", Optional NombreRemitente As String = "") As Task
        Try
            ' The display name falls back to the sender address.
            If NombreRemitente = "" Then
                NombreRemitente = Remitente
            End If
            ' On these machines every To recipient is replaced by the test address, while CC and
            ' BCC are kept as given.
            If System.Environment.MachineName = "DEVWS01" OrElse System.Environment.MachineName.ToUpper() = "TESTWS81" OrElse System.Environment.MachineName.ToUpper() = "TESTWS10" Then
                Destinatario = "pruebas@correo.example"
            End If
            ' Promotes CC to To when there is no To, so the message has a primary recipient:
            ' Destinatario "" with CC "a@x;b@y" gives two To addresses and no CC.
            If String.IsNullOrEmpty(Destinatario) AndAlso Not String.IsNullOrEmpty(CC) Then
                Destinatario = CC
                CC = ""
            End If
            ' MailMessage rejects line breaks in the subject: the pair and a lone CR or LF are replaced.
            Asunto = Asunto.Replace(Environment.NewLine, " ").Replace(vbCr, " ").Replace(vbLf, " ")
            Dim mail As New MailMessage
            mail.Subject = Asunto
            mail.Body = Cuerpo
            mail.From = New MailAddress(Remitente, NombreRemitente)
            mail.IsBodyHtml = CuerpoenHTML
            ' Empty and blank entries are dropped and the rest trimmed, so "a@x; ;b@y;" yields two
            ' recipients, each using its address as display name; a Nothing Destinatario fails
            ' here and is rewrapped below.
            For Each Dir As String In Destinatario.Split(";"c).Where(Function(d) Not String.IsNullOrWhiteSpace(d))
                mail.To.Add(New MailAddress(Dir.Trim, Dir.Trim, Encoding.UTF8))
            Next
            If Not String.IsNullOrEmpty(CC) Then
                For Each Dir As String In CC.Split(";"c).Where(Function(d) Not String.IsNullOrWhiteSpace(d))
                    mail.CC.Add(Dir.Trim)
                Next
            End If
            If Not String.IsNullOrEmpty(BCC) Then
                For Each Dir As String In BCC.Split(";"c).Where(Function(d) Not String.IsNullOrWhiteSpace(d))
                    mail.Bcc.Add(Dir.Trim)
                Next
            End If
            ' Reply-To defaults to the sender when no address is given.
            If Not String.IsNullOrWhiteSpace(ResponderA) Then
                mail.ReplyToList.Add(New MailAddress(ResponderA, ResponderA, Encoding.UTF8))
            Else
                mail.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente))
            End If
            ' Nothing lists are skipped; the given Attachment and AlternateView objects are added
            ' directly to the message.
            If Not AttachMents Is Nothing Then
                For Each adjunto In AttachMents
                    mail.Attachments.Add(adjunto)
                Next
            End If
            If Not AlternateViews Is Nothing Then
                For Each av In AlternateViews
                    mail.AlternateViews.Add(av)
                Next
            End If
            Using smtpServer As New MailKit.Net.Smtp.SmtpClient
                ' Obtener el token con OAuth2
                Dim token As String = Await GetOAuthToken(ClientId, TenantId, ClientSecret, Remitente)

                ' Changes a process-wide setting, not only this client.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                ' 300000 milliseconds, five minutes.
                smtpServer.Timeout = 300000
                ' UsarSSL asks for STARTTLS on the plain connection.
                Await smtpServer.ConnectAsync(ServidorSMTP, Puerto, If(UsarSSL, MailKit.Security.SecureSocketOptions.StartTls, MailKit.Security.SecureSocketOptions.None))
                ' Usar el token en la conexión SMTP (XOAUTH2), when the server asks for a login
                If smtpServer.Capabilities.HasFlag(MailKit.Net.Smtp.SmtpCapabilities.Authentication) Then
                    Await smtpServer.AuthenticateAsync(New MailKit.Security.SaslMechanismOAuth2(Remitente, token))
                End If
                Await smtpServer.SendAsync(MimeKit.MimeMessage.CreateFromMailMessage(mail))
                Await smtpServer.DisconnectAsync(True)
            End Using
        Catch ex As Exception
            ' Every failure, token errors included, is rewrapped with the original kept as
            ' InnerException.
            Throw New Exception($"Error al enviar correo: {ex.Message}", ex)
        End Try
    End Function

    Private Shared Async Function GetOAuthToken(ClientId As String, TenantId As String, ClientSecret As String, Remitente As String) As Task(Of String)
        ' Buscar token existente y si no existe, crear uno
        Dim TokenMS As TokenMicrosoft
        SyncLock ListadoTokens
            ' Remitente is not part of the key, so different senders using the same client and
            ' tenant share one cached token.
            TokenMS = ListadoTokens.FirstOrDefault(Function(x) x.id = ClientId & "-" & TenantId)
            If TokenMS Is Nothing Then
                TokenMS = New TokenMicrosoft() With {.id = ClientId & "-" & TenantId}
                ListadoTokens.Add(TokenMS)
            End If
        End SyncLock
        ' Verificar si el token existe y no ha caducado (hace menos de 30 minutos)
        If Not TokenMS.FechaCreacion.HasValue OrElse (DateTime.UtcNow.Subtract(TokenMS.FechaCreacion.Value).TotalMinutes > 30) Then
            Dim result As AuthenticationResult = Nothing
            ' Si se proporciona un ClientSecret, usamos flujo de credenciales de cliente
            Dim scopes As String() = New String() {"https://outlook.office365.com/.default"}
            ' On success this branch returns, so the public-client flow below runs only when no
            ' secret is given; only MsalServiceException is rewrapped, other errors propagate
            ' unchanged.
            If Not String.IsNullOrEmpty(ClientSecret) Then
                Dim clientApp = ConfidentialClientApplicationBuilder.Create(ClientId).WithAuthority(AzureCloudInstance.AzurePublic, TenantId, True).WithClientSecret(ClientSecret).Build()
                Try
                    result = Await clientApp.AcquireTokenForClient(scopes).ExecuteAsync()
                    TokenMS.Token = result.AccessToken
                    TokenMS.FechaCreacion = DateTime.UtcNow
                    Return result.AccessToken
                Catch ex As MsalServiceException
                    Throw New Exception($"Error al obtener token con credenciales de cliente: {ex.Message}", ex)
                End Try
            End If

            ' De lo contrario, usamos flujo de aplicación pública (interacción del usuario)
            Dim publicClientApp = PublicClientApplicationBuilder.Create(ClientId).WithAuthority(AzureCloudInstance.AzurePublic, TenantId, True).Build()

            Try
                ' Opens an interactive sign-in, which needs a user and a desktop session to
                ' complete.
                result = Await publicClientApp.AcquireTokenInteractive(scopes).ExecuteAsync()
                TokenMS.Token = result.AccessToken
                TokenMS.FechaCreacion = DateTime.UtcNow
                Return result.AccessToken
            Catch ex As MsalServiceException
                Throw New Exception($"Error al obtener token interactivo: {ex.Message}", ex)
            End Try
        Else
            ' The cached token is returned without contacting the identity service.
            Return TokenMS.Token
        End If
    End Function

End Class
End Namespace
