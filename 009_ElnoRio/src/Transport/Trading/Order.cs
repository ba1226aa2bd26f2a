/*
 * Decodes the body of many order-related trading messages into one flat set of public fields:
 * identifiers, timing, order type and status, quantities, prices, money amounts, text tags and the
 * trade date. The constructor reads every field in declaration order from a serializer positioned
 * just after the trading header. The TypeId passed in records which order event produced the
 * message, and Trading.Message.Deserialize sets MessageId afterwards.
 */
using System;



namespace ElnoRio.Transport.Trading {

    internal class Order : Message {
        /// <summary>
        /// Several identifiers share a type: UUID, NativeId, LastId and SessionId are all UInt64,
        /// and OrderId and ParentId are both OrderId, so only their position on the wire tells them
        /// apart.
        /// </summary>
        public UInt64 UUID;
        public OrderId OrderId;
        public UInt64 NativeId;
        public OrderId ParentId;
        public UInt64 LastId;
        public UInt16 InstanceId;
        public AccountId AccountId;
        public InstrumentId InstrumentId;
        public UInt64 SessionId;
        public UInt32 UserId;
        public Byte SourceId;
        public Byte RouteId;
        public String ExchangeOrderId;
        public String ExchangeExecId;
        public UInt64 Timestamp;
        public UInt64 USec;
        public ElnoRio.Trading.OrderType OrderType;
        public ElnoRio.Trading.Side Side;
        public ElnoRio.Trading.TimeInForce TimeInForce;
        public Byte Stage;
        public Server.OrderStatus ServerStatus;
        public Server.Reason ServerReason;
        public OrderStatus Status;
        public ElnoRio.Trading.OrderEventType EventType;
        public Byte LastRequestReason;
        /// <summary>
        /// FillQuantity and FillPrice are signed, while the quantity fields that follow are
        /// unsigned, so they are read through different Deserialize overloads.
        /// </summary>
        public Int32 FillQuantity;
        public Int32 FillPrice;
        public UInt32 Quantity;
        public UInt32 QuantityOpen;
        public UInt32 QuantityFilled;
        public UInt32 QuantityRejected;
        public UInt32 MinQuantity;
        public UInt32 MaxShowQuantity;
        public UInt32 QuantityPendingOpen;
        public UInt32 QuantityPendingModify;
        public UInt32 QuantityPendingCancel;
        public Int32 LimitPrice;
        public Int32 TriggerPrice;
        public Money AverageFillPrice;
        public ElnoRio.Trading.Subtypes Subtypes;
        public LicenseType LicenseType;
        public ElnoRio.Trading.ErrorCode ErrorCode;
        public String Message;
        public String Tag;
        public String InternalTag;
        public String Properties;
        public Money Fee;
        public Money Commission;
        /// <summary>
        /// TradeDate is declared as the ITradeDate interface, so the overload that fills it decides
        /// which implementation is stored.
        /// </summary>
        public ITradeDate TradeDate;
        public Byte TransactionType;
        public ElnoRio.Trading.LegType LegType;
        public String SyntheticProperties;

        /// <summary>
        /// Each call advances the serializer, with the overload chosen by the field's declared
        /// type. The sequence must mirror the sender's field layout, since inserting, removing or
        /// retyping a field misaligns every field after it. This one constructor serves the report,
        /// replay, fill, pending, modify, cancel, invalid, fail and reject variants listed in
        /// Trading.Message.Deserialize.
        /// </summary>
        public Order(TypeId typeId, ISerializer serializer) : base(typeId) {
            serializer.Deserialize(out this.UUID);
            serializer.Deserialize(out this.OrderId);
            serializer.Deserialize(out this.NativeId);
            serializer.Deserialize(out this.ParentId);
            serializer.Deserialize(out this.LastId);
            serializer.Deserialize(out this.InstanceId);
            serializer.Deserialize(out this.AccountId);
            serializer.Deserialize(out this.InstrumentId);
            serializer.Deserialize(out this.SessionId);
            serializer.Deserialize(out this.UserId);
            serializer.Deserialize(out this.SourceId);
            serializer.Deserialize(out this.RouteId);
            serializer.Deserialize(out this.ExchangeOrderId);
            serializer.Deserialize(out this.ExchangeExecId);
            serializer.Deserialize(out this.Timestamp);
            serializer.Deserialize(out this.USec);
            serializer.Deserialize(out this.OrderType);
            serializer.Deserialize(out this.Side);
            serializer.Deserialize(out this.TimeInForce);
            serializer.Deserialize(out this.Stage);
            serializer.Deserialize(out this.ServerStatus);
            serializer.Deserialize(out this.ServerReason);
            serializer.Deserialize(out this.Status);
            serializer.Deserialize(out this.EventType);
            serializer.Deserialize(out this.LastRequestReason);
            serializer.Deserialize(out this.FillQuantity);
            serializer.Deserialize(out this.FillPrice);
            serializer.Deserialize(out this.Quantity);
            serializer.Deserialize(out this.QuantityOpen);
            serializer.Deserialize(out this.QuantityFilled);
            serializer.Deserialize(out this.QuantityRejected);
            serializer.Deserialize(out this.MinQuantity);
            serializer.Deserialize(out this.MaxShowQuantity);
            serializer.Deserialize(out this.QuantityPendingOpen);
            serializer.Deserialize(out this.QuantityPendingModify);
            serializer.Deserialize(out this.QuantityPendingCancel);
            serializer.Deserialize(out this.LimitPrice);
            serializer.Deserialize(out this.TriggerPrice);
            serializer.Deserialize(out this.AverageFillPrice);
            serializer.Deserialize(out this.Subtypes);
            serializer.Deserialize(out this.LicenseType);
            serializer.Deserialize(out this.ErrorCode);
            serializer.Deserialize(out this.Message);
            serializer.Deserialize(out this.Tag);
            serializer.Deserialize(out this.InternalTag);
            serializer.Deserialize(out this.Properties);
            serializer.Deserialize(out this.Fee);
            serializer.Deserialize(out this.Commission);
            serializer.Deserialize(out this.TradeDate);
            serializer.Deserialize(out this.TransactionType);
            serializer.Deserialize(out this.LegType);
            serializer.Deserialize(out this.SyntheticProperties);
        }
    }
}
