/*
 * Exception tied to the multi-leg order whose operation was refused.
 */
using System;

namespace ElnoRio
{
    public class MultiLegOrderException : Exception
    {
        public IMultiLegOrder MultiLegOrder { get; private set; }

        internal MultiLegOrderException(IMultiLegOrder multiLegOrder, string message)
            : base(message)
        {
            MultiLegOrder = multiLegOrder;
        }
    }
}
