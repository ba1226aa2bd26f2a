using System;

namespace ElnoRio.Transport {

    /// <summary>
    /// Formats times for log lines and event text.
    /// </summary>
    public partial struct Timestamp {
        const string _format = "yyyy-MM-dd HH:mm:ss.ffffff";

        public static int Length { get { return _format.Length; } }

        public string Update() {
            return Update(DateTime.Now);
        }

        public string Update(DateTime dateTime) {
            return dateTime.ToString(_format, Format.CultureInfo);
        }
    }
}
