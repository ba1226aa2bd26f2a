/*
 * Describes one matched trade inside a purchase-and-sales group as a protobuf-net message:
 * quantity, price, trade and statement dates, and an optional short flag and UTC trade time. Tags
 * 1 to 6 identify the fields on the wire. Nullable members are left out when null and stay null
 * when their tag is absent.
 */
using System;
using ProtoBuf;

namespace WebAPI_0
{
    [global::ProtoBuf.ProtoContract(Name = @"MatchedTrade")]
    [global::System.Serializable]
    public class MatchedTrade : global::ProtoBuf.IExtensible
    {
        uint _qty;

        /// <summary>
        /// Plain unsigned varint: values below 128 take one byte, and 300 takes two.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint qty
        {
            get { return _qty; }
            set { _qty = value; }
        }
        bool? _is_short;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"is_short", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool? is_short
        {
            get { return _is_short; }
            set { _is_short = value; }
        }
        double _price;
        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = @"price", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public double price
        {
            get { return _price; }
            set { _price = value; }
        }
        long _trade_date;

        /// <summary>
        /// ZigZag keeps negative and small values short; for example, -1 is written as 1.
        /// </summary>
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
        /// Nullable with IsRequired false, so a trade without a UTC time sends no tag 6 and reads
        /// back as null, which is distinct from 0.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"trade_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long? trade_utc_time
        {
            get { return _trade_utc_time; }
            set { _trade_utc_time = value; }
        }
        private global::ProtoBuf.IExtension extensionObject;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
}
