using System;
using System.Globalization;

namespace SharedLibrary
{
    /// <summary>
    /// Tick arithmetic of a contract. A price in ticks is the price times tickMultiplier, for
    /// example 1234.25 with tickMultiplier 100 is 123425 ticks, and tickSize is the smallest step
    /// in those units (25 for a 0.25 tick).
    /// </summary>
    public class PriceConversions
    {
        protected int tickSize;
        protected int ticksPerPoint;
        protected int tickMultiplier;
        protected int decimalPlaces;
        protected double pointSize;
        protected double decimalTickSize;

        public PriceConversions(int _tickSize,
                                int _ticksPerPoint,
                                int _tickMultiplier,
                                int _decimalPlaces,
                                double _pointSize,
                                double _decimalTickSize)
        {
            tickSize = _tickSize;
            ticksPerPoint = _ticksPerPoint;
            tickMultiplier = _tickMultiplier;
            decimalPlaces = _decimalPlaces;
            pointSize = _pointSize;
            decimalTickSize = _decimalTickSize;
        }

        /// <summary>
        /// Price in points to ticks, rounded to the nearest unit: 1234.25 gives 123425.
        /// </summary>
        public int ConvertPriceToTicks(double price)
        {
            return (int)Math.Round(price * Multiplier);
        }

        /// <summary>
        /// Ticks back to a price in points: 123425 gives 1234.25.
        /// </summary>
        public double ConvertTicksToDecimal(int ticks)
        {
            return ((double)ticks) / Multiplier;
        }

        public string FormatPrice(PriceFormatType type, int price)
        {
            return FormatPrice(type, (double)price, false);
        }

        /// <summary>
        /// PointDecimal gives "1234.25"; PointFraction gives the points and the number of whole
        /// ticks into the point, e.g. 110 16/32 as "110.16"; Integer gives the points rounded.
        /// roundToTick first rounds the price to a multiple of tickSize.
        /// </summary>
        public string FormatPrice(PriceFormatType type, double priceInTicks, bool roundToTick)
        {
            long ticks = (long)Math.Round(priceInTicks);
            if (roundToTick && tickSize > 0)
                ticks = (long)Math.Round(priceInTicks / tickSize) * tickSize;

            string sign = (ticks < 0) ? "-" : "";
            ticks = Math.Abs(ticks);
            long points = ticks / Multiplier;
            long rest = ticks % Multiplier;
            string formattedPx = "";
            switch (type)
            {
                case PriceFormatType.PointDecimal:
                    formattedPx = (((double)ticks) / Multiplier).ToString("F" + Math.Max(0, Math.Min(15, decimalPlaces)), CultureInfo.InvariantCulture);
                    break;
                case PriceFormatType.PointFraction:
                    int digits = Math.Max(1, (Math.Max(ticksPerPoint, 1) - 1).ToString().Length);
                    long fraction = (tickSize > 0) ? rest / tickSize : rest;
                    formattedPx = points.ToString() + "." + fraction.ToString().PadLeft(digits, '0');
                    break;
                case PriceFormatType.Integer:
                    formattedPx = Math.Round(((double)ticks) / Multiplier).ToString("F0", CultureInfo.InvariantCulture);
                    break;
            }
            return sign + formattedPx;
        }

        private int Multiplier { get { return (tickMultiplier > 0) ? tickMultiplier : 1; } }
    }
}
