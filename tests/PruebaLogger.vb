Imports System.Net
Imports Microsoft.Extensions.Logging
Imports norbeno

Public Class PruebaLogger
    Private Shared Sub Registra(Logger As ILogger, Nivel As LogLevel, Mensaje As String)
        ' The formatter returns the state unchanged, so the entry text is the message itself, and
        ' event id 7 appears in the output as "[ 7:".
        Logger.Log(Nivel, New EventId(7), Mensaje, Nothing, Function(s, e) s)
    End Sub

    ''' <summary>
    ''' Runs the action with Console.Out redirected to a StringWriter and returns everything the
    ''' action wrote.
    ''' </summary>
    Private Shared Function Consola(Accion As Action) As String
        Dim Anterior = Console.Out
        Dim Salida As New StringWriter
        Console.SetOut(Salida)
        Try
            Accion()
        Finally
            ' Restoring the console in Finally keeps the real console for later code, even when
            ' the action throws.
            Console.SetOut(Anterior)
        End Try
        Return Salida.ToString()
    End Function

    <Fact>
    Sub RegistraEnFichero()
        Dim Carpeta As String = Utilidades.ObtieneDirectorioAleatorio()
        Dim Config As New TsLoggerConfiguration With {.LogToFile = True, .LogFilePath = Carpeta, .LogToDebug = False}
        Registra(New TsLogger("fichero", Config), LogLevel.Warning, "hola fichero")
        ' Log files are kept under a year folder and then a two-digit month folder.
        Dim Ficheros = Directory.GetFiles(Path.Combine(Carpeta, Date.Now.ToString("yyyy"), Date.Now.ToString("MM")), "*_fichero.log")
        ' One file a day.
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd") & "_fichero.log", Path.GetFileName(Assert.Single(Ficheros)))
        ' A line holds the local time with · between hour, minute and second, followed by the UTC
        ' offset in hours; then come the event id, the level name padded to 12 columns in
        ' brackets, the category and the message.
        Assert.Matches("^\d{4}-\d\d-\d\d_\d\d·\d\d·\d\d[+-]\d\d \[ 7: Warning     \] fichero - hola fichero$", File.ReadAllText(Ficheros(0)).TrimEnd())
        ' With no path set, nothing is written to a file, so the folder still holds only the first
        ' file.
        Config.LogFilePath = Nothing
        Registra(New TsLogger("fichero", Config), LogLevel.Warning, "sin ruta")
        Assert.Single(Directory.GetFiles(Carpeta, "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Sub RegistraEnConsolaYNiveles()
        Dim Config As New TsLoggerConfiguration With {.LogToConsole = True, .LogToDebug = False, .MinimumLogLevel = "warning"}
        Dim Logger As New TsLogger("consola", Config)
        ' The level name is stored as its LogLevel number, and Warning is 3.
        Assert.Equal("3", Config.MinimumLogLevel)
        ' Levels below the minimum are disabled, and levels at or above it are enabled.
        Assert.False(Logger.IsEnabled(LogLevel.Information))
        Assert.True(Logger.IsEnabled(LogLevel.Error))
        Dim Salida = Consola(Sub()
                                 Registra(Logger, LogLevel.Information, "descartado")
                                 Registra(Logger, LogLevel.Error, "escrito")
                             End Sub)
        Assert.Matches("^\d{4}-\d\d-\d\d_\d\d·\d\d·\d\d[+-]\d\d \[ 7: Error       \] consola - escrito$", Salida.TrimEnd())
        ' The value "4" sets the minimum to Error, so Warning is disabled.
        Config.MinimumLogLevel = "4"
        Assert.False(Logger.IsEnabled(LogLevel.Warning))
        Config.MinimumLogLevel = "no es un nivel"
        ' A value that is neither a level name nor a number lets every level through, down to
        ' Trace.
        Assert.True(Logger.IsEnabled(LogLevel.Trace))
        Config.LogToConsole = False
        ' With console output switched off, nothing is written.
        Assert.Equal("", Consola(Sub() Registra(Logger, LogLevel.Error, "nada")))

        ' The configuration of the hot-reload constructor is asked again for each entry.
        Dim Actual As New TsLoggerConfiguration With {.LogToConsole = True, .LogToDebug = False, .MinimumLogLevel = "Critical"}
        ' The function captures Actual, so replacing Actual inside the lambda changes the
        ' configuration the logger reads for the next entry.
        Dim Caliente As New TsLogger("caliente", Function() Actual)
        Salida = Consola(Sub()
                             ' This entry is dropped because Error is below Critical.
                             Registra(Caliente, LogLevel.Error, "antes")
                             Actual = New TsLoggerConfiguration With {.LogToConsole = True, .LogToDebug = False, .MinimumLogLevel = "Error"}
                             Registra(Caliente, LogLevel.Error, "despues")
                             ' LogVariable writes the variable's name, the full name of its type
                             ' and its value; for Nothing, both the type and the value show as
                             ' Null.
                             Caliente.LogVariable("total", 5, LogLevel.Error)
                             Caliente.LogVariable("vacia", Nothing, LogLevel.Error)
                         End Sub)
        ' Splitting on the line break proves that exactly three entries were written.
        Dim Lineas = Salida.TrimEnd().Split({Environment.NewLine}, StringSplitOptions.None)
        Assert.Equal(3, Lineas.Length)
        Assert.EndsWith("caliente - despues", Lineas(0))
        Assert.EndsWith("Variable Name: total, Type: System.Int32, Value: 5", Lineas(1))
        Assert.EndsWith("Variable Name: vacia, Type: Null, Value: Null", Lineas(2))
    End Sub

    <Fact>
    Sub RegistraEnSlackYPushoverNoLoRompe()
        Using Escucha As New HttpListener
            ' The listener takes the address in the SlackWebhookUrl app setting, which is where
            ' the logger's posts arrive.
            Escucha.Prefixes.Add(System.Configuration.ConfigurationManager.AppSettings("SlackWebhookUrl"))
            Escucha.Start()
            ' Waits up to 10 seconds for one request, closes the response so the sender's call can
            ' finish, and reads the body as JSON string fields.
            Dim Recibe = Function()
                             Dim Tarea = Escucha.GetContextAsync()
                             Assert.True(Tarea.Wait(10000))
                             Dim Contexto = Tarea.Result
                             Dim Cuerpo = New StreamReader(Contexto.Request.InputStream).ReadToEnd()
                             Contexto.Response.Close()
                             Return Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Cuerpo)
                         End Function
            Dim Config As New TsLoggerConfiguration With {.LogToSlack = True, .LogToDebug = False, .SlackDestination = "#pruebas"}
            Dim Logger As New TsLogger("slack", Config)
            ' The entry is logged on another task, which keeps the test thread free to answer the
            ' request.
            Dim Tarea1 = Task.Run(Sub() Registra(Logger, LogLevel.Error, "aviso uno"))
            Dim Mensaje = Recibe()
            Assert.True(Tarea1.Wait(10000))
            Assert.Equal("#pruebas", Mensaje("channel"))
            ' The user name is "TsLogger " followed by the category.
            Assert.Equal("TsLogger slack", Mensaje("username"))
            Assert.EndsWith("[ 7: Error       ] slack - aviso uno", Mensaje("text"))
            ' With sending on a separate thread, the logging call does not wait for the answer, so
            ' it can run on the test thread before Recibe answers it.
            Config.NetworkInSeparateThread = True
            Registra(Logger, LogLevel.Error, "aviso dos")
            Assert.EndsWith("slack - aviso dos", Recibe()("text"))
        End Using

        ' Pushover's address can't be reached from here: the entry still reaches the console.
        Dim ConPushover As New TsLoggerConfiguration With {.LogToConsole = True, .LogToDebug = False, .LogToPushover = True}
        Assert.Contains("pushover - sigue", Consola(Sub() Registra(New TsLogger("pushover", ConPushover), LogLevel.Critical, "sigue")))
    End Sub
End Class
