/*
 * Wraps a JSON string and reads string values by key using plain text search rather than a parser.
 */
using System;

namespace ElnoRio
{
    public class Properties
    {
        public string this[string key]
        {
            get
            {
                // Finds the quoted key, the colon after it, and then the text between the next two
                // quotes. For example, {"Name":"x"} with key name gives "x"; null if any step
                // fails.
                int i = _json.IndexOf('"' + key + '"', Format.IgnoreCase);
                if (i < 0) return null;
                i = _json.IndexOf(':', i + key.Length + 2);
                if (i < 0) return null;
                i = _json.IndexOf('"', ++i);
                if (i < 0) return null;
                int j = _json.IndexOf('"', ++i);
                return j < 0 ? null : _json.Substring(i, j - i);
            }
        }
        public Properties(string json)
        {
            _json = json;
        }
        public override string ToString()
        {
            return _json;
        }

        private string _json;
    }
}
