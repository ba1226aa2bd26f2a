using System;
using System.Collections;
using System.Xml;

namespace T4.TraceListener
{
    /// <summary>
    /// Listener settings, from the attributes of the T4TraceListener config section or from
    /// comma-separated Name=Value init data. Path, Streaming, Saving and MaxFileSize (bytes) are
    /// read here; every setting is also kept in Settings, which TraceConnection hands to its
    /// connection (Type, HostAddress, Timer, MaxPendingHeartbeats).
    /// </summary>
    public class TraceConfiguration
    {
        private string msInstance = "";
        private string msPath = "";
        private bool mbStreaming = false;
        private bool mbSaving = true;
        private long mlMaxFileSize = 5000000;
        private Hashtable moSettings = new Hashtable();

        public TraceConfiguration(XmlNode section)
        {
            if (section != null && section.Attributes != null)
            {
                foreach (XmlAttribute oAttr in section.Attributes)
                    moSettings[oAttr.Name] = oAttr.Value;
            }
            Load();
        }

        /// <summary>
        /// Init data without commas is only the instance name (the listener also takes it as a
        /// subfolder); with commas it is a list such as "Instance=Api,Path=Logs\App,MaxFileSize=1000000".
        /// </summary>
        public TraceConfiguration(string initData)
        {
            if (initData == null)
                initData = "";

            if (initData.Contains(","))
            {
                foreach (string sPair in initData.Split(','))
                {
                    int iPos = sPair.IndexOf('=');
                    if (iPos > 0)
                        moSettings[sPair.Substring(0, iPos).Trim()] = sPair.Substring(iPos + 1).Trim();
                }
            }
            else
            {
                moSettings["Instance"] = initData;
            }
            Load();
        }

        private void Load()
        {
            msInstance = GetSetting("Instance", "");
            msPath = GetSetting("Path", "");
            mbStreaming = Convert.ToBoolean(GetSetting("Streaming", "false"));
            mbSaving = Convert.ToBoolean(GetSetting("Saving", "true"));
            mlMaxFileSize = Convert.ToInt64(GetSetting("MaxFileSize", "5000000"));
        }

        private string GetSetting(string psName, string psDefault)
        {
            if (moSettings[psName] != null)
                return (string)moSettings[psName];
            else
                return psDefault;
        }

        public string Instance
        {
            get { return msInstance; }
            set { msInstance = value ?? ""; }
        }

        public string Path
        {
            get { return msPath; }
        }

        public bool Streaming
        {
            get { return mbStreaming; }
        }

        public bool Saving
        {
            get { return mbSaving; }
        }

        public long MaxFileSize
        {
            get { return mlMaxFileSize; }
        }

        public IDictionary Settings
        {
            get { return moSettings; }
        }
    }
}
