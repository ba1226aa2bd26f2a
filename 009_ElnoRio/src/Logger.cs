using System;
using System.IO;
using System.Text;
using System.Diagnostics;

using ElnoRio.Transport;

namespace ElnoRio
{
    /// <summary>Logs messages to a callback and a log file.</summary>
    ///
    public static class Logger
    {
        /// <summary>Gets the logger path name.</summary>
        ///
        /// <value>The logger path name.</value>
        public static string LoggerPathName
        {
            get
            {
                return _impl.LoggerPathName;
            }
        }

        /// <summary>
        /// Closes the stream, if open.
        ///
        /// Updates <see cref="Logger.Callback"/> and <see cref="Logger.LoggerPathName"/>.
        /// </summary>
        ///
        public static void Close()
        {
            // Swaps in a default Impl with no callback and no file. The old Impl is disposed,
            // which closes its writer if it still holds one.
            _configure(new Impl());
        }

        /// <summary>A convenient way to override the log callback.</summary>
        ///
        /// <param name="log">Log callback.</param>
        ///
        /// <remarks><see cref="Configuration.LogLevel"/> is unchanged.</remarks>
        ///
        public static void Configure(Log log)
        {
            Configure(log, Configuration.LogLevel);
        }

        /// <summary>
        /// A convenient way to create a logger path name and set the <see
        /// cref="Logger.Callback"/> to <c>null</c>.
        /// </summary>
        ///
        /// <param name="loggerPathName">Logger path name.</param>
        ///
        /// <remarks>
        /// <see cref="Configuration.LogLevel"/> is unchanged.
        /// </remarks>
        ///
        public static void Configure(string loggerPathName)
        {
            Configure(loggerPathName, Configuration.LogLevel);
        }

        /// <summary>A convenient way to set the log callback and log level.</summary>
        ///
        /// <param name="log">Log callback.</param>
        /// <param name="logLevel">Log level.</param>
        ///
        /// <remarks>
        /// Does not change the logger path name.
        /// </remarks>
        ///
        public static void Configure(Log log, LogLevel logLevel)
        {
            Configure(log, Configuration.LoggerPathName, logLevel);
        }

        /// <summary>
        /// A convenient way to create a logger path name and set the log level and
        /// callback to <c>null</c>.
        /// </summary>
        ///
        /// <param name="loggerPathName">Logger path name.</param>
        ///
        /// <param name="logLevel">Log level.</param>
        ///
        public static void Configure(string loggerPathName, LogLevel logLevel)
        {
            Configure(null, loggerPathName, logLevel);
        }

        /// <summary>
        /// A convenient way to set the log callback and create a logger path name.
        /// </summary>
        ///
        /// <param name="log">Log callback.</param>
        ///
        /// <param name="loggerPathName">Logger path name.</param>
        ///
        /// <remarks>
        /// Log level is unchanged.
        /// </remarks>
        ///
        public static void Configure(Log log, string loggerPathName)
        {
            Configure(log, loggerPathName, Configuration.LogLevel);
        }

        /// <summary>A convenient way to set the log callback and create a logger path name.</summary>
        ///
        /// <param name="log">Log callback.</param>
        ///
        /// <param name="loggerPathName">Logger path name.</param>
        ///
        /// <param name="logLevel">Log level.</param>
        ///
        public static void Configure(Log log, string loggerPathName, LogLevel logLevel)
        {
            // When the path is unchanged, the open writer is handed over instead of reopening the
            // file. In that case no path or version status line is logged again.
            _configure(
                loggerPathName == _impl.LoggerPathName
                    ? new Impl(log, logLevel, _impl)
                    : new Impl(log, logLevel, loggerPathName));
        }

        /// <summary>
        /// Logs the error level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Error(object message)
        {
            // The object overloads call ToString, so a null message throws here. Only
            // Debug(object) skips a null.
            _impl.Log(_source(), LogLevel.Error, message.ToString());
        }

        /// <summary>
        /// Logs the warning level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Warning(object message)
        {
            _impl.Log(_source(), LogLevel.Warning, message.ToString());
        }

        /// <summary>
        /// Logs the status level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Status(object message)
        {
            _impl.Log(_source(), LogLevel.Status, message.ToString());
        }

        /// <summary>
        /// Logs the info level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Info(object message)
        {
            _impl.Log(_source(), LogLevel.Info, message.ToString());
        }

        /// <summary>
        /// Logs the debug level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Debug(object message)
        {
            // A null message is ignored rather than throwing.
            if (message != null) _impl.Log(_source(), LogLevel.Debug, message.ToString());
        }

        /// <summary>
        /// Logs the <see cref="logLevel"/> and <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="logLevel">Log level.</param>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Log(LogLevel logLevel, object message)
        {
            _impl.Log(_source(), logLevel, message.ToString());
        }

        /// <summary>
        /// Logs the error level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Error(string message)
        {
            _impl.Log(_source(), LogLevel.Error, message);
        }

        /// <summary>
        /// Logs the warning level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Warning(string message)
        {
            _impl.Log(_source(), LogLevel.Warning, message);
        }

        /// <summary>
        /// Logs the status level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Status(string message)
        {
            _impl.Log(_source(), LogLevel.Status, message);
        }

        /// <summary>
        /// Logs the info level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Info(string message)
        {
            _impl.Log(_source(), LogLevel.Info, message);
        }

        /// <summary>
        /// Logs the debug level <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Debug(string message)
        {
            _impl.Log(_source(), LogLevel.Debug, message);
        }

        public static void Trace(string message)
        {
            _impl.Log(_source(), LogLevel.Trace, message);
        }

        /// <summary>
        /// Logs the <see cref="logLevel"/> and <see cref="message"/>.
        /// </summary>
        ///
        /// <param name="logLevel">Log level.</param>
        ///
        /// <param name="message">Message.</param>
        ///
        public static void Log(LogLevel logLevel, string message)
        {
            _impl.Log(_source(), logLevel, message);
        }

        internal static Log Callback
        {
            get
            {
                return _impl.Callback;
            }
        }

        /// <summary>
        /// Ping traffic logs at Debug so the periodic pings stay out of Info output.
        /// </summary>
        internal static LogLevel Level(TypeId typeId)
        {
            if (typeId == TypeId.ping)
                return LogLevel.Debug;
            else
                return LogLevel.Info;
        }

        // Used in class constructors.
        //
        internal static void Error(Type source, string message)
        {
            _impl.Log(source, LogLevel.Error, message);
        }

        // Used in class constructors.
        //
        internal static void Warning(Type source, string message)
        {
            _impl.Log(source, LogLevel.Warning, message);
        }

        // Used in class constructors.
        //
        internal static void Status(Type source, string message)
        {
            _impl.Log(source, LogLevel.Status, message);
        }

        // Used in class constructors.
        //
        internal static void Info(Type source, string message)
        {
            _impl.Log(source, LogLevel.Info, message);
        }

        // Used in class constructors.
        //
        internal static void Debug(Type source, string message)
        {
            _impl.Log(source, LogLevel.Debug, message);
        }

        // Used in class constructors.
        //
        internal static void Log(Type source, LogLevel logLevel, string message)
        {
            _impl.Log(source, logLevel, message);
        }

        /// <summary>
        /// The new Impl is published before the old one is disposed, so callers on other threads
        /// keep finding a live instance. A writer handed over was already nulled in the old Impl,
        /// so this Dispose does not close it.
        /// </summary>
        static void _configure(Impl newImpl)
        {
            var impl = _impl;
            _impl = newImpl;
            impl.Dispose();
        }

        /// <summary>
        /// Frame 0 is this method, frame 1 the public logging method and frame 2 its caller.
        /// Callers must call this directly from a public logging method, or the wrong type is
        /// reported.
        /// </summary>
        static Type _source()
        {
            var stackTrace = new System.Diagnostics.StackTrace();
            var methodBase = stackTrace.GetFrame(2).GetMethod();
            return methodBase.ReflectedType;
        }

        static Impl _impl = new Impl();

        /*
         * Log Implementation
         */
        sealed class Impl : IDisposable
        {
            public Log Callback
            {
                get;
                private set;
            }

            public string LoggerPathName
            {
                get;
                private set;
            }

            public Impl() : this(null, Configuration.LogLevel) {}

            /// <summary>
            /// Opens the file first, so the status line with level and version also reaches the
            /// file.
            /// </summary>
            public Impl(Log log, LogLevel logLevel, string loggerPathName) :
                this(log, logLevel)
            {
                _initialize(loggerPathName);

                var version = UserAgent.Version;
                var status = "level: " + logLevel + ", version: " + version;
                _log(LogLevel.Status, status);
            }

            public Impl(Log log, LogLevel logLevel, Impl impl) :
                this(log, logLevel)
            {
                // Takes ownership of the writer and its path. Nulling the writer in the old Impl
                // keeps that Impl's Dispose from closing it.
                LoggerPathName = impl.LoggerPathName;
                _textWriter = impl._textWriter;
                impl._textWriter = null;
            }

            Impl(Log log, LogLevel logLevel)
            {
                Callback = log;

                // Any non-empty value forces Debug level, whatever level was requested.
                var MIRUSTS_DEBUG = Configuration.getenv("MIRUSTS_DEBUG");

                _logLevel =
                    string.IsNullOrEmpty(MIRUSTS_DEBUG)
                    ? logLevel
                    : LogLevel.Debug;
            }

            public void Dispose()
            {
                if (_textWriter != null)
                    _textWriter.Dispose();

                GC.SuppressFinalize(this);
            }

            public void Log(Type source, LogLevel logLevel, string message)
            {
                // Levels compare by numeric value. A message passes when its level is no greater
                // than the configured one, so lower values are more severe.
                if (_logLevel < logLevel) return;
                // Skips formatting when neither a callback nor a file would receive the message.
                if (Callback == null && _textWriter == null) return;

                _log(source.FullName, logLevel, message);
            }

            /// <summary>
            /// Indexed by (int) LogLevel. Status and Info get no prefix; ALL logs as Trace.
            /// </summary>
            static string[] _prefixes = new [] {
                    "ERROR ",
                    "WARNING ",
                    "",
                    "",
                    "DEBUG ",
                    "TRACE ",
                    "TRACE ",
                };

            LogLevel _logLevel;
            TextWriter _textWriter;
            Timestamp _timestamp = new Timestamp();

            void _initialize(string loggerPathName)
            {
                LoggerPathName = loggerPathName;
                if (string.IsNullOrEmpty(LoggerPathName)) return;

                try
                {
                    // Opening with append keeps earlier logs. The synchronized wrapper serializes
                    // writes from several threads.
                    var loggerWriter = new StreamWriter(LoggerPathName, true);
                    _textWriter = TextWriter.Synchronized(loggerWriter);

                    _log(LogLevel.Status, LoggerPathName);
                }
                catch (Exception x)
                {
                    // On failure the file stays closed and the error goes only to the callback, if
                    // one is set.
                    _log(LogLevel.Error, x.ToString());
                }
            }

            void _log(LogLevel logLevel, string message)
            {
                _log("ElnoRio.Logger", logLevel, message);
            }

            void _log(string source, LogLevel logLevel, string message)
            {
                var prefix = _prefixes[(int) logLevel];

                var initialSize = prefix.Length + source.Length + message.Length + 2;
                var format = new StringBuilder(prefix, initialSize);
                format.Append("[").Append(source).Append("] ").Append(message);
                var logMessage = format.ToString();

                // The callback gets the message without a timestamp; only file lines carry one.
                if (Callback != null)
                    Callback(logLevel, logMessage);

                if (_textWriter != null)
                {
                    initialSize = Timestamp.Length + 1 + logMessage.Length;
                    format = new StringBuilder(initialSize);
                    format.Append(_timestamp.Update()).Append(' ').Append(logMessage);
                    _textWriter.WriteLine(format.ToString());
                    // Flushing after every line keeps a crash from losing lines already logged.
                    _textWriter.Flush();
                }
            }
        }
    }
}
