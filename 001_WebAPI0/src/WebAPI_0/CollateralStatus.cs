/*
 * Carries one account's collateral figures as a protocol buffers message that protobuf-net reads
 * and writes: a list of subscription ids, an optional snapshot flag, and the required account id,
 * currency, total margin and purchasing power. On the wire each value is identified by its
 * ProtoMember tag, 1 to 6, not by its property name or order.
 */
using ProtoBuf;
using System;
using System.Collections.Generic;

namespace WebAPI_0
{
    [global::ProtoBuf.ProtoContract(Name = @"CollateralStatus")]
    [global::System.Serializable]
    public class CollateralStatus : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// The list is created once and has no setter, so protobuf-net appends each incoming
        /// subscription_id to it; reading into a reused instance adds to the old entries.
        /// </summary>
        private readonly List<uint> _subscription_id = new List<uint>();
        [global::ProtoBuf.ProtoMember(1, Name = @"subscription_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public List<uint> subscription_id
        {
            get { return _subscription_id; }
        }

        /// <summary>
        /// Null means absent: nothing is written, and the value stays null when tag 2 is missing.
        /// </summary>
        bool? _is_snapshot;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool? is_snapshot
        {
            get { return _is_snapshot; }
            set { _is_snapshot = value; }
        }
        int _account_id;
        /// <summary>
        /// ZigZag keeps signed values short: -3 is sent as 5 and 3 as 6.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int account_id
        {
            get { return _account_id; }
            set { _account_id = value; }
        }

        string _currency;
        [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name = @"currency", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public string currency
        {
            get { return _currency; }
            set { _currency = value; }
        }

        double _total_margin;
        [global::ProtoBuf.ProtoMember(5, IsRequired = true, Name = @"total_margin", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public double total_margin
        {
            get { return _total_margin; }
            set { _total_margin = value; }
        }

        double _purchasing_power;
        [global::ProtoBuf.ProtoMember(6, IsRequired = true, Name = @"purchasing_power", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public double purchasing_power
        {
            get { return _purchasing_power; }
            set { _purchasing_power = value; }
        }

        /// <summary>
        /// Holds fields with tags this class doesn't declare, created only when createIfMissing is
        /// true, so they survive a read followed by a write.
        /// </summary>
        private global::ProtoBuf.IExtension extensionObject;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
}
