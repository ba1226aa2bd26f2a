/*
 * Fixed-point money amount stored as a 64-bit count of hundred-millionths. It converts from a
 * Price's precision, does checked arithmetic and comparisons, and converts to double, decimal and
 * text. Every arithmetic operation creates a new instance, and values are compared by significand.
 * Only the equality operators accept null; the others dereference their arguments.
 */
using System;
using System.Globalization;

namespace ElnoRio
{
  public class Money
  {
    private const string _format = "F8";
    private const uint _precision = 8;
    private const double _scale = 0.00000001;
    private static readonly decimal _decimalScale = 0.00000001m;
    
    /// <summary>
    /// Amount in units of Scale, so 150000000 means 1.5.
    /// </summary>
    private long _significand;

    public bool IsZero
    {
      get
      {
        return Significand == 0;
      }
    }

    public long Significand
    {
      get
      {
        return _significand;
      }
    }

    public static uint Precision
    {
      get
      {
        return _precision;
      }
    }

    public static double Scale
    {
      get
      {
        return _scale;
      }
    }

    public Money() : this(0)
    {
    }

    public Money(long significand)
    {
      _significand = significand;
    }

    /// <summary>
    /// Rescales a Price significand to eight decimal places; a null price is replaced by a
    /// default-constructed Price.
    /// </summary>
    public Money(Price price)
    {
      if (price == null)
      {
        price = new Price();
      }

      int[] scales = Price.formatScales;

      if (price.Precision > Precision)
      {
        // When the price has more decimals, divide by the ratio of the two format scales, adding
        // half the divisor first so that halves round up for a non-negative significand; with a
        // divisor of 100, 150 becomes (150 + 50) / 100 = 2.
        int divisor = scales[price.Precision] / scales[Precision];

        _significand = (price.Significand + divisor / 2) / divisor;
      }
      else
      {
        // With equal or fewer decimals, multiply instead; widening both operands to long keeps the
        // product from overflowing int.
        int factor = scales[Precision - price.Precision];

        _significand = (long) price.Significand * (long) factor;
      }
    }

    public override bool Equals(object obj)
    {
      if (!(obj is Money))
      {
        return false;
      }

      return this == (Money) obj;
    }

    public override int GetHashCode()
    {
      // Truncating to int still gives equal amounts equal hashes.
      return (int) Significand;
    }

    public override string ToString()
    {
      CultureInfo culture = CultureInfo.CurrentCulture;

      // Text shows six decimals in the current culture, dropping the last two digits of stored
      // precision.
      return Math.Round(ToDouble(), 6).ToString("F6", culture);
    }

    public static bool operator == (Money money1, Money money2)
    {
      // ReferenceEquals avoids recursing into this overloaded operator, and it makes two nulls
      // equal.
      if (ReferenceEquals(money1, money2))
      {
        return true;
      }

      if (ReferenceEquals(money1, null) || ReferenceEquals(money2, null))
      {
        return false;
      }

      return money1._significand == money2._significand;
    }

    public static bool operator != (Money money1, Money money2)
    {
      return !(money1 == money2);
    }

    public static bool operator < (Money money1, Money money2)
    {
      return LessThan(money1, money2);
    }

    public static bool operator > (Money money1, Money money2)
    {
      return GreaterThan(money1, money2);
    }

    public static bool operator <= (Money money1, Money money2)
    {
      return LessThanOrEqual(money1, money2);
    }

    public static bool operator >= (Money money1, Money money2)
    {
      return GreaterThanOrEqual(money1, money2);
    }

    public static explicit operator double(Money money)
    {
      return money.ToDouble();
    }

    public static explicit operator decimal(Money money)
    {
      return money.ToDecimal();
    }

    public double ToDouble()
    {
      // Double arithmetic may not represent the result exactly; ToDecimal keeps all eight decimals
      // exactly.
      return Significand * Scale;
    }

    public decimal ToDecimal()
    {
      return Significand * _decimalScale;
    }

    public static Money operator - (Money money)
    {
      return Negate(money);
    }
    
    public static Money Negate(Money money)
    {
      return new Money(-money.Significand);
    }

    public static Money operator + (Money money1, Money money2)
    {
      return Add(money1, money2);
    }

    public static Money Add(Money money1, Money money2)
    {
      try
      {
        // The checked context turns long overflow into an exception, which is rethrown carrying
        // the operation's name.
        long significand = checked(money1.Significand + money2.Significand);

        return new Money(significand);
      }
      catch (OverflowException)
      {
        throw new OverflowException("Money addition");
      }
    }

    public static Money operator - (Money minuend, Money subtrahend)
    {
      return Subtract(minuend, subtrahend);
    }

    public static Money Subtract(Money minuend, Money subtrahend)
    {
      try
      {
        long significand = checked(minuend.Significand - subtrahend.Significand);

        return new Money(significand);
      }
      catch (OverflowException)
      {
        throw new OverflowException("Money subtraction");
      }
    }

    public static Money operator * (Money money, int multiplier)
    {
      return Multiply(money, multiplier);
    }

    public static Money operator * (int multiplier, Money money)
    {
      return Multiply(money, multiplier);
    }

    public static Money Multiply(Money money, int multiplier)
    {
      try
      {
        // A negative multiplier flips the sign; overflow is reported the same way as in addition.
        return new Money(checked(money.Significand * multiplier));
      }
      catch (OverflowException)
      {
        throw new OverflowException("Money multiplication");
      }
    }

    public static int Compare(Money money1, Money money2)
    {
      // Returns a negative, zero or positive value from long.CompareTo; both arguments must be
      // non-null.
      return money1.Significand.CompareTo(money2.Significand);
    }

    public static bool GreaterThan(Money money1, Money money2)
    {
      return Compare(money1, money2) > 0;
    }

    public static bool GreaterThanOrEqual(Money money1, Money money2)
    {
      // Built from the strict comparisons, so all four operators agree with Compare.
      return !Money.LessThan(money1, money2);
    }

    public static bool LessThan(Money money1, Money money2)
    {
      return Compare(money1, money2) < 0;
    }

    public static bool LessThanOrEqual(Money money1, Money money2)
    {
      return !Money.GreaterThan(money1, money2);
    }
  }
}
