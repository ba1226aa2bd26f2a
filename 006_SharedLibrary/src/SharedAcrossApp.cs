using System;
using System.Globalization;

namespace SharedLibrary
{
    /// <summary>
    /// Time, symbol-name and session helpers shared by the whole application.
    /// </summary>
    public static class SharedAcrossApp
    {
        public static DateTime GetApplicationTime()
        {
            return DateTime.Now;
        }

        /// <summary>
        /// For example "CME", "ES" and "Z12" give "CME/ESZ12", the same form as AppSymbolName.
        /// </summary>
        public static string MakeAppSymbolName(string exchangeName, string productName, string expiration)
        {
            return exchangeName + "/" + productName + expiration;
        }

        /// <summary>
        /// Splits "exchange/symbol" at the first '/'. Without a '/' the exchange is empty and the
        /// whole text is the symbol.
        /// </summary>
        public static void ParseSymbol(string appSymbolName, out string exchangeName, out string symbolName)
        {
            int slash = appSymbolName.IndexOf('/');
            exchangeName = (slash < 0) ? "" : appSymbolName.Substring(0, slash);
            symbolName = appSymbolName.Substring(slash + 1);
        }

        /// <summary>
        /// Reads yyyymmdd (20121221) or any invariant-culture date and time; bad text throws.
        /// </summary>
        public static DateTime ParseDateTime(string text)
        {
            DateTime dt;
            if (DateTime.TryParseExact(text.Trim(), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out dt))
                return dt;
            return DateTime.Parse(text, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Finds the sessions a fill belongs to; times are HHMM. The session is the one whose close
        /// is the first weekday close at or after the fill; it opens at the last open before that
        /// close (an open later than the close in the day means the evening before). The day
        /// session lies on the close's date, and the week runs from wsOpen on the Sunday to
        /// wsClose on the Friday of the session's week.
        /// </summary>
        public static void CalculateStartEndTimes(DateTime fillTime, int wsOpen, int wsClose, int sOpen, int sClose, int dsOpen, int dsClose,
                                                  ref DateTime weekSessionOpen, ref DateTime weekSessionClose,
                                                  ref DateTime sessionOpen, ref DateTime sessionClose,
                                                  ref DateTime daySessionOpen, ref DateTime daySessionClose)
        {
            sessionClose = fillTime.Date + HHMM(sClose);
            if (sessionClose < fillTime)
                sessionClose = sessionClose.AddDays(1);
            while (sessionClose.DayOfWeek == DayOfWeek.Saturday || sessionClose.DayOfWeek == DayOfWeek.Sunday)
                sessionClose = sessionClose.AddDays(1);
            sessionOpen = sessionClose.Date + HHMM(sOpen);
            if (sessionOpen >= sessionClose)
                sessionOpen = sessionOpen.AddDays(-1);

            daySessionOpen = sessionClose.Date + HHMM(dsOpen);
            daySessionClose = sessionClose.Date + HHMM(dsClose);

            DateTime friday = sessionClose.Date.AddDays(DayOfWeek.Friday - sessionClose.DayOfWeek);
            weekSessionClose = friday + HHMM(wsClose);
            weekSessionOpen = friday.AddDays(-5) + HHMM(wsOpen);
        }

        private static TimeSpan HHMM(int hhmm)
        {
            return new TimeSpan(hhmm / 100, hhmm % 100, 0);
        }
    }
}
