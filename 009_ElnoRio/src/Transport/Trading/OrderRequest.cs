/*
 * OrderRequest is a message that carries one order's identifiers, quantities, prices, routing
 * data, tags and synthetic-leg values. Serialize writes these to an ISerializer. It calls Reset
 * first, then writes each property one at a time in a fixed sequence, and calls the base
 * Message.Serialize last. Moving, adding or removing a call changes where every later value lands
 * in the output.
 */
using ElnoRio.Trading;

namespace ElnoRio.Transport.Trading
{
    internal class OrderRequest : Message
    {
        public ulong UUID { get; set; }

        public OrderId OrderId { get; set; }
        public OrderId ParentId { get; set; }

        public ulong SessionId { get; set; }
        public InstrumentId InstrumentId { get; set; }
        public AccountId AccountId { get; set; }
        public uint UserId { get; set; }
        public uint Quantity { get; set; }
        public Price LimitPrice { get; set; }
        public Price TriggerPrice { get; set; }
        public uint MinQuantity { get; set; }
        public uint MaxShowQuantity { get; set; }
        public Subtypes Subtypes { get; set; }
        public OrderType OrderType { get; set; }
        public Side Side { get; set; }
        public TimeInForce TimeInForce { get; set; }
        public byte RouteId { get; set; }
        public LicenseType LicenseType { get; set; }
        public string Tag { get; set; }
        public string InternalTag { get; set; }
        public string Route { get; set; }
        public byte PegType { get; set; }
        public double PegOffset { get; set; }

        // Synthetic order information.
        public LegType LegType { get; set; }
        public int SyntheticId { get; set; }
        public int A { get; set; }
        public int B { get; set; }
        public int C { get; set; }
        public int D { get; set; }
        public long RAX { get; set; }
        public long RBX { get; set; }
        public long RCX { get; set; }
        public long RDX { get; set; }

        /// <summary>
        /// The type and message identifiers are passed unchanged to the Message base constructor;
        /// this class adds no checks of its own.
        /// </summary>
        public OrderRequest(TypeId typeId, MessageId messageId)
            : base(typeId, messageId)
        {
        }

        public override void Serialize(ISerializer serializer)
        {
            // Reset runs before any field is written, so whatever it does to the serializer
            // happens ahead of the order data.
            Reset(serializer);

            // Each call below writes one property, using the serializer overload that matches that
            // property's type.
            serializer.Serialize(UUID);
            serializer.Serialize(OrderId);
            serializer.Serialize(ParentId);
            serializer.Serialize(SessionId);
            serializer.Serialize(InstrumentId);
            serializer.Serialize(AccountId);
            serializer.Serialize(UserId);
            serializer.Serialize(Quantity);
            serializer.Serialize(LimitPrice);
            serializer.Serialize(TriggerPrice);
            serializer.Serialize(MinQuantity);
            serializer.Serialize(MaxShowQuantity);
            serializer.Serialize(Subtypes);
            serializer.Serialize(OrderType);
            serializer.Serialize(Side);
            serializer.Serialize(TimeInForce);
            serializer.Serialize(RouteId);
            serializer.Serialize(LicenseType);
            serializer.Serialize(Tag);
            serializer.Serialize(InternalTag);
            serializer.Serialize(Route);
            serializer.Serialize(PegType);
            serializer.Serialize(PegOffset);

            // The synthetic-leg values follow right after PegOffset. They keep the same order as
            // their declarations, except for the four long values written below.
            serializer.Serialize(LegType);
            serializer.Serialize(SyntheticId);
            serializer.Serialize(A);
            serializer.Serialize(B);
            serializer.Serialize(C);
            serializer.Serialize(D);

            // Each long is cast to double before it is written, so it goes out as a double and not
            // a long; for example, 5 is written as 5.0.
            serializer.Serialize((double)RAX);
            serializer.Serialize((double)RBX);
            serializer.Serialize((double)RCX);
            serializer.Serialize((double)RDX);

            // The base serialization comes after every field of this class.
            base.Serialize(serializer);
        }

    }
}
