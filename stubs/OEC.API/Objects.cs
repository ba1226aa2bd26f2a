// Stand-in for the outside OEC client library: the data objects OECInterOp reads (contracts, accounts,
// balances, positions, orders, fills, commands, order drafts). Values are kept up to date by the Broker.
using System;
using System.Collections;
using System.Collections.Generic;
using OEC.Data;

namespace OEC.API
{
    public class LoggedUserClientList { }
    public class Price { }
    public class Currency { }
    public class MarginCalculator { public class MarginCalculatorResponse { } }

    public class Exchange
    {
        public string Name;
        public override string ToString() { return Name; }
    }

    public class BaseContract { public string Name; }

    /// <summary>Depth of market, best level first.</summary>
    public class DOM
    {
        public double[] BidLevels, AskLevels;
        public uint[] BidSizes, AskSizes;
    }

    public class Contract
    {
        public string Symbol;
        public double TickSize;
        public Exchange Exchange;
        public BaseContract BaseContract;
        public DOM DOM;
        /// <summary>Money value of one point of price.</summary>
        internal double PointValue;
        internal readonly List<Fill> Trades = new List<Fill>();
        internal double Mid { get { return (DOM.BidLevels[0] + DOM.AskLevels[0]) / 2; } }
    }

    /// <summary>Trades of a contract: parallel arrays, oldest first.</summary>
    public class Ticks
    {
        public DateTime[] Timestamps;
        public double[] Prices;
        public int[] Volumes;
    }

    public class ContractList : List<Contract>
    {
        public Contract First { get { return Count > 0 ? this[0] : null; } }
    }

    public class SymbolLookupCriteria
    {
        private static int lastID;
        public int ID { get; } = System.Threading.Interlocked.Increment(ref lastID);
        public SymbolLookupMode Mode { get; set; }
        public string SearchText { get; set; }
    }

    public class Account
    {
        public string Name;
        public List<Balance> Balances { get; } = new List<Balance>();
        /// <summary>One list per contract traded or held.</summary>
        public List<PositionList> DetailedPositions { get; } = new List<PositionList>();
        public Dictionary<Contract, Position> AvgPositions { get; } = new Dictionary<Contract, Position>();
        internal int MaxQuantity;
    }

    /// <summary>
    /// Money of an account: cash is the opening cash plus realised profit; open profit marks the
    /// positions at the middle of the best bid and ask.
    /// </summary>
    public class Balance
    {
        internal Account account;
        internal double openingCash;
        public double RealizedPnL { get { double r = 0; foreach (Position p in account.AvgPositions.Values) r += p.Realized * p.Contract.PointValue; return r; } }
        public double OpenPnL { get { double r = 0; foreach (Position p in account.AvgPositions.Values) r += (p.Contract.Mid - p.Net.Price) * p.Net.Volume * p.Contract.PointValue; return r; } }
        public double Cash { get { return openingCash + RealizedPnL; } }
        public double NetLiq { get { return Cash + OpenPnL; } }
        public double FutPnL { get { return RealizedPnL + OpenPnL; } }
    }

    public class PositionList : List<Position> { }

    public class PositionFill
    {
        /// <summary>The day's fill behind this lot; null for a position carried from an earlier day.</summary>
        public Fill SourceFill;
        /// <summary>Signed: positive bought, negative sold.</summary>
        public int Quantity;
        public double Price;
    }

    public class NetPosition
    {
        public int Volume;
        /// <summary>Average price of the open lots (first in, first out); 0 when flat.</summary>
        public double Price;
    }

    public class Position
    {
        public Contract Contract;
        public Contract PositionContract { get { return Contract; } }
        public List<PositionFill> Fills { get; } = new List<PositionFill>();
        public NetPosition Net { get; } = new NetPosition();
        /// <summary>Realised profit in price points times lots.</summary>
        internal double Realized;

        /// <summary>Adds a fill and matches it first in, first out against the open lots.</summary>
        internal void Add(PositionFill fill)
        {
            Fills.Add(fill);
            List<double[]> lots = new List<double[]>();     // {signed quantity, price}
            Realized = 0;
            foreach (PositionFill f in Fills)
            {
                int q = f.Quantity;
                while (q != 0 && lots.Count > 0 && Math.Sign(lots[0][0]) != Math.Sign(q))
                {
                    int closed = (int)Math.Min(Math.Abs(lots[0][0]), Math.Abs(q));
                    Realized += closed * (f.Price - lots[0][1]) * Math.Sign(lots[0][0]);
                    lots[0][0] -= closed * Math.Sign(lots[0][0]);
                    q -= closed * Math.Sign(q);
                    if (lots[0][0] == 0) lots.RemoveAt(0);
                }
                if (q != 0) lots.Add(new double[] { q, f.Price });
            }
            double volume = 0, value = 0;
            foreach (double[] lot in lots) { volume += lot[0]; value += Math.Abs(lot[0]) * lot[1]; }
            Net.Volume = (int)volume;
            Net.Price = volume == 0 ? 0 : value / Math.Abs(volume);
        }
    }

    public class Trader { public string Name; }

    public class Fill
    {
        public double Price;
        public int Quantity;
        public Contract Contract;
        public DateTime Timestamp;
    }

    public class Command
    {
        public CommandType Type;
        public CommandState State;
        public DateTime Timestamp = DateTime.UtcNow;
        public string TypeState { get { return Type + ":" + State; } }
        public override string ToString() { return Type + " " + State + " " + Timestamp.ToString("HH:mm:ss.fff"); }
    }

    public class CommandList : List<Command>
    {
        public Command Last { get { return Count > 0 ? this[Count - 1] : null; } }
    }

    public class Order
    {
        public int ID;
        public string Comments;
        public Contract Contract;
        public Account Account;
        public Trader Trader;
        public OrderSide Side;
        public OrderType Type;
        public OrderFlags Flags;
        public double Price, Price2;
        public int Quantity;
        public OrderState CurrentState;
        public DateTime Timestamp;
        public CommandList Commands { get; } = new CommandList();
        public List<Fill> Fills { get; } = new List<Fill>();

        internal int FilledQuantity { get { int n = 0; foreach (Fill f in Fills) n += f.Quantity; return n; } }
    }

    /// <summary>Orders of a client by ID; an order's temporary (negative) ID is replaced on confirmation.</summary>
    public class OrderList : IEnumerable<Order>
    {
        private readonly SortedDictionary<int, Order> orders = new SortedDictionary<int, Order>();
        public bool ContainsKey(int id) { return orders.ContainsKey(id); }
        public Order this[int id] { get { return orders[id]; } }
        internal void Add(Order order) { orders[order.ID] = order; }
        internal void Rekey(int oldID, Order order) { orders.Remove(oldID); orders[order.ID] = order; }
        public IEnumerator<Order> GetEnumerator() { return orders.Values.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    [Flags]
    public enum OrderParts { None = 0, Account = 1, Contract = 2, Side = 4, Quantity = 8, Price = 16, Price2 = 32, Time = 64 }

    public static class Version
    {
        public static readonly DateTime MinimumStart = DateTime.MinValue;
        public static readonly DateTime MaximumEnd = DateTime.MaxValue;
    }

    /// <summary>What a new order or a change asks for; GetInvalidParts names the parts the broker would refuse.</summary>
    public abstract class OrderDraft
    {
        public double Price, Price2;
        public int Quantity;
        public DateTime Start, End;

        protected OrderParts Check(Contract contract, OrderType type, int minQuantity)
        {
            OrderParts bad = OrderParts.None;
            if (contract == null) return OrderParts.Contract;
            if (Quantity < Math.Max(1, minQuantity)) bad |= OrderParts.Quantity;
            if (type != OrderType.Market && !OnTick(Price, contract.TickSize)) bad |= OrderParts.Price;
            if (type == OrderType.StopLimit && !OnTick(Price2, contract.TickSize)) bad |= OrderParts.Price2;
            if (Start > End) bad |= OrderParts.Time;
            return bad;
        }

        private static bool OnTick(double price, double tickSize)
        {
            return price > 0 && Math.Abs(price / tickSize - Math.Round(price / tickSize)) < 1e-6;
        }
    }

    public class NewOrderDraft : OrderDraft
    {
        public string Comments;
        public Contract Contract;
        public Account Account;
        public OrderType Type;
        public OrderSide Side;
        public OrderFlags Flags;

        public OrderParts GetInvalidParts()
        {
            OrderParts bad = Check(Contract, Type, 1);
            if (Account == null) bad |= OrderParts.Account;
            if (Side != OrderSide.Buy && Side != OrderSide.Sell) bad |= OrderParts.Side;
            return bad;
        }
    }

    public class ModifyOrderDraft : OrderDraft
    {
        internal readonly Order Order;

        internal ModifyOrderDraft(Order order)
        {
            Order = order;
            Price = order.Price;
            Price2 = order.Price2;
            Quantity = order.Quantity;
        }

        /// <summary>The quantity may not go below what is already filled.</summary>
        public OrderParts GetInvalidParts()
        {
            return Check(Order.Contract, Order.Type, Order.FilledQuantity + 1);
        }
    }
}
