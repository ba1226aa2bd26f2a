/*
 * Holds one trade as a mutable record: its side, integer price and size, trade time and a
 * TopOfBook object. Each value is exposed through a plain get/set property that performs no
 * checks, so zero or negative values are kept as given.
 */
using System;

namespace SharedLibrary
{
    public class Tick
    {
        //Tick Instance Variables:
        protected TradeType type;
        protected int price;
        protected int size;
        protected DateTime timeStamp;
        protected TopOfBook topOfBook;

        public TradeType TradeType
        {
            get
            {
                return type;
            }
            set
            {
                type = value;
            }
        }

        public int Price
        {
            get
            {
                return price;
            }

            set
            {
                price = value;
            }
        }

        public int Size
        {
            get
            {
                return size;
            }

            set
            {
                size = value;
            }
        }

        public DateTime TradeTime
        {
            get
            {
                return timeStamp;
            }
            set
            {
                timeStamp = value;
            }
        }

        public TopOfBook TopOfBook
        {
            get
            {
                return topOfBook;
            }
            set
            {
                topOfBook = value;
            }
        }

        /// <summary>
        /// Stamps the tick with DateTime.Now on the local clock, zero price and size, and
        /// TradeType.Undefined.
        /// </summary>
        public Tick()
        {
            type = TradeType.Undefined;
            price = 0;
            size = 0;
            timeStamp = DateTime.Now;
            topOfBook = new TopOfBook();
        }

        /// <summary>
        /// Uses the given trade time instead of the clock. The side still starts as Undefined, and
        /// each tick gets its own new TopOfBook rather than a shared one.
        /// </summary>
        public Tick(DateTime _tradeTime, int _price, int _size)
        {
            type = TradeType.Undefined;
            price = _price;
            size = _size;
            timeStamp = _tradeTime;
            topOfBook = new TopOfBook();
        }
    }
}
