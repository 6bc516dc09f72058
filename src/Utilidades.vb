Imports System.Configuration
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text.Json
Imports System.Xml.Serialization

Namespace norbeno
    Public Class Utilidades
        Public Shared Function DeserializaFichero(Fichero As String, Tipo As Type) As Object
            Using lector As New StreamReader(Fichero)
                Return New XmlSerializer(Tipo).Deserialize(lector)
            End Using
        End Function

        Public Shared Sub serializar(Objeto As Object, Fichero As String)
            Using escritor As New StreamWriter(Fichero)
                Dim serializador As New XmlSerializer(Objeto.GetType)
                serializador.Serialize(escritor, Objeto)
            End Using
        End Sub

        Public Shared Sub CreaEstructuraDirectorio(Ruta As String)
            Directory.CreateDirectory(Ruta)
        End Sub

        ''' <summary>
        ''' Creates a new empty folder under the temporary folder and returns its path.
        ''' </summary>
        Public Shared Function ObtieneDirectorioAleatorio() As String
            Dim Ruta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Directory.CreateDirectory(Ruta)
            Return Ruta
        End Function

        ''' <summary>
        ''' Posts the message to the Slack incoming webhook whose address is the application setting
        ''' "SlackWebhookUrl". Destino is the channel and Titulo the sender's name.
        ''' </summary>
        Public Shared Sub EnviarNotificacionSlack(Mensaje As String, Fecha As String, Destino As String, Titulo As String)
            Dim Contenido As New Dictionary(Of String, String) From {
                {"channel", Destino},
                {"username", Titulo},
                {"text", Fecha & " " & Mensaje}}
            Using cliente As New HttpClient()
                Dim respuesta As HttpResponseMessage = cliente.PostAsync(ConfigurationManager.AppSettings("SlackWebhookUrl"),
                    New StringContent(JsonSerializer.Serialize(Contenido), Text.Encoding.UTF8, "application/json")).Result
                respuesta.EnsureSuccessStatusCode()
            End Using
        End Sub
    End Class

    Public Class zip
        ''' <summary>
        ''' Extracts every entry of the zip into Carpeta, keeping the zip's folders.
        ''' </summary>
        Public Shared Sub ExtraeTodoDeZip(Fichero As Stream, Carpeta As String, Sobrescribir As Boolean)
            Using archivo As New ZipArchive(Fichero, ZipArchiveMode.Read, True)
                For Each entrada As ZipArchiveEntry In archivo.Entries
                    Dim Destino As String = Path.Combine(Carpeta, entrada.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(Destino))
                    If entrada.Name <> "" Then
                        Using origen As Stream = entrada.Open(),
                              salida As New FileStream(Destino, If(Sobrescribir, FileMode.Create, FileMode.CreateNew))
                            origen.CopyTo(salida)
                        End Using
                    End If
                Next
            End Using
        End Sub
    End Class

    Public Class crypt
        ''' <summary>
        ''' Hex SHA-1 of the UTF-8 text in lower case, as MySQL's SHA1() gives it.
        ''' </summary>
        Public Shared Function SHA1(Texto As String) As String
            Using sha As Security.Cryptography.SHA1 = Security.Cryptography.SHA1.Create()
                Dim hash As Byte() = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Texto))
                Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class
End Namespace
