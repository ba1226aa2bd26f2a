/*
 * Loads price bars from the rows of a DataTable into a list sorted by bar start time, keeping only
 * the bars that report themselves valid. GetBar rounds a time down to the bar length to find the
 * bar that contains it. EnumrateBars walks the bars in time order and calls back for those that
 * start inside a trade's span.
 */
using System;
using System.Collections.Generic;

using System.Data;

namespace SharedLibrary
{
    public class WebBarCollection
    {
        private SortedList<DateTime, WebBar> webBars = new SortedList<DateTime, WebBar>();
        private TimeSpan barTime = new TimeSpan(0, 0, 20);
        private int barTimeInSeconds = 20;

        public WebBarCollection(DataTable table, int _barTimeInSeconds)
        {
            barTimeInSeconds = _barTimeInSeconds;
            // The bar length in seconds is split into hours, minutes and seconds; 3725 gives 1 h,
            // 2 min and 5 s.
            int barBinFullHours = barTimeInSeconds / (60 * 60);
            int barBinMinutes = (barTimeInSeconds - (barBinFullHours * 3600)) / (60);
            int barBinSeconds = barTimeInSeconds - (barBinFullHours * 3600) - (barBinMinutes * 60);
            barTime = new TimeSpan(barBinFullHours, barBinMinutes, barBinSeconds);
            WebBar bar;
            foreach (DataRow row in table.Rows)
            {
                bar = new WebBar(row);
                // SortedList.Add throws ArgumentException if a second bar has the same start time.
                if (bar.IsValid)
                    webBars.Add(bar.BarStartTime, bar);
            }
        }
        public WebBar GetBar(DateTime fillTime)
        {
            WebBar fillBar = null;
            // Rounds down to a multiple of the bar length counted from DateTime ticks zero; with
            // 20 s bars, 10:00:47 maps to 10:00:40. A missing bar returns null.
            DateTime key = new DateTime((fillTime.Ticks / barTime.Ticks) * barTime.Ticks);
            webBars.TryGetValue(key, out fillBar);
            return fillBar;
        }
        public void EnumrateBars(ProductTrade trade, WebBarCallbackDelegate webBarCallback)
        {
            foreach (WebBar bar in webBars.Values)
            {
                if (bar.BarStartTime >= trade.EntryTime && bar.BarStartTime <= trade.ExitTime)
                {
                    webBarCallback(trade, bar);
                }
                // Bars are in time order, so nothing after the first bar past the exit can be
                // inside the span.
                if (bar.BarStartTime > trade.ExitTime)
                    break;
            }
        }

        public SortedList<DateTime, WebBar> WebBars
        {
            get { return webBars; }
        }
    }
}
