/*
 * Keeps the library's settings in a static key/value table seeded with defaults and derives the
 * values the rest of the code reads from it. Initialize(name) loads the listed keys from the
 * application configuration section of that name. InitializeFromProperties then builds an Impl
 * snapshot of credentials and endpoints, which every public getter reads. Writes made with
 * setConfig reach those getters only after InitializeFromProperties runs again. The obsolete
 * overload builds the snapshot straight from its arguments and can point all endpoints at a host
 * named in an environment variable.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;

namespace ElnoRio
{
    /// <summary>
    /// manage application configuration
    /// 
    /// config parameters specified statically and by config file:
    ///  1.  "useragent.app", optional, defaults to "invalid-api-app",
    ///      app identifier which usually identifies the external team which
    ///      integrates with the API
    ///
    ///  2. "useragent.key", optional, defaults to "invalid-api-key".
    ///     Used for reporting and debugging.
    ///
    ///  3. "ctrl.host", optional, defaults to "prod:26601;SSL",
    ///          primary control channel
    ///
    ///  4. "acct.host", optional, defaults to "prod:26605;SSL",
    ///          trading channel
    ///
    ///  5. "feed.host", optional, defaults to "prod:26602",
    ///          market data channel
    ///
    ///  6. "default.username", optional, defaults to "invalid-api-user",
    ///          user name
    ///
    ///  7. "default.password", optional, defaults to "invalid-api-password",
    ///          user password
    ///
    ///  8. "default.logfile", optional, no default;
    ///          file logging is configured only when set
    ///  
    /// </summary>
    public static class Configuration
    {
        /// <summary>
        /// Both read the current snapshot. Before any initialization they come from the Impl
        /// defaults: a null user name and password, and endpoints with no host.
        /// </summary>
        public static string UserName { get { return _impl.UserName; } }
        public static string Password { get { return _impl.Password; } }

        public static EndPoint PrimaryEndPoint { get { return _impl.PrimaryEndPoint; } }
        public static EndPoint TradingEndPoint { get { return _impl.TradingEndPoint; } }
        public static EndPoint MarketDataEndPoint { get { return _impl.MarketDataEndPoint; } }

        /// <summary>
        /// InitializeFromProperties reads this when it builds the snapshot and configures the
        /// logger, so assign it before that call; changing it afterwards affects neither.
        /// </summary>
        public static LogLevel LogLevel { get; set; }
        /// <summary>
        /// Reads the table directly rather than the snapshot, and is null unless a log file value
        /// was set or loaded.
        /// </summary>
        public static string LoggerPathName { get { return props[LOGFILE]; } }

        /// <summary>
        /// Adds or replaces any key, not only those in proplist, and does not rebuild the snapshot.
        /// </summary>
        public static void setConfig(String key, string value)
        {
            props[key] = value;
        }

        /// <summary>
        /// Falls back to defaultValue both when the key is absent and when it is stored as null, so
        /// the log file key returns defaultValue until a path is set.
        /// </summary>
        public static string getConfig(String key, string defaultValue)
        {
            string value;
            if (!props.TryGetValue(key, out value) || value == null)
            {
                return defaultValue;
            }
            return value;
        }

        

        public static void Initialize()
        {
            Initialize("ElnoRio");
        }

        /// <summary>
        /// Only keys in proplist are copied, and only when the section is a NameValueCollection
        /// holding a non-null value for them; a missing section leaves every default in place
        /// before the snapshot is rebuilt.
        /// </summary>
        public static void Initialize(string name)
        {
            ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoaming);
            var section = ConfigurationManager.GetSection(name);
            var nvp = section as System.Collections.Specialized.NameValueCollection;

            foreach (var s in proplist)
            {
                if ((nvp != null) && (nvp[s] != null))
                {
                    props[s] = nvp[s];
                }
            }

            InitializeFromProperties();    
            }

        /// <summary>
        /// Each host string is parsed into an EndPoint here, so a host value without a colon
        /// throws. File logging is configured only for a non-empty path, at the current LogLevel.
        /// </summary>
        public static void InitializeFromProperties()
        {
            _impl = new Impl
            {
                UserName = props[USERNAME],
                Password = props[PASSWORD],
                PrimaryEndPoint = new EndPoint(props[CTRL]),
                TradingEndPoint = new EndPoint(props[ACCT]),
                MarketDataEndPoint = new EndPoint(props[FEED]),
                LogLevel = LogLevel,
                LoggerPathName = props[LOGFILE]
            };

            if (!String.IsNullOrEmpty(props[LOGFILE])) {
                
                Logger.Configure(Logger.Callback, props[LOGFILE], LogLevel); }
         }

        [Obsolete("Replaced by Initialize(String name)")]
        public static void Initialize(
            string userName,
            string password,
            EndPoint primaryEndPoint,
            EndPoint tradingEndPoint,
            EndPoint marketDataEndPoint,
            string loggerPathName,
            LogLevel logLevel)
        {
            var config = new Impl
            {
                UserName = userName,
                Password = password,
                PrimaryEndPoint = primaryEndPoint,
                TradingEndPoint = tradingEndPoint,
                MarketDataEndPoint = marketDataEndPoint,
                LogLevel = logLevel,
                LoggerPathName = loggerPathName
            };
            // If getenv returns a non-empty host name, all three endpoints passed in are replaced
            // before the snapshot is published.
            config.SetTestEndPoints(getenv("GALTETEC_ICEBERG"));
            _impl = config;
            if (!String.IsNullOrEmpty(loggerPathName)) Logger.Configure(Logger.Callback, loggerPathName, logLevel);
        }

        internal static string getenv(string variableName)
        {
            return Environment.GetEnvironmentVariable(variableName);
        }

        /// <summary>
        /// Snapshot of resolved settings; each initialization assigns a new instance rather than
        /// editing the existing one.
        /// </summary>
        class Impl
        {
            public string UserName { get; set; }
            public string Password { get; set; }
            public EndPoint PrimaryEndPoint { get; set; }
            public EndPoint TradingEndPoint { get; set; }
            public EndPoint MarketDataEndPoint { get; set; }
            public LogLevel LogLevel { get; set; }
            public string LoggerPathName { get; set; }
            /// <summary>
            /// Endpoints built from null have a null Host, Port 0 and no SSL.
            /// </summary>
            public Impl()
            {
                PrimaryEndPoint = new EndPoint(null);
                TradingEndPoint = new EndPoint(null);
                MarketDataEndPoint = new EndPoint(null);
                LogLevel = LogLevel.Info;
            }
            /// <summary>
            /// Example: host "h" yields "h:26601;SSL", "h:26605;SSL" and "h:26602", each passed
            /// through EndPoint's host-suffix rule. Null or empty changes nothing.
            /// </summary>
            public void SetTestEndPoints(string hostName)
            {
                if(!String.IsNullOrEmpty(hostName))
                {
                    PrimaryEndPoint = new EndPoint(hostName + ":26601;SSL");
                    TradingEndPoint = new EndPoint(hostName + ":26605;SSL");
                    MarketDataEndPoint = new EndPoint(hostName + ":26602");
                }
            }
        }

        /// <summary>
        /// Parses ignoring case; any name Enum.Parse rejects with an ArgumentException, null
        /// included, yields Info.
        /// </summary>
        private static LogLevel _logLevel(string logLevel)
        {
            try { return (LogLevel)Enum.Parse(typeof(LogLevel), logLevel, true); }
            catch (ArgumentException) { }
            return LogLevel.Info;
        }

        /// <summary>
        /// A non-empty path is returned as given; otherwise a file named from UserAgent.Application
        /// is placed in the directory held by the TEMP environment variable.
        /// </summary>
        private static string _loggerPathName(string loggerPathName)
        {
            if (!String.IsNullOrEmpty(loggerPathName)) return loggerPathName;
            var fileName = "ElnoRio." + UserAgent.Application + ".txt";
            return Path.Combine(getenv("TEMP"), fileName);
        }

        /// <summary>
        /// Starts as a default Impl so the getters work before any Initialize call.
        /// </summary>
        private static Impl _impl = new Impl();

        static string APP = "useragent.app";
        static string KEY = "useragent.key";
        static string ACCT = "acct.host";
        static string CTRL = "ctrl.host";
        static string FEED = "feed.host";
        static string USERNAME = "default.username";
        static string PASSWORD = "default.password";
        static string LOGFILE = "default.logfile";
        /// <summary>
        /// Keys that Initialize copies from the configuration section; a key missing here is never
        /// loaded from the file.
        /// </summary>
        static List<string> proplist = new List<string>
          {
              APP, KEY, ACCT, CTRL, FEED, USERNAME, PASSWORD, LOGFILE
          };
        /// <summary>
        /// Every key InitializeFromProperties looks up is present, so its indexer reads do not
        /// throw. The null log file entry leaves file logging off.
        /// </summary>
        static Dictionary<string, string> props = new Dictionary<string, string>
        {
           {APP, "invalid-api-app"},
           {KEY, "invalid-api-key"},
           {CTRL, "prod:26601;SSL"},
           {ACCT, "prod:26605;SSL"},
           {FEED, "prod:26602"},
           {USERNAME, "invalid-api-user"},
           {PASSWORD, "invalid-api-password"},
           {LOGFILE, null}
        };
    }
}
