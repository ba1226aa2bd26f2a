/*
 * Declares the contracts the library is written against: a cursor-based serializer for the wire
 * format, the error, date and monitored-connection contracts, and the trading objects that events
 * and callers pass around (instrument, account, order, multi-leg order, balance). Several of them
 * carry a settable object State that no shown code reads, so it is free for the caller. Balances
 * are linked from events rather than filled by a loader: the BalanceEvent types write themselves
 * into an IBalance's LastEvent and MarkToMarket.
 */
using System;
using System.Collections.Generic;
using ElnoRio.Trading;

namespace ElnoRio
{
    /// <summary>
    /// Reads and writes the wire types at <see cref="Offset"/> in <see cref="Buffer"/>.
    /// </summary>
    public interface ISerializer
    {
        /// <summary>
        /// Buffer and Offset form the cursor. The tests read Offset after a run of Serialize calls
        /// as the end of what was written, and they start the next frame there.
        /// </summary>
        byte[] Buffer { get; set; }
        int Offset { get; set; }

        /// <summary>
        /// Each overload writes one value in its wire form. Enums such as Side or OrderType have
        /// their own overloads rather than going through int.
        /// </summary>
        void Serialize(byte b);
        void Serialize(byte[] bytes);
        void Serialize(string s);
        void Serialize(int signed);
        void Serialize(ushort unsigned);
        void Serialize(uint unsigned);
        void Serialize(ulong unsigned);
        void Serialize(double d);
        void Serialize(AccountId id);
        void Serialize(InstrumentId id);
        void Serialize(OrderId id);
        void Serialize(Price price);
        void Serialize(InstrumentTypes instrumentType);
        void Serialize(EventFilters eventFilters);
        void Serialize(LegType legType);
        void Serialize(TimeInForce timeInForce);
        void Serialize(LicenseType licenseType);
        void Serialize(OrderStatus orderStatus);
        /// <summary>
        /// The ElnoRio.Trading OrderStatus and Server.OrderStatus are separate types, so each needs
        /// its own overload, here and in Deserialize.
        /// </summary>
        void Serialize(Server.OrderStatus orderStatus);
        void Serialize(Server.Reason reason);
        void Serialize(ErrorCode errorCode);
        void Serialize(OrderEventType orderEventType);
        void Serialize(OrderType orderType);
        void Serialize(Side side);
        void Serialize(Subtypes subtypes);

        /// <summary>
        /// Deserialize mirrors Serialize through out parameters. A message reads its fields in the
        /// order they were written, as the Control Session reply does with UUID, Key and then
        /// Accounts.
        /// </summary>
        void Deserialize(out byte result);
        void Deserialize(out string result);
        void Deserialize(out ushort result);
        void Deserialize(out int result);
        void Deserialize(out long result);
        void Deserialize(out uint result);
        void Deserialize(out ulong result);
        void Deserialize(out double result);
        /// <summary>
        /// Money, long and ITradeDate can be read, but they have no Serialize overload here.
        /// </summary>
        void Deserialize(out Money result);
        void Deserialize(out ITradeDate result);
        /// <summary>
        /// Unlike the others, this returns the raw bytes of the given length instead of filling an
        /// out parameter.
        /// </summary>
        byte[] Deserialize(int length);
        void Deserialize(out AccountId result);
        void Deserialize(out InstrumentId result);
        void Deserialize(out OrderId result);
        void Deserialize(out InstrumentTypes result);
        void Deserialize(out LegType result);
        void Deserialize(out TimeInForce result);
        void Deserialize(out LicenseType result);
        void Deserialize(out OrderStatus result);
        void Deserialize(out Server.OrderStatus result);
        void Deserialize(out Server.Reason result);
        void Deserialize(out ErrorCode result);
        void Deserialize(out OrderEventType result);
        void Deserialize(out OrderType result);
        void Deserialize(out Side result);
        void Deserialize(out Subtypes result);
    }

    /// <summary>
    /// An error reported on a connection; CanRetry false means the connection stays down.
    /// </summary>
    public interface IException
    {
        bool CanRetry { get; }
        string Message { get; }
    }

    public interface ITradeDate
    {
        DateTime DateTime { get; }
        bool IsValid { get; }
    }

    /// <summary>
    /// A connection the <see cref="ConnectionMonitor"/> pings and reopens.
    /// </summary>
    public interface IMonitoredConnection
    {
        bool IsOpen { get; }
        int Messages { get; }
        bool Monitor(int iteration);
        void Ping();
        void OnConnect();
        /// <summary>
        /// This takes object rather than IException, so an implementation has to inspect what it is
        /// given.
        /// </summary>
        void OnConnectError(object exc);
    }

    public interface IInstrument
    {
        InstrumentId Id { get; }
        string Symbol { get; }
        string ProductCode { get; }
        string Description { get; }
        /// <summary>
        /// Precision is the number of decimal places a Price of this instrument carries. A
        /// PositionExecution builds its fill as new Price(Precision, raw), so a raw 450025 at
        /// precision 2 reads 4500.25.
        /// </summary>
        uint Precision { get; }
        ulong PointValue { get; }
        uint PriceFormat { get; }
        InstrumentTypes InstrumentType { get; }
        bool Active { get; }
        Currency Currency { get; }
        Exchange Exchange { get; }
        Price TickSize { get; }
        object State { get; set; }
        /// <summary>
        /// MakePrice rounds onto the tick grid. In the tests, an instrument with tick 0.25 turns
        /// 4500.30 into 4500.25.
        /// </summary>
        Price MakePrice(double value);
    }

    public interface IAccount
    {
        AccountId Id { get; }
        string Name { get; }
        AccountType AccountType { get; }
        Session Session { get; }
        Currency Currency { get; }
    }

    /// <summary>
    /// Because IOrder extends IOrderInput, an order's quantity and limit price are read through it.
    /// The tests expect Replace with an input identical to the current one to be refused with
    /// NoChange.
    /// </summary>
    public interface IOrder : IOrderInput
    {
        OrderId Id { get; set; }
        OrderStatus Status { get; }
        object State { get; set; }
        OrderEvent LastEvent { get; set; }
        IEnumerable<OrderExecution> Executions { get; }
        IMultiLegOrder MultiLegOrder { get; set; }
        LegType LegType { get; set; }
        OrderInput OrderInput { get; set; }
        IPosition Position { get; }
        bool isComplete();
        void Send();
        void Cancel();
        void Replace(OrderInput orderInput);
        OrderEvent update(OrderEvent orderEvent);
    }

    public interface IMultiLegOrder
    {
        OrderId Id { get; set; }
        IAccount Account { get; }
        OrderStatus Status { get; }
        IEnumerable<IOrder> Legs { get; }
        IInstrument Instrument { get; }
        object State { get; set; }
        void Send();
        void Cancel();
        /// <summary>
        /// Update receives one leg's event. In the tests, a fill on one leg of an OCA group ends
        /// with the other leg canceled.
        /// </summary>
        void Update(OrderEvent legEvent);
    }

    public interface IBalance
    {
        Currency Currency { get; }
        BalanceEvent LastEvent { get; set; }
        /// <summary>
        /// Both are settable because events set them. A BalanceMarkToMarket given a Balance writes
        /// itself into MarkToMarket, and a BalanceEvent built from that mark-to-market writes
        /// itself into LastEvent.
        /// </summary>
        BalanceMarkToMarket MarkToMarket { get; set; }
        IEnumerable<IPosition> Positions { get; }
        object State { get; set; }
        IPosition GetPosition(IInstrument instrument);
        void Add(IPosition position);
    }
}
