/*
 * Read-only contracts: a fill's side, quantity, price and exchange; the contents of an order
 * request; and a rejection's error code with its text.
 */
namespace ElnoRio.Trading {
    public interface IExecution {
        Side Side { get; }
        long FillQuantity { get; }
        Price FillPrice { get; }
        Exchange Exchange { get; }
        string ExchangeExecutionId { get; }
        string Message { get; }
    }

    internal interface IInstrumentReference {
        IInstrument Instrument { get; }
        InstrumentId InstrumentId { get; }
    }

    /// <summary>
    /// Each property from Instrument through TimeInForce has a same-named field code in
    /// OrderInputErrorValues.
    /// </summary>
    public interface IOrderInput {
        IAccount Account { get; }
        IInstrument Instrument { get; }
        OrderType OrderType { get; }
        Side Side { get; }
        long Quantity { get; }
        Price LimitPrice { get; }
        Price TriggerPrice { get; }
        TimeInForce TimeInForce { get; }
        bool IsManual { get; }
        LicenseType LicenseType { get; }
    }

    public interface IRejection {
        ErrorCode ErrorCode { get; }
        string Message { get; }
    }
}
