/*
 * Stores a price as an integer significand plus a decimal precision, so the value is Significand /
 * 10^Precision, with the power looked up in formatScales. Constructors either take the parts
 * directly or round a double or decimal onto a tick size's grid. Conversions, text, hashing and
 * equality all go through ToDecimal, so prices at different precisions compare by value. The %
 * operator scales both operands to the finer precision to tell whether a price sits on a tick
 * grid.
 */
using System;

namespace ElnoRio
{
    /// <summary>
    /// Fixed-point price: Significand counts units of 10^-Precision, so precision 2 and
    /// significand 450025 is 4500.25.
    /// </summary>
    public class Price
    {
        /// <summary>
        /// The index is the precision. Ten entries cap precision at 9, and 10^9 still fits in an
        /// int.
        /// </summary>
        internal static int[] formatScales = {
            1, 10, 100, 1000, 10000, 100000, 1000000, 10000000, 100000000, 1000000000
        };

        public uint Precision { get; private set; }
        public int Significand { get; private set; }

        public bool IsZero { get { return Significand == 0; } }

        public Price() : this(0u, 0) {}

        public Price(uint precision) : this(precision, 0) {}

        public Price(uint precision, int significand)
        {
            // Any precision of 10 or more is rejected here, before a lookup into formatScales
            // could go out of range.
            if (precision >= formatScales.Length)
                throw new PrecisionException("precision " + precision);
            Precision = precision;
            Significand = significand;
        }

        public Price(double value, Price tickSize) : this(value, tickSize, MidpointRounding.ToEven) {}

        public Price(decimal value, Price tickSize) : this(value, tickSize, MidpointRounding.ToEven) {}

        public Price(double value, Price tickSize, MidpointRounding midpointRounding)
            : this((decimal)value, tickSize, midpointRounding) {}

        /// <summary>
        /// Rounds the value onto the tick grid, at the tick size's precision.
        /// </summary>
        public Price(decimal value, Price tickSize, MidpointRounding midpointRounding)
            : this(tickSize.Precision)
        {
            // Worked example with tick 0.25 at precision 2 (significand 25): value 4500.30 gives
            // 450030 units, and 450030 / 25 = 18001.2. That rounds to 18001, and 18001 × 25 =
            // 450025, which reads 4500.25.
            decimal units = value * formatScales[Precision];
            // A zero tick falls back to 1, which only rounds to the precision. A negative tick is
            // used by its size.
            int tick = tickSize.Significand == 0 ? 1 : Math.Abs(tickSize.Significand);
            // checked makes a result beyond int range throw OverflowException instead of wrapping.
            // The default midpoint rule is ToEven, so 4500.375 (18001.5 ticks of 25) becomes 18002
            // ticks, which is 4500.50.
            Significand = checked((int)(Math.Round(units / tick, midpointRounding) * tick));
        }

        public double ToDouble()
        {
            // Double division can carry binary rounding, whereas ToDecimal gives the exact decimal
            // value.
            return (double)Significand / formatScales[Precision];
        }

        public decimal ToDecimal()
        {
            return (decimal)Significand / formatScales[Precision];
        }

        public override string ToString()
        {
            // "F" with Precision keeps trailing zeros, so 450000 at precision 2 prints 4500.00,
            // with the invariant culture's dot.
            return ToDecimal().ToString("F" + Precision, Format.CultureInfo);
        }

        public override bool Equals(object obj)
        {
            return obj is Price && this == (Price)obj;
        }

        public override int GetHashCode()
        {
            // This hashes the decimal value rather than the parts, so prices equal under == at
            // different precisions still hash alike.
            return ToDecimal().GetHashCode();
        }

        /// <summary>
        /// Equal in value, whatever the precision: 1.5 at precision 1 equals 1.50 at precision 2.
        /// </summary>
        public static bool operator ==(Price price1, Price price2)
        {
            // The reference check first also makes two nulls equal. The casts to object keep these
            // checks from calling this operator again.
            if ((object)price1 == (object)price2) return true;
            if ((object)price1 == null || (object)price2 == null) return false;
            return price1.ToDecimal() == price2.ToDecimal();
        }

        public static bool operator !=(Price price1, Price price2)
        {
            return !(price1 == price2);
        }

        /// <summary>
        /// The remainder in units of the finer of the two precisions; 0 when price is on the
        /// divisor's grid.
        /// </summary>
        public static long operator %(Price price, Price divisor)
        {
            // Example: 4500.10 as (2, 450010) against tick (2, 25) gives d = 25 and 450010 % 25 =
            // 10, which is off the grid. By contrast, 4.5 as (1, 45) scales to 450 and leaves 0.
            // The sign follows the price, as with C#'s %.
            uint precision = Math.Max(price.Precision, divisor.Precision);
            long d = (long)divisor.Significand * formatScales[precision - divisor.Precision];
            // A zero divisor throws here, whereas the rounding constructor treats a zero tick as
            // 1.
            if (d == 0) throw new DivideByZeroException("Price modulo");
            return (long)price.Significand * formatScales[precision - price.Precision] % d;
        }
    }
}
