/*
 * Decodes a position report or replay body into public fields, read in declaration order from the
 * serializer directly after the trading header.
 */
using System;



namespace ElnoRio.Transport.Trading {

    internal class Position : Message {
        public AccountId AccountId;
        public InstrumentId InstrumentId;
        public Money AverageFillPrice;
        public Int32 Size;
        public Money Open;
        public Money Closed;
        public Money NativeOpen;
        public Money NativeClosed;
        public Double Rate;
        public Int32 WorkingBuy;
        public Int32 WorkingSell;
        public Money MarginUsed;
        public Money OpenCost;
        public Money OpenValue;
        public Int32 LimitBuy;
        public Int32 LimitSell;
        public Money MarginRate;
        public Money Fee;
        public Money Commission;
        public Money LossLimit;
        public UInt32 Flags;

        /// <summary>
        /// The sequence of calls is the wire layout: each overload is chosen by the field's
        /// declared type and advances the serializer, so adding, dropping, reordering or retyping a
        /// field shifts every field read after it. AccountId and InstrumentId come first, and Flags
        /// ends the body. Trading.Message.Deserialize sets MessageId from the header once this
        /// constructor returns.
        /// </summary>
        public Position(TypeId typeId, ISerializer serializer) : base(typeId) {
            serializer.Deserialize(out this.AccountId);
            serializer.Deserialize(out this.InstrumentId);
            serializer.Deserialize(out this.AverageFillPrice);
            serializer.Deserialize(out this.Size);
            serializer.Deserialize(out this.Open);
            serializer.Deserialize(out this.Closed);
            serializer.Deserialize(out this.NativeOpen);
            serializer.Deserialize(out this.NativeClosed);
            serializer.Deserialize(out this.Rate);
            serializer.Deserialize(out this.WorkingBuy);
            serializer.Deserialize(out this.WorkingSell);
            serializer.Deserialize(out this.MarginUsed);
            serializer.Deserialize(out this.OpenCost);
            serializer.Deserialize(out this.OpenValue);
            serializer.Deserialize(out this.LimitBuy);
            serializer.Deserialize(out this.LimitSell);
            serializer.Deserialize(out this.MarginRate);
            serializer.Deserialize(out this.Fee);
            serializer.Deserialize(out this.Commission);
            serializer.Deserialize(out this.LossLimit);
            serializer.Deserialize(out this.Flags);
        }
    }
}
