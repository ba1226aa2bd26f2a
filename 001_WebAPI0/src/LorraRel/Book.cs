using System;

namespace LorraRel
{
    /// <summary>
    /// Depth book of one symbol in the form the platform's PriceUpdateCallback takes it: ten levels
    /// per side as parallel price and size arrays, prices in ticks. Bids are kept best (highest)
    /// first, asks best (lowest) first; unused levels hold 0 price and 0 size.
    /// </summary>
    public class Book
    {
        public const int Levels = 10;

        /// <summary>
        /// Time zone id of US Central time: the Windows id where the system knows it, else the IANA
        /// id (Mono on Linux).
        /// </summary>
        public static readonly string CentralTimeZoneId = FindCentralTimeZoneId();

        public string symbolName;
        public int lastPrice, lastTime, lastSize;
        /// <summary>
        /// Number of levels kept per side, at most Levels. Levels pushed past it are dropped.
        /// </summary>
        public int MaxDepth = Levels;
        public int[] bidPrice = new int[Levels];
        public int[] bidSize = new int[Levels];
        public int[] askPrice = new int[Levels];
        public int[] askSize = new int[Levels];

        public Book(string symbol)
        {
            symbolName = symbol;
        }

        /// <summary>
        /// Empties both sides and the last trade.
        /// </summary>
        public void Reset()
        {
            Array.Clear(bidPrice, 0, Levels);
            Array.Clear(bidSize, 0, Levels);
            Array.Clear(askPrice, 0, Levels);
            Array.Clear(askSize, 0, Levels);
            lastPrice = lastTime = lastSize = 0;
        }

        /// <summary>
        /// Deletes the level at priceTicks, if there is one.
        /// </summary>
        public void UpdateBook(bool isBid, int priceTicks)
        {
            UpdateBook(isBid, priceTicks, 0);
        }

        /// <summary>
        /// Sets the size of the level at priceTicks: an existing level gets the new size, a new price
        /// is inserted in price order (worse levels move down, the last one past MaxDepth drops out),
        /// and size 0 deletes the level (worse levels move up).
        /// </summary>
        public void UpdateBook(bool isBid, int priceTicks, int size)
        {
            int[] prices = isBid ? bidPrice : askPrice;
            int[] sizes = isBid ? bidSize : askSize;
            int depth = Math.Max(0, Math.Min(MaxDepth, Levels));
            int i = 0;

            // first level that is not better than priceTicks
            while (i < depth && sizes[i] != 0 && (isBid ? prices[i] > priceTicks : prices[i] < priceTicks))
            {
                i++;
            }
            bool exists = i < depth && sizes[i] != 0 && prices[i] == priceTicks;

            if (size == 0)
            {
                if (exists)
                {
                    Array.Copy(prices, i + 1, prices, i, Levels - i - 1);
                    Array.Copy(sizes, i + 1, sizes, i, Levels - i - 1);
                    prices[Levels - 1] = sizes[Levels - 1] = 0;
                }
            }
            else if (exists)
            {
                sizes[i] = size;
            }
            else if (i < depth)
            {
                Array.Copy(prices, i, prices, i + 1, Levels - i - 1);
                Array.Copy(sizes, i, sizes, i + 1, Levels - i - 1);
                prices[i] = priceTicks;
                sizes[i] = size;
            }
            for (int j = depth; j < Levels; j++)
            {
                prices[j] = sizes[j] = 0;
            }
        }

        /// <summary>
        /// Price in whole ticks of tickSize, rounded to the nearest tick so that binary fractions
        /// such as 0.1 do not lose a tick.
        /// </summary>
        public static int ConvertToTicks(double price, double tickSize)
        {
            return (int)Math.Round(price / tickSize);
        }

        public static double ConvertToPrice(int ticks, double tickSize)
        {
            return ticks * tickSize;
        }

        /// <summary>
        /// The platform's integer time of a Central-time value: HHMMSS, e.g. 14:30:05 is 143005.
        /// </summary>
        public static int ConvertToPlatformET(DateTime centralTime)
        {
            return centralTime.Hour * 10000 + centralTime.Minute * 100 + centralTime.Second;
        }

        private static string FindCentralTimeZoneId()
        {
            try
            {
                return TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time").Id;
            }
            catch (TimeZoneNotFoundException)
            {
                return "America/Chicago";
            }
        }
    }
}
