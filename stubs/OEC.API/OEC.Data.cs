// Stand-in for the outside OEC client library: the enums of namespace OEC.Data that OECInterOp uses.
using System;

namespace OEC.Data
{
    public enum FailReason { InvalidUserOrPassword }

    public enum SymbolLookupMode { Search }

    public enum OrderState { New, Pending, Confirmed, Working, Rejected, Cancelled, Filled, CancelReject }

    public enum CommandType { Create, Modify, Cancel }

    /// <summary>None: created, not yet carried out by the broker.</summary>
    public enum CommandState { None, Executed, Failed }

    public enum OrderSide { Buy, Sell }

    public enum OrderType { Market, Limit, Stop, StopLimit }

    [Flags]
    public enum OrderFlags { None = 0, GTC = 1 }
}
