/*
 * Arithmetic exception for precision errors, carrying a message.
 */
using System;

namespace ElnoRio
{
    public class PrecisionException : ArithmeticException
    {
        internal PrecisionException(string message)
            : base(message)
        { }
    }
}
