/*
 * Exception carrying the position that the failed operation concerned.
 */
using System;

namespace ElnoRio
{
    public class PositionException : Exception
    {
        public IPosition Position { get; private set; }

        internal PositionException(IPosition position, string message)
            : base(message)
        {
            Position = position;
        }
    }
}
