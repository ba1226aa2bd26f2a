using System;
using System.Collections.Generic;
using System.Globalization;

namespace ElnoRio
{
    /// <summary>
    /// Culture and comparison used for every text the library formats or parses.
    /// </summary>
    public static class Format
    {
        public static CultureInfo CultureInfo { get { return CultureInfo.InvariantCulture; } }

        public static StringComparison IgnoreCase { get { return StringComparison.OrdinalIgnoreCase; } }

        public static string CommaSeparatedList(IEnumerable<string> items)
        {
            return string.Join(", ", items);
        }
    }
}
