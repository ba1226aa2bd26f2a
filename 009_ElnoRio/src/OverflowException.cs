/*
 * Overflow exception carrying only a message.
 */
namespace ElnoRio
{
    public class OverflowException : System.OverflowException
    {
        internal OverflowException(string message)
            : base(message)
        { }
    }
}
