/*
 * Parses a date packed as a decimal yyyymmdd integer; zero, or any value DateTime rejects, leaves
 * the default value, which IsValid reports as false.
 */
using System;



namespace ElnoRio.Transport {
    internal struct TradeDate : ITradeDate {
        DateTime _value;

        public DateTime DateTime { get { return this._value; } }

        public bool IsValid { get { return this.DateTime != default(DateTime); } }

        public TradeDate(Int32 yyyymmdd) {
            this._value = default(DateTime);
            if (yyyymmdd == 0) { return; }

            try {
                // For example, 123 splits into year 0, month 1, day 23; year 0 is out of range, so
                // the exception is swallowed and the date stays invalid.
                Int32 year = yyyymmdd / 10000;
                Int32 month = (yyyymmdd / 100) % 100;
                Int32 day = yyyymmdd % 100;
                this._value = new DateTime(year, month, day);
            } catch (ArgumentOutOfRangeException) {
            }
        }

        public override string ToString() {
            return this.DateTime.ToShortDateString();
        }
    }
}
