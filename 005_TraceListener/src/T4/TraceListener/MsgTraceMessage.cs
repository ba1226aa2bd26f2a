namespace T4.TraceListener
{
    /// <summary>
    /// The 008 trace message as the listener queues it, with the sequence number OnTimer gives it.
    /// The sequence is not part of the message's bytes.
    /// </summary>
    public class MsgTraceMessage : T4.Messages.MsgTraceMessage
    {
        public int Sequence;
    }
}
