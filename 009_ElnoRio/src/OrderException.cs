/*
 * Exception carrying the order that the failed operation concerned.
 */
using System;

namespace ElnoRio
{
    public class OrderException : Exception
    {
        public IOrder Order { get; private set; }

        internal OrderException(IOrder order, string message)
            : base(message)
        {
            Order = order;
        }
    }
}
