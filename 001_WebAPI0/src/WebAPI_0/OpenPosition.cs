/*
 * Holds one open position as a protobuf-net message: a ZigZag id, an unsigned quantity, a price,
 * the required trade and statement dates, and an optional UTC trade time. PositionStatus keeps a
 * list of these under its tag 6. The tags 1 to 6 and their DataFormats form the wire contract.
 * Changing either makes messages unreadable to peers that still use the old layout.
 */
using System;
using ProtoBuf;

namespace WebAPI_0
{
    [global::ProtoBuf.ProtoContract(Name = @"OpenPosition")]
    [global::System.Serializable]
    public class OpenPosition : global::ProtoBuf.IExtensible
    {
        private int _id;
        /// <summary>
        /// ZigZag suits a signed id: 1 is written as 2 and -1 as 1, each in a single byte.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int id
        {
            get { return _id; }
            set { _id = value; }
        }

        uint _qty;

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint qty
        {
            get { return _qty; }
            set { _qty = value; }
        }

        double _price;
        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = @"price", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public double price
        {
            get { return _price; }
            set { _price = value; }
        }

        long _trade_date;
        [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name = @"trade_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long trade_date
        {
            get { return _trade_date; }
            set { _trade_date = value; }
        }

        long _statement_date;
        [global::ProtoBuf.ProtoMember(5, IsRequired = true, Name = @"statement_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long statement_date
        {
            get { return _statement_date; }
            set { _statement_date = value; }
        }

        long? _trade_utc_time;

        /// <summary>
        /// Null when the sender omits tag 6; a value of 0 that is present still reads back as 0.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"trade_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long? trade_utc_time
        {
            get  { return _trade_utc_time; }
            set  { _trade_utc_time = value; }
        }
        
        private global::ProtoBuf.IExtension extensionObject;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
}
