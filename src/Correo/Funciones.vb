Imports System.Net
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports norbeno.Extensiones

Namespace norbeno.Correo
	Public Class Funciones
		''' <summary>
		''' Chooses between two ways of sending, based on the attachments. When the zip branch is
		''' taken, the zip is not attached; its HTML becomes the body and Cuerpo and CuerpoenHTML
		''' are not used for the message content. Errors during extraction or file reading in that
		''' branch reach the caller unwrapped, because this method has no Catch of its own.
		''' </summary>
		Public Shared Sub EnviaCorreoCompruebaHTML(ByVal ServidorSMTP As String, ByVal Remitente As String, ByVal Destinatario As String, ByVal Asunto As String, ByVal Cuerpo As String, ByVal FicherosAdjuntos As System.IO.MemoryStream(), ByVal NombreFicherosAdjuntos() As String, Optional ByVal CC As String = "", Optional ByVal BCC As String = "", Optional ByVal CuentaCorreo As String = "", Optional ByVal ContraseñaCorreo As String = "", Optional ByVal Puerto As Integer = 25, Optional ByVal UsarSSL As Boolean = False, Optional ByVal CuerpoenHTML As Boolean = False, Optional ByVal ResponderA As String = "", Optional ByVal NombreRemitente As String = "")

			' The zip branch needs exactly one stream and a first name ending in ".html.zip", for
			' example "informe.html.zip". In that case NombreFicherosAdjuntos must not be Nothing,
			' or EndsWith is called on nothing and fails. Count on the array is the LINQ
			' extension, so it equals the array length.
			If FicherosAdjuntos IsNot Nothing AndAlso FicherosAdjuntos.Count = 1 AndAlso NombreFicherosAdjuntos(0).EndsWith(".html.zip") Then
				'Extraemos
				Dim directorioRuta As String = Utilidades.ObtieneDirectorioAleatorio()
				' The Try/Finally exists only so the random extraction directory is removed
				' whether or not the send succeeds.
				Try
					' Unpacks the whole zip from the stream into the temporary directory. The
					' following lines expect at least one .html file at the top level and at least
					' one subdirectory holding the images.
					zip.ExtraeTodoDeZip(FicherosAdjuntos(0), directorioRuta, False)
					'Primero el que tenga el codigo html
					Dim ficheroHtml As String = IO.Directory.GetFiles(directorioRuta, "*.html")(0)
					' The page is read as UTF-8 bytes, so the zipped HTML must be UTF-8 encoded
					' for accented text to survive.
					Dim codigoHtml As String = System.Text.Encoding.UTF8.GetString(IO.File.ReadAllBytes(ficheroHtml))
					'Creamos el AlternateView para aplicarle el contenido html
					Dim alternateView As System.Net.Mail.AlternateView
					' The HTML goes into an AlternateView rather than into Body, because
					' LinkedResources, and therefore inline images, can only hang off an
					' AlternateView.
					alternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(codigoHtml, Nothing, "text/html")
					'Aplicamos los recursos de las imagenes
					Dim directorioImagenes As String = IO.Directory.GetDirectories(directorioRuta)(0)
					Dim imagenes() As String = IO.Directory.GetFiles(directorioImagenes)
					For Each imagen As String In imagenes
						' The MIME type is built from the extension: "logo.png" gives ".png", Trim
						' drops the dot, and the result is "image/png". The bytes are copied into
						' a MemoryStream, so the image stays usable after the directory is deleted
						' in Finally.
						Dim linkIMG As New System.Net.Mail.LinkedResource(New IO.MemoryStream(IO.File.ReadAllBytes(imagen)), "image/" & IO.Path.GetExtension(imagen).Trim("."c))
						' The Content-ID is the file name without its extension, so the HTML must
						' reference the image as cid:logo for the file "logo.png".
						linkIMG.ContentId = IO.Path.GetFileNameWithoutExtension(imagen)
						alternateView.LinkedResources.Add(linkIMG)
					Next
					Dim listaAlternateViews As New List(Of System.Net.Mail.AlternateView)
					listaAlternateViews.Add(alternateView)
					' Attachments are passed as Nothing and CuerpoenHTML as True, so the message
					' carries only the HTML view, its linked images and Cuerpo as the plain Body.
					EnviaCorreoHtml(ServidorSMTP, Remitente, Destinatario, Asunto, Cuerpo, Nothing, listaAlternateViews, CC, BCC, CuentaCorreo, ContraseñaCorreo, Puerto, UsarSSL, True, ResponderA, NombreRemitente)
				Finally
					' Deleting recursively removes everything extracted. Send has already finished
					' by this point, and the images were copied into memory streams.
					IO.Directory.Delete(directorioRuta, True)
				End Try
			Else
				' The non-zip case goes to the EnviaCorreo overload that pairs memory streams with
				' names by index, with all other options passed through unchanged.
				EnviaCorreo(ServidorSMTP, Remitente, Destinatario, Asunto, Cuerpo, FicherosAdjuntos, NombreFicherosAdjuntos, CC, BCC, CuentaCorreo, ContraseñaCorreo, Puerto, UsarSSL, CuerpoenHTML, ResponderA, NombreRemitente)
			End If

		End Sub

		''' <summary>
		''' Sends a message built from caller-supplied Attachment and AlternateView objects, which
		''' are added as they are. This is how EnviaCorreoCompruebaHTML delivers an HTML body with
		''' inline images.
		''' </summary>
		Public Shared Sub EnviaCorreoHtml(ByVal ServidorSMTP As String, ByVal Remitente As String, ByVal Destinatario As String,
										  ByVal Asunto As String, ByVal Cuerpo As String, ByVal AttachMents As List(Of Attachment),
										  ByVal AlternateViews As List(Of AlternateView),
										  Optional ByVal CC As String = "",
										  Optional ByVal BCC As String = "",
										  Optional ByVal CuentaCorreo As String = "",
										  Optional ByVal ContraseñaCorreo As String = "",
										  Optional ByVal Puerto As Integer = 25,
										  Optional ByVal UsarSSL As Boolean = False,
										  Optional ByVal CuerpoenHTML As Boolean = False,
										  Optional ByVal ResponderA As String = "",
										  Optional ByVal NombreRemitente As String = "")

			' Any exception from address parsing, the SMTP connection or Send is caught below and
			' rethrown with its message kept.
			Try
				' In VB, comparing a string with "" is also True when the string is Nothing, so a
				' missing display name falls back to the sender address.
				If NombreRemitente = "" Then
					NombreRemitente = Remitente
				End If

				' On the listed machine names, every To address is replaced by a single fixed
				' address. CC and BCC are left as they are. The first name is compared as written,
				' and the other two after ToUpper.
				If Environment.MachineName = "WIN81PDEQUIPO" Or (Environment.MachineName.ToUpper() = "INTI81") OrElse (Environment.MachineName.ToUpper() = "INTI10") Then
					Destinatario = "pruebas@correo-pruebas.example"
				End If
				' MailMessage rejects subjects that contain line breaks. Only the exact
				' Environment.NewLine sequence is turned into a space, so a lone line feed is not
				' replaced.
				Asunto = Asunto.Replace(Environment.NewLine, " ")

				Dim mensaje As New MailMessage
				mensaje.Body = Cuerpo
				mensaje.Subject = Asunto
				Dim listadestinatarios() As String = Destinatario.Split(";")
				For Each destin As String In listadestinatarios
					Destinatario = destin
					If Destinatario.Trim() <> "" Then
						mensaje.To.Add(New MailAddress(Destinatario.Trim(), Destinatario.Trim()))
					End If
				Next
				' The body is encoded with the platform's default encoding, not UTF-8.
				mensaje.BodyEncoding = System.Text.Encoding.Default
				' IsNullOrWhiteSpace already covers Nothing, so an empty, blank or missing
				' ResponderA replies to the sender.
				If ResponderA Is Nothing OrElse String.IsNullOrWhiteSpace(ResponderA) Then
					mensaje.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente))
				Else
					' With ResponderA set, replies list ResponderA first and then the sender, so
					' both receive the reply.
					mensaje.ReplyToList.Add(New MailAddress(ResponderA, ResponderA))
					mensaje.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente))
				End If

				mensaje.Sender = New MailAddress(Remitente, NombreRemitente)
				mensaje.From = New MailAddress(Remitente, NombreRemitente)
				mensaje.IsBodyHtml = CuerpoenHTML

				' CC entries are split on ';' but not trimmed, unlike the To entries. Empty pieces
				' from doubled or trailing semicolons are skipped, and each piece is parsed by
				' MailAddressCollection.Add. A CC of Nothing counts as "" and adds nothing.
				If CC <> "" Then
					Dim acc() As String = CC.Split(";")
					For Each c As String In acc
						If c <> "" Then
							mensaje.CC.Add(c)
						End If
					Next
				End If

				If BCC <> "" Then
					Dim lBCC() As String = BCC.Split(";")
					For Each b As String In lBCC
						If b <> "" Then
							mensaje.Bcc.Add(b)
						End If
					Next
				End If
				' Attachment objects are added as passed, not copied. Their streams are read when
				' Send runs, so they must stay open until then.
				If AttachMents IsNot Nothing Then
					For Each attachment As Attachment In AttachMents
						mensaje.Attachments.Add(attachment)
					Next
				End If

				If AlternateViews IsNot Nothing Then
					For Each alternateview As AlternateView In AlternateViews
						mensaje.AlternateViews.Add(alternateview)
					Next
				End If

				' The host is only set when ServidorSMTP is not empty. Otherwise SmtpClient keeps
				' whatever host its application configuration supplies.
				Dim clienteCorreo As New SmtpClient
				If ServidorSMTP <> "" Then
					clienteCorreo.Host = ServidorSMTP
				End If

				clienteCorreo.Port = Puerto

				' Credentials are only set when an account name is given. ContraseñaCorreo is
				' ignored when CuentaCorreo is empty.
				If CuentaCorreo <> "" Then
					clienteCorreo.Credentials = New NetworkCredential(CuentaCorreo, ContraseñaCorreo)
				End If

				clienteCorreo.EnableSsl = UsarSSL
				' This sets the protocol for the whole process, not only for this client, and it
				' is set again on every call.
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				' The callback is also process-wide. It accepts a server certificate only when
				' SslPolicyErrors is None, and it replaces any callback that other code installed
				' earlier.
				ServicePointManager.ServerCertificateValidationCallback =
						New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)
				' Send blocks until the server accepts the message or the client's timeout
				' elapses. No timeout is set here, so the SmtpClient default applies.
				clienteCorreo.Send(mensaje)

			Catch ex As Exception
				' The rethrown exception is a plain Exception. A caller that wants to catch
				' SmtpException must look at InnerException.
				Throw New Exception(ex.Message, ex)
			End Try

		End Sub

        ''' <summary>
        ''' This overload takes ready-made attachments and views, plus two extra choices: a domain
        ''' for the credentials and a protocol parameter. It is the only overload here that moves CC
        ''' into To when To is empty, and the only one that extends the client timeout.
        ''' </summary>
        Public Shared Sub EnviaCorreo(ByVal ServidorSMTP As String, ByVal Remitente As String, ByVal Destinatario As String, ByVal Asunto As String, ByVal Cuerpo As String, ByVal AttachMents As List(Of Attachment), ByVal AlternateViews As List(Of AlternateView), Optional ByVal CC As String = "", Optional ByVal BCC As String = "", Optional ByVal CuentaCorreo As String = "", Optional ByVal ContraseñaCorreo As String = "", Optional ByVal Puerto As Integer = 25, Optional ByVal UsarSSL As Boolean = False, Optional ByVal CuerpoenHTML As Boolean = False, Optional ByVal ResponderA As String = "", Optional ByVal CredencialesConDominio As Boolean = False, Optional ByVal ProtocoloSeguridad As SecurityProtocolType = SecurityProtocolType.Tls, Optional ByVal NombreRemitente As String = "")

			Try
				If NombreRemitente = "" Then
					NombreRemitente = Remitente
				End If

				' As in the other overloads that do this, a match on the listed machine names
				' sends all To mail to one fixed address. This happens before the CC fallback
				' below.
				If Environment.MachineName = "WIN81PDEQUIPO" Or (Environment.MachineName.ToUpper() = "INTI81") OrElse (Environment.MachineName.ToUpper() = "INTI10") Then
					Destinatario = "pruebas@correo-pruebas.example"
				End If
				If Destinatario.NothingAVacio = "" And CC.NothingAVacio <> "" Then

					Destinatario = CC

					CC = ""

				End If
				Asunto = Asunto.Replace(Environment.NewLine, " ")

				Dim mensaje As New MailMessage
				mensaje.Subject = Asunto
				mensaje.Body = Cuerpo
				' From is assigned again further down with UTF-8 display-name encoding. That later
				' value is the one sent.
				mensaje.From = New MailAddress(Remitente, NombreRemitente)
				Dim Destinatarios() As String = Destinatario.Split(";")

				For Each d As String In Destinatarios
					d = d.Trim()
					If d <> "" Then
						mensaje.To.Add(New MailAddress(d, d, System.Text.Encoding.UTF8))
					End If
				Next

				mensaje.BodyEncoding = System.Text.Encoding.Default

				' Unlike the other overloads, a non-empty ResponderA here replaces the sender in
				' Reply-To instead of being added alongside it.
				If ResponderA Is Nothing OrElse String.IsNullOrWhiteSpace(ResponderA) Then
					mensaje.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente))
				Else
					mensaje.ReplyToList.Add(New MailAddress(ResponderA, ResponderA, System.Text.Encoding.UTF8))
				End If

				mensaje.Sender = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.From = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.IsBodyHtml = CuerpoenHTML

				' CC is read after the fallback above, so it is empty here whenever it was moved
				' into To.
				If CC <> "" Then
					Dim acc() As String = CC.Split(";")
					For Each c As String In acc
						If c <> "" Then
							mensaje.CC.Add(c)
						End If
					Next
				End If

				If BCC <> "" Then
					Dim lBCC() As String = BCC.Split(";")
					For Each b As String In lBCC
						If b <> "" Then
							mensaje.Bcc.Add(b)
						End If
					Next
				End If

				' Attachments and alternate views are used as given. Their streams must remain
				' readable until Send.
				If AttachMents IsNot Nothing Then
					For Each attachment As Attachment In AttachMents
						mensaje.Attachments.Add(attachment)
					Next
				End If

				If AlternateViews IsNot Nothing Then
					For Each alternateview As AlternateView In AlternateViews
						mensaje.AlternateViews.Add(alternateview)
					Next
				End If

				Dim clienteCorreo As New SmtpClient
				If ServidorSMTP <> "" Then
					clienteCorreo.Host = ServidorSMTP
				End If

				clienteCorreo.Port = Puerto

				If CuentaCorreo <> "" Then
					If CredencialesConDominio Then
						clienteCorreo.Credentials = New NetworkCredential(CuentaCorreo, ContraseñaCorreo, CuentaCorreo.Split("@"c)(1))
					Else
						clienteCorreo.Credentials = New NetworkCredential(CuentaCorreo, ContraseñaCorreo)
					End If

				End If

				clienteCorreo.EnableSsl = UsarSSL
				' The process-wide protocol is set to TLS 1.2 here as in the other methods.
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				ServicePointManager.ServerCertificateValidationCallback =
						New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)
				' The timeout is in milliseconds: 300000 ms is 5 minutes for the synchronous Send.
				clienteCorreo.Timeout = 300000
				clienteCorreo.Send(mensaje)

			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			End Try

		End Sub

        ''' <summary>
        ''' Attaches in-memory streams, pairing FicherosAdjuntos(i) with NombreFicherosAdjuntos(i)
        ''' by index. The names array therefore needs at least as many entries as the streams array.
        ''' EnviaCorreoCompruebaHTML falls back to this overload.
        ''' </summary>
        Public Shared Sub EnviaCorreo(ByVal ServidorSMTP As String, ByVal Remitente As String, ByVal Destinatario As String, ByVal Asunto As String, ByVal Cuerpo As String, ByVal FicherosAdjuntos As IO.MemoryStream(), ByVal NombreFicherosAdjuntos() As String, Optional ByVal CC As String = "", Optional ByVal BCC As String = "", Optional ByVal CuentaCorreo As String = "", Optional ByVal ContraseñaCorreo As String = "", Optional ByVal Puerto As Integer = 25, Optional ByVal UsarSSL As Boolean = False, Optional ByVal CuerpoenHTML As Boolean = False, Optional ByVal ResponderA As String = "", Optional ByVal NombreRemitente As String = "")

            Try
                If NombreRemitente = "" Then
                    NombreRemitente = Remitente
                End If

                ' On the listed machine names, To is redirected to one fixed address, while CC and
                ' BCC still receive the message.
                If Environment.MachineName = "WIN81PDEQUIPO" Or (Environment.MachineName.ToUpper() = "INTI81") OrElse (Environment.MachineName.ToUpper() = "INTI10") Then
                    Destinatario = "pruebas@correo-pruebas.example"
                End If
                Asunto = Asunto.Replace(Environment.NewLine, " ")

                Dim mensaje As New MailMessage
                mensaje.Body = Cuerpo
                mensaje.Subject = Asunto
                ' A semicolon-separated recipient string is split, blank pieces are skipped, and
                ' each address is trimmed and reused as its UTF-8 encoded display name.
                Dim listadestinatarios() As String = Destinatario.Split(";")
                For Each destin As String In listadestinatarios
                    Destinatario = destin
                    If Destinatario.Trim() <> "" Then
                        mensaje.To.Add(New MailAddress(Destinatario.Trim(), Destinatario.Trim(), System.Text.Encoding.UTF8))
                    End If
                Next
                mensaje.BodyEncoding = System.Text.Encoding.Default
                ' A blank or missing ResponderA means replies go to the sender only. Otherwise
                ' ResponderA comes first, followed by the sender.
                If ResponderA Is Nothing OrElse String.IsNullOrWhiteSpace(ResponderA) Then
                    mensaje.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8))
                Else
                    mensaje.ReplyToList.Add(New MailAddress(ResponderA, ResponderA, System.Text.Encoding.UTF8))
                    mensaje.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8))
                End If

                mensaje.Sender = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
                mensaje.From = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
                mensaje.IsBodyHtml = CuerpoenHTML

                If CC <> "" Then
                    Dim acc() As String = CC.Split(";")
                    For Each c As String In acc
                        If c <> "" Then
                            mensaje.CC.Add(c)
                        End If
                    Next
                End If

                If BCC <> "" Then
                    Dim lBCC() As String = BCC.Split(";")
                    For Each b As String In lBCC
                        If b <> "" Then
                            mensaje.Bcc.Add(b)
                        End If
                    Next
                End If
                ' Each stream is named with the matching entry. The stream is read during Send, so
                ' the caller must keep it open and positioned at the data until then.
                If FicherosAdjuntos IsNot Nothing Then
                    Dim A As Attachment
                    For i = 0 To FicherosAdjuntos.Count - 1
                        A = New Attachment(FicherosAdjuntos(i), NombreFicherosAdjuntos(i))
                        mensaje.Attachments.Add(A)
                    Next
                End If

                Dim clienteCorreo As New SmtpClient
                If ServidorSMTP <> "" Then
                    clienteCorreo.Host = ServidorSMTP
                End If

                clienteCorreo.Port = Puerto

                If CuentaCorreo <> "" Then
                    ' Setting UseDefaultCredentials to False also clears Credentials, so it has to
                    ' come before the assignment below or the explicit account would be lost.
                    clienteCorreo.UseDefaultCredentials = False
                    clienteCorreo.Credentials = New NetworkCredential(CuentaCorreo, ContraseñaCorreo)
                End If

                clienteCorreo.EnableSsl = UsarSSL
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ServicePointManager.ServerCertificateValidationCallback =
                        New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)

                clienteCorreo.Send(mensaje)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Attaches files by path. Unlike the overloads above, it has no machine-name redirect, so
        ''' recipients are used exactly as given.
        ''' </summary>
        Public Shared Sub EnviaCorreo(ByVal ServidorSMTP As String, ByVal Remitente As String, ByVal Destinatario As String, ByVal Asunto As String, ByVal Cuerpo As String, ByVal FicherosAdjuntos As List(Of String), Optional ByVal CC As String = "", Optional ByVal BCC As String = "", Optional ByVal CuentaCorreo As String = "", Optional ByVal ContraseñaCorreo As String = "", Optional ByVal Puerto As Integer = 25, Optional ByVal UsarSSL As Boolean = False, Optional ByVal CuerpoenHTML As Boolean = False, Optional ByVal ResponderA As String = "", Optional ByVal NombreRemitente As String = "")

            Try
                If NombreRemitente = "" Then
                    NombreRemitente = Remitente
                End If
                Asunto = Asunto.Replace(Environment.NewLine, " ")

                Dim mensaje As New MailMessage
                mensaje.Body = Cuerpo
                mensaje.Subject = Asunto
				' Recipients are split on ';', trimmed, and empty pieces dropped, with each
				' address used as its own display name.
				Dim listadestinatarios() As String = Destinatario.Split(";")
				For Each destin As String In listadestinatarios
					Destinatario = destin
					If Destinatario.Trim() <> "" Then
						mensaje.To.Add(New MailAddress(Destinatario.Trim(), Destinatario.Trim(), System.Text.Encoding.UTF8))
					End If
				Next
				mensaje.BodyEncoding = System.Text.Encoding.Default
				' With a blank ResponderA, only the sender is in Reply-To. Otherwise ResponderA is
				' listed first and the sender second.
				If ResponderA Is Nothing OrElse String.IsNullOrWhiteSpace(ResponderA) Then
					mensaje.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8))
				Else
					mensaje.ReplyToList.Add(New MailAddress(ResponderA, ResponderA, System.Text.Encoding.UTF8))
					mensaje.ReplyToList.Add(New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8))
				End If

				mensaje.Sender = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.From = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.IsBodyHtml = CuerpoenHTML

				If CC <> "" Then
					Dim acc() As String = CC.Split(";")
					For Each c As String In acc
						If c <> "" Then
							mensaje.CC.Add(c)
						End If
					Next
				End If

				If BCC <> "" Then
					Dim lBCC() As String = BCC.Split(";")
					For Each b As String In lBCC
						If b <> "" Then
							mensaje.Bcc.Add(b)
						End If
					Next
				End If
				' Paths that do not exist are skipped without any error, so a message can go out
				' with fewer attachments than requested. Attachment(path) opens the file and names
				' the attachment after it.
				If FicherosAdjuntos IsNot Nothing Then
                    Dim A As Attachment
                    For i = 0 To FicherosAdjuntos.Count - 1
                        If System.IO.File.Exists(FicherosAdjuntos(i)) Then
                            A = New Attachment(FicherosAdjuntos(i))
                            mensaje.Attachments.Add(A)
                        End If
                    Next
                End If

                Dim clienteCorreo As New SmtpClient
                If ServidorSMTP <> "" Then
                    clienteCorreo.Host = ServidorSMTP
                End If

                clienteCorreo.Port = Puerto

                If CuentaCorreo <> "" Then
                    clienteCorreo.Credentials = New NetworkCredential(CuentaCorreo, ContraseñaCorreo)
                End If

                clienteCorreo.EnableSsl = UsarSSL
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ServicePointManager.ServerCertificateValidationCallback =
                        New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)

                clienteCorreo.Send(mensaje)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)

            End Try
        End Sub

		''' <summary>
		''' Takes recipients as a list, and each entry is added with no split, trim or empty check.
		''' Every entry must be a single valid address, and a Nothing list fails in the For Each and
		''' is rethrown wrapped.
		''' </summary>
		Public Shared Sub EnviaCorreo(ByVal servidorSMTP As String, ByVal remitente As String, ByVal destinatarios As List(Of String), ByVal asunto As String, ByVal cuerpo As String, ByVal ficherosAdjuntos As List(Of String), Optional ByVal cc As String = "", Optional ByVal bcc As String = "", Optional ByVal cuentaCorreo As String = "", Optional ByVal contraseñaCorreo As String = "", Optional ByVal puerto As Integer = 25, Optional ByVal usarSSL As Boolean = False, Optional ByVal cuerpoEsHTML As Boolean = False, Optional ByVal responderA As String = "", Optional ByVal NombreRemitente As String = "")
			Try
				If NombreRemitente = "" Then NombreRemitente = remitente
				asunto = asunto.Replace(Environment.NewLine, " ")
				Dim mensaje As New MailMessage
				mensaje.Body = cuerpo
				mensaje.Subject = asunto
				For Each destin As String In destinatarios
					mensaje.To.Add(New MailAddress(destin, destin, System.Text.Encoding.UTF8))
				Next
				mensaje.BodyEncoding = System.Text.Encoding.Default
				' Same Reply-To rule as above: blank means sender only, and otherwise ResponderA
				' is added before the sender.
				If responderA Is Nothing OrElse String.IsNullOrWhiteSpace(responderA) Then
					mensaje.ReplyToList.Add(New MailAddress(remitente, NombreRemitente, System.Text.Encoding.UTF8))
				Else
					mensaje.ReplyToList.Add(New MailAddress(responderA, responderA, System.Text.Encoding.UTF8))
					mensaje.ReplyToList.Add(New MailAddress(remitente, NombreRemitente, System.Text.Encoding.UTF8))
				End If

				mensaje.Sender = New MailAddress(remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.From = New MailAddress(remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.IsBodyHtml = cuerpoEsHTML
				If cc <> "" Then
					Dim acc() As String = cc.Split(";")
					For Each c As String In acc
						If c <> "" Then
							mensaje.CC.Add(c)
						End If
					Next
				End If
				If bcc <> "" Then
					Dim lBCC() As String = bcc.Split(";")
					For Each b As String In lBCC
						If b <> "" Then
							mensaje.Bcc.Add(b)
						End If
					Next
				End If
				' Missing files are skipped silently. Existing ones are attached under their own
				' file name.
				If ficherosAdjuntos IsNot Nothing Then
					Dim A As Attachment
					For i = 0 To ficherosAdjuntos.Count - 1
						If System.IO.File.Exists(ficherosAdjuntos(i)) Then
							A = New Attachment(ficherosAdjuntos(i))
							mensaje.Attachments.Add(A)
						End If
					Next
				End If

				' The SmtpClient setup matches the other overloads: host only if given, the port
				' as passed, credentials only when an account is given, and process-wide TLS
				' settings.
				Dim clienteCorreo As New SmtpClient
				If servidorSMTP <> "" Then
					clienteCorreo.Host = servidorSMTP
				End If
				clienteCorreo.Port = puerto

				If cuentaCorreo <> "" Then
					clienteCorreo.Credentials = New NetworkCredential(cuentaCorreo, contraseñaCorreo)
				End If

				clienteCorreo.EnableSsl = usarSSL
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				ServicePointManager.ServerCertificateValidationCallback =
						New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)
				clienteCorreo.Send(mensaje)

			Catch ex As Exception
				Throw New Exception(ex.Message, ex)

			End Try

		End Sub


        ''' <summary>
        ''' Takes attachment paths in an ArrayList, so each element is late-bound and should be a
        ''' path string. This overload never sets IsBodyHtml, so the body is always sent as plain
        ''' text, and Reply-To is always the sender.
        ''' </summary>
        Public Shared Sub EnviaCorreo(ByVal ServidorSMTP As String, ByVal Remitente As String, ByVal Destinatario As String, ByVal Asunto As String, ByVal Cuerpo As String, Optional ByVal FicherosAdjuntos As ArrayList = Nothing, Optional ByVal CC As String = "", Optional ByVal BCC As String = "", Optional ByVal CuentaCorreo As String = "", Optional ByVal ContraseñaCorreo As String = "", Optional ByVal Puerto As Integer = 25, Optional ByVal UsarSSL As Boolean = False, Optional ByVal NombreRemitente As String = "")

            Try
                If NombreRemitente = "" Then
                    NombreRemitente = Remitente
                End If
                Asunto = Asunto.Replace(Environment.NewLine, " ")

                Dim mensaje As New MailMessage
                mensaje.Body = Cuerpo
                mensaje.Subject = Asunto
				' The recipient string is split on ';', and blank pieces are skipped after
				' trimming.
				Dim listadestinatarios() As String = Destinatario.Split(";")
				For Each destin As String In listadestinatarios
					Destinatario = destin
					If Destinatario.Trim() <> "" Then
						mensaje.To.Add(New MailAddress(Destinatario.Trim(), Destinatario.Trim(), System.Text.Encoding.UTF8))
					End If
				Next
				mensaje.BodyEncoding = System.Text.Encoding.Default
				' This uses the single ReplyTo property instead of ReplyToList. There is no
				' ResponderA parameter, so replies always go to the sender.
				mensaje.ReplyTo = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.Sender = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
				mensaje.From = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
				If CC <> "" Then
					Dim acc() As String = CC.Split(";")
					For Each c As String In acc
						If c <> "" Then
							mensaje.CC.Add(c)
						End If
					Next
				End If
				If BCC <> "" Then
					Dim lBCC() As String = BCC.Split(";")
					For Each b As String In lBCC
						If b <> "" Then
							mensaje.Bcc.Add(b)
						End If
					Next
				End If
				' FicherosAdjuntos defaults to Nothing, which means no attachments. Entries naming
				' missing files are skipped without error.
				If FicherosAdjuntos IsNot Nothing Then
					Dim A As Attachment
					For i = 0 To FicherosAdjuntos.Count - 1
						If System.IO.File.Exists(FicherosAdjuntos(i)) Then
							A = New Attachment(FicherosAdjuntos(i))
							mensaje.Attachments.Add(A)
						End If
					Next
				End If

				Dim clienteCorreo As New SmtpClient
				If ServidorSMTP <> "" Then
					clienteCorreo.Host = ServidorSMTP
				End If

				clienteCorreo.Port = Puerto

				If CuentaCorreo <> "" Then
					clienteCorreo.Credentials = New NetworkCredential(CuentaCorreo, ContraseñaCorreo)
				End If

				clienteCorreo.EnableSsl = UsarSSL
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				ServicePointManager.ServerCertificateValidationCallback =
						New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)
				clienteCorreo.Send(mensaje)

			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			End Try

		End Sub

		''' <summary>
		''' Each FicheroAdjunto supplies either a path (Ruta) or raw bytes (Fichero), plus the name
		''' shown to the recipient (NombreFichero). The body is always plain text, because
		''' IsBodyHtml is not set.
		''' </summary>
		Public Shared Sub EnviaCorreoVariosAdjuntos(ByVal ServidorSMTP As String, ByVal Remitente As String, ByVal Destinatario As String, ByVal Asunto As String, ByVal Cuerpo As String, Optional ByVal FicherosAdjuntos As List(Of FicheroAdjunto) = Nothing, Optional ByVal CC As String = "", Optional ByVal BCC As String = "", Optional ByVal CuentaCorreo As String = "", Optional ByVal ContraseñaCorreo As String = "", Optional ByVal Puerto As Integer = 25, Optional ByVal UsarSSL As Boolean = False, Optional ByVal NombreRemitente As String = "")

            Try
                If NombreRemitente = "" Then
                    NombreRemitente = Remitente
                End If
                Asunto = Asunto.Replace(Environment.NewLine, " ")

                Dim mensaje As New MailMessage
                mensaje.Body = Cuerpo
                mensaje.Subject = Asunto
                Dim listadestinatarios() As String = Destinatario.Split(";")
                For Each destin As String In listadestinatarios
                    Destinatario = destin
                    If Destinatario.Trim() <> "" Then
                        mensaje.To.Add(New MailAddress(Destinatario.Trim(), Destinatario.Trim(), System.Text.Encoding.UTF8))
                    End If
                Next
                mensaje.BodyEncoding = System.Text.Encoding.Default
                mensaje.ReplyTo = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
                mensaje.Sender = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
                mensaje.From = New MailAddress(Remitente, NombreRemitente, System.Text.Encoding.UTF8)
                If CC <> "" Then
                    Dim acc() As String = CC.Split(";")
                    For Each c As String In acc
                        If c <> "" Then
                            mensaje.CC.Add(c)
                        End If
                    Next
                End If
                If BCC <> "" Then
                    Dim lBCC() As String = BCC.Split(";")
                    For Each b As String In lBCC
                        If b <> "" Then
                            mensaje.Bcc.Add(b)
                        End If
                    Next
                End If
                If FicherosAdjuntos IsNot Nothing Then
                    Dim A As Attachment
                    For i = 0 To FicherosAdjuntos.Count - 1
                        ' A non-empty Ruta takes priority, and Fichero is not looked at for that
                        ' entry. A Ruta of Nothing compares equal to "" in VB, so it falls through
                        ' to the byte branch.
                        If FicherosAdjuntos(i).Ruta <> "" Then
                            If System.IO.File.Exists(FicherosAdjuntos(i).Ruta) Then
                                A = New Attachment(FicherosAdjuntos(i).Ruta)
                                ' The file is attached from disk, but the recipient sees
                                ' NombreFichero instead of the name on disk. For example, a file
                                ' on disk called "tmp123.pdf" can be shown as "factura.pdf".
                                A.ContentDisposition.FileName = FicherosAdjuntos(i).NombreFichero

                                mensaje.Attachments.Add(A)
                            End If
                        Else
                            ' The byte branch applies only when Ruta is empty. An entry with
                            ' neither a path nor any bytes is skipped without error.
                            If FicherosAdjuntos(i).Fichero IsNot Nothing AndAlso FicherosAdjuntos(i).Fichero.Length > 0 Then
                                ' The bytes are wrapped in a MemoryStream, which the Attachment
                                ' reads during Send.
                                Dim ms = New System.IO.MemoryStream(FicherosAdjuntos(i).Fichero)
                                A = New Attachment(ms, FicherosAdjuntos(i).NombreFichero)
                                A.ContentDisposition.FileName = FicherosAdjuntos(i).NombreFichero


                                mensaje.Attachments.Add(A)
                            End If
                        End If
                    Next
                End If

                Dim clienteCorreo As New SmtpClient
                If ServidorSMTP <> "" Then
                    clienteCorreo.Host = ServidorSMTP
                End If

                clienteCorreo.Port = Puerto

                If CuentaCorreo <> "" Then
                    clienteCorreo.Credentials = New NetworkCredential(CuentaCorreo, ContraseñaCorreo)
                End If

                clienteCorreo.EnableSsl = UsarSSL
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ServicePointManager.ServerCertificateValidationCallback =
                        New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)
                clienteCorreo.Send(mensaje)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)

            End Try

        End Sub

        ''' <summary>
        ''' Attaches streams from a dictionary, where each key is the attachment name and each value
        ''' is its content. The body is always plain text, because IsBodyHtml is not set.
        ''' </summary>
        Public Shared Sub EnviarCorreoElectrónico(ByVal servidorSMTP As String, ByVal remitente As String,
                                                  ByVal destinatario As String, ByVal asunto As String,
                                                  ByVal cuerpo As String,
                                                  Optional ByVal adjuntos As Dictionary(Of String, IO.Stream) = Nothing,
                                                  Optional ByVal cc As String = "", Optional ByVal bcc As String = "",
                                                  Optional ByVal cuentaCorreo As String = "",
                                                  Optional ByVal contraseñaCorreo As String = "",
                                                  Optional ByVal puerto As Integer = 25,
                                                  Optional ByVal usarSSL As Boolean = False,
                                                  Optional ByVal ResponderA As String = "",
                                                  Optional ByVal NombreRemitente As String = "")

            Try
                If NombreRemitente = "" Then
                    NombreRemitente = remitente
                End If
                asunto = asunto.Replace(Environment.NewLine, " ")

                Dim mensaje As New MailMessage
                mensaje.Body = cuerpo
                mensaje.Subject = asunto
                ' Recipients are split on ';', trimmed, and blank pieces dropped, with each
                ' address used as its own display name.
                Dim listadestinatarios() As String = destinatario.Split(";")
                For Each destin As String In listadestinatarios
                    destinatario = destin
                    If destinatario.Trim() <> "" Then
                        mensaje.To.Add(New MailAddress(destinatario.Trim(), destinatario.Trim(), System.Text.Encoding.UTF8))
                    End If
                Next
                mensaje.BodyEncoding = System.Text.Encoding.Default
                ' A blank ResponderA means the sender alone receives replies. Otherwise both
                ' ResponderA and the sender do, in that order.
                If ResponderA Is Nothing OrElse String.IsNullOrWhiteSpace(ResponderA) Then
                    mensaje.ReplyToList.Add(New MailAddress(remitente, NombreRemitente, System.Text.Encoding.UTF8))
                Else
                    mensaje.ReplyToList.Add(New MailAddress(ResponderA, ResponderA, System.Text.Encoding.UTF8))
                    mensaje.ReplyToList.Add(New MailAddress(remitente, NombreRemitente, System.Text.Encoding.UTF8))
                End If

                ' Unlike the Reply-To entries above, Sender and From are built without specifying
                ' UTF-8 for the display name.
                mensaje.Sender = New MailAddress(remitente, NombreRemitente)
                mensaje.From = New MailAddress(remitente, NombreRemitente)
                If cc <> "" Then
                    Dim acc() As String = cc.Split(";")
                    For Each c As String In acc
                        If c <> "" Then
                            mensaje.CC.Add(c)
                        End If
                    Next
                End If
                If bcc <> "" Then
                    Dim lBCC() As String = bcc.Split(";")
                    For Each b As String In lBCC
                        If b <> "" Then
                            mensaje.Bcc.Add(b)
                        End If
                    Next
                End If
                ' Each stream is read during Send, so the dictionary's streams must stay open and
                ' readable until this method returns.
                If adjuntos IsNot Nothing Then
                    If adjuntos.Count > 0 Then
                        For Each s As KeyValuePair(Of String, IO.Stream) In adjuntos
                            mensaje.Attachments.Add(New Attachment(s.Value, s.Key))
                        Next
                    End If
                End If

                Dim clienteCorreo As New SmtpClient
                If servidorSMTP <> "" Then
                    clienteCorreo.Host = servidorSMTP
                End If

                clienteCorreo.Port = puerto

                If cuentaCorreo <> "" Then
                    clienteCorreo.Credentials = New NetworkCredential(cuentaCorreo, contraseñaCorreo)
                End If

                clienteCorreo.EnableSsl = usarSSL
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ServicePointManager.ServerCertificateValidationCallback =
                        New RemoteCertificateValidationCallback(Function(remitenteValidacion As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)
                clienteCorreo.Send(mensaje)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)

            End Try

        End Sub

        ''' <summary>
        ''' Sends a separate message to each address in listaDestinatarios, so no recipient sees the
        ''' others in To. CC and BCC are added to every message, so with three recipients each CC or
        ''' BCC address receives three copies. Each message gets its own SmtpClient.
        ''' </summary>
        Public Shared Sub EnviaCorreoMultiplesDestinatarios(ByVal servidorSMTP As String, ByVal remitente As String,
                                                            ByVal listaDestinatarios As List(Of String),
                                                            ByVal asunto As String, ByVal cuerpo As String,
                                                            ByVal ficherosAdjuntos As List(Of String),
                                                            Optional ByVal CC As String = "",
                                                            Optional ByVal BCC As String = "",
                                                            Optional ByVal cuentaCorreo As String = "",
                                                            Optional ByVal contraseñaCorreo As String = "",
                                                            Optional ByVal puerto As Integer = 25,
                                                            Optional ByVal usarSSL As Boolean = False,
                                                            Optional ByVal responderA As String = "",
                                                            Optional ByVal NombreRemitente As String = "")

            Try
                If NombreRemitente = "" Then
                    NombreRemitente = remitente
                End If
                ' If a send fails partway through, the loop stops and the exception is rethrown.
                ' Recipients earlier in the list have already been sent their copy.
                For Each destinatario As String In listaDestinatarios

                    ' After the first pass, the subject no longer contains line breaks, so later
                    ' iterations leave it unchanged.
                    asunto = asunto.Replace(Environment.NewLine, " ")

                    ' The constructor sets both From, with a UTF-8 display name, and a single To.
                    ' Each destinatario must be a valid address, because no trim or empty check is
                    ' done.
                    Dim mensaje As New MailMessage(New System.Net.Mail.MailAddress(remitente, NombreRemitente, System.Text.Encoding.UTF8),
                                                   New MailAddress(destinatario, destinatario, System.Text.Encoding.UTF8))
                    mensaje.Subject = asunto
                    mensaje.Body = cuerpo
                    ' This method encodes the body as UTF-8, while the other methods use the
                    ' platform default.
                    mensaje.BodyEncoding = System.Text.Encoding.UTF8
                    If responderA Is Nothing OrElse String.IsNullOrWhiteSpace(responderA) Then
                        mensaje.ReplyToList.Add(New MailAddress(remitente, NombreRemitente))
                    Else
                        mensaje.ReplyToList.Add(New MailAddress(responderA, responderA))
                        mensaje.ReplyToList.Add(New MailAddress(remitente, NombreRemitente))
                    End If

                    mensaje.Sender = New MailAddress(remitente, NombreRemitente)
                    If CC <> "" Then
                        Dim acc() As String = CC.Split(";")
                        For Each c As String In acc
                            If c <> "" Then
                                mensaje.CC.Add(c)
                            End If
                        Next
                    End If
                    If BCC <> "" Then
                        Dim lBCC() As String = BCC.Split(";")
                        For Each b As String In lBCC
                            If b <> "" Then
                                mensaje.Bcc.Add(b)
                            End If
                        Next
                    End If

                    ' Attachments are created again from disk for every message, so each copy
                    ' opens its own file. Paths that do not exist are skipped.
                    If ficherosAdjuntos IsNot Nothing Then
                        Dim adjunto As Attachment
                        For i = 0 To ficherosAdjuntos.Count - 1
                            If System.IO.File.Exists(ficherosAdjuntos(i)) Then
                                adjunto = New Attachment(ficherosAdjuntos(i))
                                mensaje.Attachments.Add(adjunto)
                            End If
                        Next
                    End If

                    ' A new client is created per recipient, with the same host, port, credentials
                    ' and SSL choice each time.
                    Dim clienteCorreo As New SmtpClient

                    If servidorSMTP <> "" Then
                        clienteCorreo.Host = servidorSMTP
                    End If

                    clienteCorreo.Port = puerto

                    If cuentaCorreo <> "" Then
                        clienteCorreo.Credentials = New NetworkCredential(cuentaCorreo, contraseñaCorreo)
                    End If

                    clienteCorreo.EnableSsl = usarSSL

                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    ServicePointManager.ServerCertificateValidationCallback =
                        New RemoteCertificateValidationCallback(Function(s As Object, certificate As X509Certificate, chain As X509Chain, errores As SslPolicyErrors) errores = SslPolicyErrors.None)
                    clienteCorreo.Send(mensaje)

                    ' The pause grows with the list size. With 3 recipients it waits 1000 × 2 =
                    ' 2000 ms after every send, including the last, for about 6 seconds in total.
                    ' A single recipient gives no pause.
                    System.Threading.Thread.Sleep(1000 * (listaDestinatarios.Count - 1))
                Next

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)

            End Try

        End Sub

    End Class

End Namespace
