using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;
using System.Collections.Generic;
using Microsoft.Extensions.Logging;

namespace norbeno;

/// <summary>
/// Contiene métodos de extensión para <see cref="ILogger"/>.
/// </summary>
public static class LoggerExtensions
{
    /// <summary>
    /// Registra el nombre y el valor actual de una variable en el logger específico.
    /// </summary>
    /// <param name="logger">El logger en el que se registrará la variable.</param>
    /// <param name="variableName">El nombre de la variable a registrar.</param>
    /// <param name="variableValue">El valor actual de la variable a registrar.</param>
    /// <param name="logLevel">El nivel de registro para el mensaje.</param>
    /// <exception cref="ArgumentNullException">Se produce cuando `logger` o `variableName` son nulos.</exception>
    public static void LogVariable(this ILogger logger, string variableName, object variableValue, Microsoft.Extensions.Logging.LogLevel logLevel)
    {
        // Every failure, including the argument checks below, is written to debug output, so this
        // method never throws to its caller.
        try
        {
            if (logger is null)
                throw new ArgumentNullException(nameof(logger));
            if (variableName is null)
                throw new ArgumentNullException(nameof(variableName));

            // A null value is reported as "Null" for both type and value, so it is not taken for
            // an empty string.
            string variableTypeName = variableValue is not null ? variableValue.GetType().FullName : "Null";
            string variableStringValue = variableValue is not null ? variableValue.ToString() : "Null";

            string formattedMessage = $"Variable Name: {variableName}, Type: {variableTypeName}, Value: {variableStringValue}";

            // The formatter only returns the prepared text, so the exception argument is always
            // null here.
            logger.Log(logLevel, default(EventId), formattedMessage, null, (s, e) => s.ToString());
        }
        catch (Exception ex)
        {
            Debug.WriteLine($"Excepción en LoggerExtensions.LogVariable: {ex}");
        }
    }
}
/// <summary>
/// Configuración para el proveedor de registro <see cref="TsLogger"/>.
/// </summary>
public sealed class TsLoggerConfiguration
{
    /// <summary>
    /// El valor de <see cref="Microsoft.Extensions.Logging.EventId.Id"/> a usar al registrar las excepciones.
    /// </summary>
    private int _EventId;
    /// <summary>
    /// Nivel mínimo de registro siendo <see cref="LogLevel.Trace"/> el más detallado y <see cref="LogLevel.None"/> el menos detallado. Por defecto, <see cref="LogLevel.Trace"/>.
    /// </summary>
    private LogLevel _minimumLogLevel;
    /// <summary>
    /// Indica si se debe registrar en consola.
    /// </summary>
    private bool _LogToConsole;
    /// <summary>
    /// Indica si se debe registrar en la ventana de salida de depuración.
    /// </summary>
    private bool _LogToDebug;

    /// <summary>
    /// Flag to indicate whether to log to file.
    /// </summary>
    private bool _LogToFile;
    /// <summary>
    /// Specifies the file path for logging.
    /// </summary>
    private string _LogFilePath;

    /// <summary>
    /// Indicates whether to log to Pushover.
    /// </summary>
    private bool _LogToPushover;
    /// <summary>
    /// Nivel mínimo de registro para enviar notificaciones a Pushover. Por defecto, <see cref="LogLevel.Error"/>.
    /// </summary>
    private LogLevel _PushoverMinimumLogLevel;
    /// <summary>
    /// Indica si se deben enviar notificaciones a Slack.
    /// </summary>
    private bool _LogToSlack;
    /// <summary>
    /// Destino donde se enviarán las notificaciones de Slack. Puede ser un canal, usuario, etc. Por defecto, '#notificaciones'.
    /// </summary>
    private string _SlackDestination;
    /// <summary>
    /// Indica si se debe realizar la conexión en un hilo separado.
    /// </summary>
    private bool _NetworkInSeparateThread;
    /// <summary>
    /// Flag to indicate whether to include source information.
    /// Note: Reconfiguring at runtime is possible, but only the log lines captured after the change will be affected, which can be confusing!
    /// </summary>
    private bool _IncludeSourceInfo;
    /// <summary>
    /// Mapea diferentes <see cref="LogLevel"/>s a un <see cref="ConsoleColor"/>.
    /// </summary>
    private Dictionary<Microsoft.Extensions.Logging.LogLevel, ConsoleColor> _LogLevelToColorMap;

    /// <summary>
    /// Constructor que inicializa la configuración del logger con valores predeterminados.
    /// </summary>
    public TsLoggerConfiguration()
    {
        // Defaults: only the debug output sink is on, and every level from Trace upward is logged.
        this.EventId = 0;
        this._minimumLogLevel = Microsoft.Extensions.Logging.LogLevel.Trace;
        this.LogToConsole = false;
        this.LogToDebug = true;
        this.LogToFile = false;
        this.LogToPushover = false;
        this.PushoverMinimumLogLevel = Microsoft.Extensions.Logging.LogLevel.Error;
        this.LogToSlack = false;
        // This destination is used only when LogToSlack is enabled.
        this.SlackDestination = "#notificaciones";
        this.NetworkInSeparateThread = false;
        this.IncludeSourceInfo = false;
        this._LogLevelToColorMap = new Dictionary<Microsoft.Extensions.Logging.LogLevel, ConsoleColor>()
        {
          {
            Microsoft.Extensions.Logging.LogLevel.Trace,
            ConsoleColor.DarkCyan
          },
          {
            Microsoft.Extensions.Logging.LogLevel.Debug,
            ConsoleColor.Cyan
          },
          {
            Microsoft.Extensions.Logging.LogLevel.Information,
            ConsoleColor.Green
          },
          {
            Microsoft.Extensions.Logging.LogLevel.Warning,
            ConsoleColor.DarkYellow
          },
          {
            Microsoft.Extensions.Logging.LogLevel.Error,
            ConsoleColor.Red
          },
          {
            Microsoft.Extensions.Logging.LogLevel.Critical,
            ConsoleColor.Magenta
          }
        };
    }

    /// <summary>
    /// Obtiene o establece el Id usado al registrar una excepción.
    /// </summary>
    public int EventId
    {
        get
        {
            return this._EventId;
        }
        set
        {
            this._EventId = value;
        }
    }

    /// <summary>
    /// Obtiene o establece el nivel mínimo de registro.
    /// </summary>
    public string MinimumLogLevel
    {
        get
        {
            // The level is exposed as its integer value in text, not its name. Trace gives "0" and
            // Critical gives "5".
            return ((int)this._minimumLogLevel).ToString();
        }

        set
        {
            Microsoft.Extensions.Logging.LogLevel parsedLevel;
            // TryParse ignores case and accepts either a level name or a number. So "warning",
            // "Warning" and "3" all give the same result, and the text the getter returns can be
            // assigned back.
            bool parsed = Enum.TryParse<Microsoft.Extensions.Logging.LogLevel>(value, true, out parsedLevel);
            this._minimumLogLevel = parsedLevel;

            // Unparseable text, including null, falls back to Trace, so a bad setting logs
            // everything instead of nothing.
            if (!parsed)
                this._minimumLogLevel = Microsoft.Extensions.Logging.LogLevel.Trace;
        }
    }

    /// <summary>
    /// Establece si se debe registrar en la consola.
    /// </summary>
    public bool LogToConsole
    {
        get
        {
            return this._LogToConsole;
        }
        set
        {
            this._LogToConsole = value;
        }
    }

    /// <summary>
    /// Establece si se debe registrar en la ventana de salida de depuración.
    /// </summary>
    public bool LogToDebug
    {
        get
        {
            return this._LogToDebug;
        }
        set
        {
            this._LogToDebug = value;
        }
    }

    /// <summary>
    /// Establece si se debe registrar en archivo.
    /// </summary>
    public bool LogToFile
    {
        get
        {
            return this._LogToFile;
        }
        set
        {
            this._LogToFile = value;
        }
    }

    /// <summary>
    /// Gets or sets the path to the log file.
    /// </summary>
    public string LogFilePath
    {
        get
        {
            return this._LogFilePath;
        }
        set
        {
            this._LogFilePath = value;
        }
    }

    /// <summary>
    /// Establece si se debe registrar en Pushover.
    /// </summary>
    public bool LogToPushover
    {
        get
        {
            return this._LogToPushover;
        }
        set
        {
            this._LogToPushover = value;
        }
    }

    /// <summary>
    /// Gets or sets the logging level.
    /// </summary>
    /// <value>The log level.</value>
    public Microsoft.Extensions.Logging.LogLevel PushoverMinimumLogLevel
    {
        get
        {
            return this._PushoverMinimumLogLevel;
        }
        set
        {
            this._PushoverMinimumLogLevel = value;
        }
    }

    /// <summary>
    /// Indica si se deben enviar notificaciones a Slack.
    /// </summary>
    public bool LogToSlack
    {
        get
        {
            return this._LogToSlack;
        }
        set
        {
            this._LogToSlack = value;
        }
    }

    /// <summary>
    /// Destino donde se enviarán las notificaciones de Slack. Puede ser un canal, usuario, etc. Por defecto, '#notificaciones'.
    /// </summary>
    public string SlackDestination
    {
        get
        {
            return this._SlackDestination;
        }
        set
        {
            this._SlackDestination = value;
        }
    }

    /// <summary>
    /// Establece si se debe realizar la conexión en un hilo separado.
    /// </summary>
    public bool NetworkInSeparateThread
    {
        get
        {
            return this._NetworkInSeparateThread;
        }
        set
        {
            this._NetworkInSeparateThread = value;
        }
    }

    /// <summary>
    /// Flag to indicate whether to include source information.
    /// </summary>
    public bool IncludeSourceInfo
    {
        get
        {
            return this._IncludeSourceInfo;
        }
        set
        {
            this._IncludeSourceInfo = value;
        }
    }

    /// <summary>
    /// Acceso interno a las asignaciones de nivel de registro a colores de consola.
    /// </summary>
    internal Dictionary<Microsoft.Extensions.Logging.LogLevel, ConsoleColor> LogLevelToColorMap
    {
        get
        {
            return this._LogLevelToColorMap;
        }
    }
}
/// <summary>
/// Un proveedor de registro personalizado y configurable.
/// </summary>
public sealed class TsLogger : ILogger
{
    /// <summary>
    /// Nombre de este proveedor.
    /// </summary>
    private readonly string _name;
    /// <summary>
    /// Acceso a la configuracion actual si es en caliente.
    /// </summary>
    private readonly Func<TsLoggerConfiguration> _getCurrentConfig;
    /// <summary>
    /// Configuracion fija si no hay acceso en caliente.
    /// </summary>
    private readonly TsLoggerConfiguration _config;

    /// <summary>
    /// Inicializa una nueva instancia de <see cref="TsLogger"/>.
    /// </summary>
    /// <param name="name">Nombre de este proveedor.</param>
    /// <param name="getCurrentConfig">Acceso a la configuracion actual si es en caliente.</param>
    public TsLogger(string name, Func<TsLoggerConfiguration> getCurrentConfig)
    {
        // A name is required because it appears in every line, in the log file name and in
        // notification titles.
        if (string.IsNullOrEmpty(name))
            throw new ArgumentException("El nombre no puede estar vacío", nameof(name));
        if (getCurrentConfig is null)
            throw new ArgumentNullException(nameof(getCurrentConfig));
        this._name = name;
        this._getCurrentConfig = getCurrentConfig;
    }

    /// <summary>
    /// Inicializa una nueva instancia de <see cref="TsLogger"/>.
    /// </summary>
    /// <param name="name">Nombre de este proveedor.</param>
    /// <param name="config">Configuración del logger.</param>
    public TsLogger(string name, TsLoggerConfiguration config)
    {
        // Here the configuration is fixed. Later changes to this same object are still seen,
        // because it is read on each call.
        if (string.IsNullOrEmpty(name))
            throw new ArgumentException("El nombre no puede estar vacío", nameof(name));
        if (config is null)
            throw new ArgumentNullException(nameof(config));
        this._name = name;
        this._config = config;
    }

    /// <summary>
    /// Acceso a la configuracion actual si es en caliente.
    /// </summary>
    /// <returns>Se devuelve la configuracion.</returns>
    private TsLoggerConfiguration GetCurrentConfiguration()
    {
        // The delegate takes precedence whenever it was supplied. It is invoked on every call, so
        // changes to the configuration it returns apply to the next entry.
        return this._getCurrentConfig != null ? this._getCurrentConfig() : this._config;
    }
    /// <summary>
    /// Determina si el nivel de configuracion esta habilitado comparandola con la configuracion actual.
    /// </summary>
    /// <param name="logLevel">Nivel a comparar.</param>
    /// <returns>Si esta habilitado es cierto.</returns>
    public bool IsEnabled(Microsoft.Extensions.Logging.LogLevel logLevel)
    {
        // MinimumLogLevel holds the level as its numeric text, so it is parsed back into a number
        // here. For example, Warning is stored as "3", and every level from 3 upward passes.
        return logLevel >= (Microsoft.Extensions.Logging.LogLevel) int.Parse(GetCurrentConfiguration().MinimumLogLevel);
    }

    /// <summary>
    /// Escribe una entrada de registro.
    /// </summary>
    /// <param name="logLevel">Entrada <see cref="LogLevel"/> a registrar.</param>
    /// <param name="eventId">El identificador de eventos para el Mensaje.</param>
    /// <param name="state">Entrada a ser registrada.</param>
    /// <param name="exception">La excepción relacionada con este mensaje, o nulo si no se proporciona ninguna.</param>
    /// <param name="formatter">Función para crear <see cref="string"/> de <paramref name="state"/> y <paramref name="exception"/>.</param>
    /// <typeparam name="TState">Tipo del objeto a ser registrado.</typeparam>
    public void Log<TState>(Microsoft.Extensions.Logging.LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
    {
        // The logger swallows its own errors so that logging never breaks the calling code. Errors
        // go only to debug output.
        try
        {
            // The configuration is read once, so every sink for this entry sees the same settings
            // even if they are changed meanwhile.
            TsLoggerConfiguration currentConfiguration = this.GetCurrentConfiguration();
            if (!this.IsEnabled(logLevel))
                return;
            string sourceInfo = "";
            if (currentConfiguration.IncludeSourceInfo)
            {
                StackTrace stackTrace = new StackTrace(true); // true para obtener información de archivo y número de línea
                // Frame 0 is this method, so frame 1 is whatever called Log directly. If a wrapper
                // such as an extension method sits in between, the wrapper is what gets reported.
                StackFrame callerFrame = stackTrace.GetFrame(1); // El marco 0 sería aquí, 1 sería quien llamó a Log
                string callerFileName = callerFrame.GetFileName();
                string callerMethodName = callerFrame.GetMethod().Name;
                int callerLineNumber = callerFrame.GetFileLineNumber();
                sourceInfo = $" [Archivo: {callerFileName}, Método: {callerMethodName}, Línea: {callerLineNumber}]";
            }
            // The event id is right-aligned to width 2 and the level name is left-aligned to width
            // 12, so columns line up across entries.
            string formattedMessage = $"[{eventId.Id,2}: {logLevel,-12}] {_name} - {formatter(state, exception)}{sourceInfo}";
            // The time uses a middle dot instead of a colon, so the same pattern is usable in the
            // file name built below. "zz" appends the UTC offset in hours.
            string formattedDateTime = DateTime.Now.ToString("yyyy-MM-dd_HH·mm·sszz");
            string formattedMessageWithDateTime = $"{formattedDateTime} {formattedMessage}";
            if (currentConfiguration.LogToConsole)
            {
                // Only the six levels in the map have a colour. Any other level throws here, the
                // outer handler catches it, and the remaining sinks are skipped. The colour is
                // left set after the write.
                Console.ForegroundColor = currentConfiguration.LogLevelToColorMap[logLevel];
                Console.WriteLine(formattedMessageWithDateTime);
            }
            // Debug output gets the message without the timestamp. The console and the file get
            // the timestamped line.
            if (currentConfiguration.LogToDebug)
                Debug.WriteLine(formattedMessage);

            // Registro en archivo
            if (currentConfiguration.LogToFile)
            {
                if (string.IsNullOrEmpty(currentConfiguration.LogFilePath))
                {
                    Debug.WriteLine($"La ruta del archivo de registro no está especificada. Se omite el registro en archivos para el mensaje: {formattedMessage}");
                }
                else
                {
                    try
                    {
                        // CreateDirectory does nothing if the folder already exists, so calling it
                        // for every entry is harmless.
                        Directory.CreateDirectory(currentConfiguration.LogFilePath);
                        // In the custom date format the doubled backslash is an escaped literal
                        // backslash. This gives one subfolder per year with one per month inside
                        // it, below LogFilePath.
                        string monthFolder = Path.Combine(currentConfiguration.LogFilePath, DateTime.Now.ToString("yyyy\\\\MM"));
                        Directory.CreateDirectory(monthFolder);
                        // The file name is stamped to the day. Entries written on the same day by
                        // the same logger name share a file. The StreamWriter opens in append mode,
                        // so a shared file is extended, not overwritten.
                        string logFileName = $"{DateTime.Now:yyyy-MM-dd}_{_name}.log";
                        string logFilePath = Path.Combine(monthFolder, logFileName);
                        using (StreamWriter writer = new StreamWriter(logFilePath, true))
                        {
                            writer.WriteLine(formattedMessageWithDateTime);
                        }
                    }
                    catch (IOException ioEx)
                    {
                        // Only IOException is handled here, and file logging alone is skipped. Any
                        // other exception falls through to the outer handler, which skips the
                        // Pushover and Slack steps too.
                        Debug.WriteLine($"Error al intentar crear o acceder a la ruta del archivo de registro '{currentConfiguration.LogFilePath}'. Error: {ioEx}");
                    }
                }
            }

            // Pushover is gated both by its flag and by its own minimum level. With the default of
            // Error, warnings reach the console or file but not the phone.
            if (currentConfiguration.LogToPushover && logLevel >= currentConfiguration.PushoverMinimumLogLevel)
            {
                Dictionary<string, string> pushoverFields = new Dictionary<string, string>();
                pushoverFields.Add("token", "PUSHOVER_APP_TOKEN");
                pushoverFields.Add("user", "PUSHOVER_USER_KEY");
                pushoverFields.Add("message", formattedMessage);
                pushoverFields.Add("title", _name);
                pushoverFields.Add("priority", GetPushoverPriority(logLevel));
                // In background mode this method returns before the request finishes. A failure
                // inside the task does not reach the catch below.
                if (currentConfiguration.NetworkInSeparateThread)
                {
                    Task.Run(() => {
                        using (HttpClient httpClient = new HttpClient())
                        {
                            // .Result blocks this task's thread until the server answers.
                            HttpResponseMessage httpResponseMessage = httpClient.PostAsync("https://api.pushover.net/1/messages.json", new FormUrlEncodedContent(pushoverFields)).Result;
                            Debug.WriteLine(httpResponseMessage.ToString());
                        }
                    });
                }
                else
                {
                    using HttpClient httpClient = new HttpClient();
                    // In foreground mode the caller waits for the full network round trip before
                    // Log returns.
                    var httpResponseMessage = httpClient.PostAsync("https://api.pushover.net/1/messages.json", new FormUrlEncodedContent(pushoverFields)).Result;
                    Debug.WriteLine(httpResponseMessage.ToString());
                }
            }
            // Slack has no level threshold of its own, so every entry that passes MinimumLogLevel
            // is sent.
            if (currentConfiguration.LogToSlack)
            {
                if (currentConfiguration.NetworkInSeparateThread)
                {
                    Task.Run(() => Utilidades.EnviarNotificacionSlack(formattedMessage, formattedDateTime, currentConfiguration.SlackDestination, $"TsLogger {_name}"));
                }
                else
                {
                    Utilidades.EnviarNotificacionSlack(formattedMessage, formattedDateTime, currentConfiguration.SlackDestination, $"TsLogger {this._name}");
                }
            }
        }
        catch (Exception ex)
        {
            Debug.WriteLine($"Excepción en TsLogger: {ex}");
        }
    }

    /// <summary>
    /// Inicia un scope de registro. Siempre devuelve un <see cref="EmptyDisposable"/>.
    /// </summary>
    /// <returns>Nunca devolverá un <see langword="null"/>.</returns>
    IDisposable ILogger.BeginScope<TState>(TState state)
    {
        // Scopes are not supported. Returning a no-op object keeps using blocks in callers valid.
        return new EmptyDisposable();
    }

    /// <summary>
    /// Maps log levels to Pushover priority values. Error and Critical share the same priority, and
    /// any level not listed, such as None, gets the neutral value "0".
    /// </summary>
    private string GetPushoverPriority(Microsoft.Extensions.Logging.LogLevel logLevel)
    {
        switch (logLevel)
        {
            case Microsoft.Extensions.Logging.LogLevel.Critical: return "1";
            case Microsoft.Extensions.Logging.LogLevel.Error: return "1";
            case Microsoft.Extensions.Logging.LogLevel.Warning: return "0";
            case Microsoft.Extensions.Logging.LogLevel.Information: return "-1";
            case Microsoft.Extensions.Logging.LogLevel.Debug: return "-1";
            case Microsoft.Extensions.Logging.LogLevel.Trace: return "-2";
            default: return "0";
        }
    }

    /// <summary>
    /// Implementación vacía de un <see cref="IDisposable"/>.
    /// </summary>
    private sealed class EmptyDisposable : IDisposable
    {
        /// <summary>
        /// No realiza ninguna acción.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
