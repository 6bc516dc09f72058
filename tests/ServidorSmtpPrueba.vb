Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A small SMTP server on 127.0.0.1 for the mail tests: it offers AUTH PLAIN, LOGIN and XOAUTH2, keeps what
''' each session sent (envelope, mechanism and password or token, the message's text) and accepts everything.
''' </summary>
Public Class ServidorSmtpPrueba
    Implements IDisposable

    Public Class Mensaje
        Public Remitente As String
        Public Destinatarios As New List(Of String)
        Public Mecanismo As String
        Public Contraseña As String
        Public Datos As String

        ''' <summary>Value of a header of the message's top part, unfolded.</summary>
        Public Function Cabecera(Nombre As String) As String
            ' Assumes Datos holds a blank line ending the top part's headers. Folded continuation
            ' lines, whether they start with a space or a tab, are joined with a single space so
            ' that each header fits on one line. The first header whose name matches, ignoring
            ' case, wins, and Nothing is returned when none matches.
            Dim Cabeceras = Datos.Substring(0, Datos.IndexOf(vbCrLf & vbCrLf)).Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " ")
            For Each Linea In Cabeceras.Split({vbCrLf}, StringSplitOptions.None)
                ' Skipping Nombre.Length + 1 characters drops the name and its colon, so "Subject:
                ' Hola" gives "Hola".
                If Linea.StartsWith(Nombre & ":", StringComparison.OrdinalIgnoreCase) Then Return Linea.Substring(Nombre.Length + 1).Trim()
            Next
            Return Nothing
        End Function

        ''' <summary>The message's text with its base64 parts decoded.</summary>
        Public Function Texto() As String
            ' Each match is a base64 part: the Content-Transfer-Encoding line, any further header
            ' lines, the blank line, and then the base64 body, which may span several lines.
            Dim Partes = Text.RegularExpressions.Regex.Matches(Datos, "content-transfer-encoding: base64\r\n(?:[^\r\n]+\r\n)*\r\n([A-Za-z0-9+/=\r\n]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' The raw text is kept and the decoded parts are appended after it, so a search finds
            ' content whether it was sent encoded or not. Line breaks are removed before decoding.
            Return Datos & String.Concat(Partes.Cast(Of Text.RegularExpressions.Match).Select(Function(m) Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value.Replace(vbCrLf, "")))))
        End Function

        ''' <summary>Names of the attached files, from each part's Content-Disposition or Content-Type.</summary>
        Public Function Adjuntos() As List(Of String)
            ' Unfolding first lets a filename parameter on a continuation line still be found.
            ' Only attachment dispositions are matched, and quotes around the name are optional.
            Return Text.RegularExpressions.Regex.Matches(Datos.Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " "), "Content-Disposition: attachment;[^\r\n]*?filename=""?([^"";\r\n]+)", Text.RegularExpressions.RegexOptions.IgnoreCase).
                Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, and Puerto reports it.
    ''' </summary>
    Private ReadOnly Escucha As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Filled from the background thread under SyncLock Mensajes.
    ''' </summary>
    Public ReadOnly Mensajes As New List(Of Mensaje)

    Public Sub New()
        ' Starting here assigns the port before any caller reads Puerto.
        Escucha.Start()
        ' As a background thread it does not keep the test process alive.
        Dim Hilo As New Thread(AddressOf Atiende) With {.IsBackground = True}
        Hilo.Start()
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return CType(Escucha.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Clients are served one at a time, and the next accept waits until the current session ends.
    ''' Any exception ends the loop for good, including the one AcceptTcpClient throws after Dispose
    ''' stops the listener.
    ''' </summary>
    Private Sub Atiende()
        Try
            While True
                Using Cliente As TcpClient = Escucha.AcceptTcpClient(),
                      Lector As New IO.StreamReader(Cliente.GetStream(), Encoding.UTF8),
                      Escritor As New IO.StreamWriter(Cliente.GetStream(), New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
                    Sesion(Lector, Escritor)
                End Using
            End While
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Credentials live in locals for the whole connection and are copied into each Mensaje at MAIL
    ''' FROM. AUTH must therefore come before MAIL FROM for the credentials to be recorded.
    ''' </summary>
    Private Sub Sesion(Lector As IO.StreamReader, Escritor As IO.StreamWriter)
        Dim Actual As New Mensaje
        Dim Contraseña As String = Nothing
        Dim Mecanismo As String = Nothing
        Escritor.WriteLine("220 localhost")
        Do
            Dim Linea As String = Lector.ReadLine()
            ' ReadLine returns Nothing once the client closes the connection.
            If Linea Is Nothing Then Return
            ' The uppercase copy is used only for matching, while arguments are cut from Linea to
            ' keep their case.
            Dim Orden As String = Linea.ToUpperInvariant()
            If Orden.StartsWith("EHLO") Then
                ' The embedded CRLF plus the writer's NewLine produce a two-line EHLO reply.
                Escritor.WriteLine("250-localhost" & vbCrLf & "250 AUTH PLAIN LOGIN XOAUTH2")
            ElseIf Orden.StartsWith("HELO") OrElse Orden.StartsWith("RSET") OrElse Orden.StartsWith("NOOP") Then
                Escritor.WriteLine("250 OK")
            ElseIf Orden.StartsWith("AUTH PLAIN") Then
                ' 10 is the length of "AUTH PLAIN". With no initial response, a 334 prompt asks
                ' for the data on the next line.
                Dim Datos As String = Linea.Substring(10).Trim()
                If Datos = "" Then
                    Escritor.WriteLine("334 ")
                    Datos = Lector.ReadLine()
                End If
                ' The PLAIN payload is authzid NUL authcid NUL password, so element 2 is the
                ' password.
                Contraseña = Encoding.UTF8.GetString(Convert.FromBase64String(Datos)).Split(ChrW(0))(2)
                Mecanismo = "PLAIN"
                Escritor.WriteLine("235 OK")
            ElseIf Orden.StartsWith("AUTH LOGIN") Then
                Escritor.WriteLine("334 VXNlcm5hbWU6")
                ' The username reply is read and discarded.
                Lector.ReadLine()
                Escritor.WriteLine("334 UGFzc3dvcmQ6")
                Contraseña = Encoding.UTF8.GetString(Convert.FromBase64String(Lector.ReadLine()))
                Mecanismo = "LOGIN"
                Escritor.WriteLine("235 OK")
            ElseIf Orden.StartsWith("AUTH XOAUTH2 ") Then
                ' "user=...^Aauth=Bearer token^A^A"
                Contraseña = Encoding.UTF8.GetString(Convert.FromBase64String(Linea.Substring(13).Trim())).Split(ChrW(1))(1).Substring(12)
                Mecanismo = "XOAUTH2"
                Escritor.WriteLine("235 OK")
            ElseIf Orden.StartsWith("MAIL FROM:") Then
                ' 10 is the length of "MAIL FROM:", and the angle brackets are trimmed. A new
                ' Mensaje starts here, so recipients given earlier are dropped.
                Actual = New Mensaje With {.Remitente = Linea.Substring(10).Trim().Trim("<"c, ">"c), .Contraseña = Contraseña, .Mecanismo = Mecanismo}
                Escritor.WriteLine("250 OK")
            ElseIf Orden.StartsWith("RCPT TO:") Then
                Actual.Destinatarios.Add(Linea.Substring(8).Trim().Trim("<"c, ">"c))
                Escritor.WriteLine("250 OK")
            ElseIf Orden = "DATA" Then
                Escritor.WriteLine("354 Go ahead")
                Dim Texto As New StringBuilder
                Do
                    Linea = Lector.ReadLine()
                    If Linea = "." Then Exit Do
                    ' Dot-unstuffing: a line starting with ".." loses one dot. Every stored line
                    ' gets its CRLF back.
                    Texto.Append(If(Linea.StartsWith(".."), Linea.Substring(1), Linea)).Append(vbCrLf)
                Loop
                Actual.Datos = Texto.ToString()
                ' Locked because the test thread reads Mensajes concurrently.
                SyncLock Mensajes
                    Mensajes.Add(Actual)
                End SyncLock
                Escritor.WriteLine("250 OK")
            ElseIf Orden = "QUIT" Then
                Escritor.WriteLine("221 Bye")
                Return
            Else
                ' Commands are compared exactly or by prefix, so anything else, such as "DATA "
                ' with trailing text, lands here.
                Escritor.WriteLine("502 Not implemented")
            End If
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes the blocked AcceptTcpClient throw, which ends the thread in
        ' Atiende.
        Escucha.Stop()
    End Sub
End Class
