/*
 * Exception thrown for division by zero, carrying only a message.
 */
namespace ElnoRio
{
    public class DivideByZeroException : System.DivideByZeroException
    {
        internal DivideByZeroException(string message)
            : base(message)
        { }
    }
}
