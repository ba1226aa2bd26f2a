/*
 * Requests a change to an existing order as a protobuf-net message. Tags 1 to 5 identify the
 * order, the account and the client order ids, plus the request time, and are always written; tags
 * 6 to 17 are optional nullable values. A null optional is left off the wire and decodes back to
 * null, so a peer can tell a value that was not sent from one sent as 0 or false. Times and prices
 * use ZigZag, while quantities use plain varints. Unknown tags met while decoding are kept in
 * extensionObject and written out again on encoding.
 */
using System;
using ProtoBuf;

namespace WebAPI_0
{
    [Serializable, ProtoContract(Name=@"ModifyOrder")]
    public class ModifyOrder : global::ProtoBuf.IExtensible
    {
        private string _order_id;

        private int _account_id;

        private string _orig_cl_order_id;

        private string _cl_order_id;

        private long _when_utc_time;

        private uint? _qty;

        private uint? _visible_qty;

        private uint? _min_visible_qty;

        private int? _limit_price;

        private int? _stop_price;

        /// <summary>
        /// Each optional time is a nullable long, so leaving it null omits the tag. ZigZag keeps a
        /// value such as -60 to a single byte, written as 119.
        /// </summary>
        private long? _activation_utc_time;

        private bool? _remove_activation_time;

        private long? _suspension_utc_time;

        private bool? _remove_suspension_utc_time;

        private Order.Duration? _duration;

        private long? _good_thru_date;

        private long? _good_thru_utc_time;

        private IExtension extensionObject;

        public ModifyOrder()
        {
        }

        /// <summary>
        /// Tag numbers, not declaration order or property names, identify each value on the wire,
        /// so renumbering any tag breaks decoding by peers that use the existing numbers.
        /// </summary>
        [ProtoMember(1, IsRequired = true, Name = @"order_id", DataFormat = DataFormat.Default)]
        public string order_id
        {
            get
            {
                return _order_id;
            }
            set
            {
                _order_id = value;
            }
        }

        [ProtoMember(2, IsRequired = true, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
        public int account_id
        {
            get
            {
                return _account_id;
            }
            set
            {
                _account_id = value;
            }
        }

        [ProtoMember(3, IsRequired = true, Name = @"orig_cl_order_id", DataFormat = DataFormat.Default)]
        public string orig_cl_order_id
        {
            get
            {
                return _orig_cl_order_id;
            }
            set
            {
                _orig_cl_order_id = value;
            }
        }

        [ProtoMember(4, IsRequired = true, Name = @"cl_order_id", DataFormat = DataFormat.Default)]
        public string cl_order_id
        {
            get
            {
                return _cl_order_id;
            }
            set
            {
                _cl_order_id = value;
            }
        }

        [ProtoMember(5, IsRequired = true, Name = @"when_utc_time", DataFormat = DataFormat.ZigZag)]
        public long when_utc_time
        {
            get
            {
                return _when_utc_time;
            }
            set
            {
                _when_utc_time = value;
            }
        }

        /// <summary>
        /// TwosComplement on an unsigned value is a plain varint: a qty of 300 takes two bytes, and
        /// a null omits tag 6 altogether.
        /// </summary>
        [ProtoMember(6, IsRequired = false, Name = @"qty", DataFormat = DataFormat.TwosComplement)]
        public uint? qty
        {
            get
            {
                return _qty;
            }
            set
            {
                _qty = value;
            }
        }

        [ProtoMember(7, IsRequired = false, Name = @"visible_qty", DataFormat = DataFormat.TwosComplement)]
        public uint? visible_qty
        {
            get
            {
                return _visible_qty;
            }
            set
            {
                _visible_qty = value;
            }
        }

        [ProtoMember(8, IsRequired = false, Name = @"min_visible_qty", DataFormat = DataFormat.TwosComplement)]
        public uint? min_visible_qty
        {
            get
            {
                return _min_visible_qty;
            }
            set
            {
                _min_visible_qty = value;
            }
        }

        /// <summary>
        /// ZigZag keeps negative prices short, so -5 is sent as 9 in one byte. A null sends
        /// nothing, which a receiver can tell apart from a price of 0.
        /// </summary>
        [ProtoMember(9, IsRequired = false, Name = @"limit_price", DataFormat = DataFormat.ZigZag)]
        public int? limit_price
        {
            get
            {
                return _limit_price;
            }
            set
            {
                _limit_price = value;
            }
        }

        [ProtoMember(10, IsRequired = false, Name = @"stop_price", DataFormat = DataFormat.ZigZag)]
        public int? stop_price
        {
            get
            {
                return _stop_price;
            }
            set
            {
                _stop_price = value;
            }
        }

        [ProtoMember(11, IsRequired = false, Name = @"activation_utc_time", DataFormat = DataFormat.ZigZag)]
        public long? activation_utc_time
        {
            get
            {
                return _activation_utc_time;
            }
            set
            {
                _activation_utc_time = value;
            }
        }

        /// <summary>
        /// A nullable bool has three states. Null omits tag 12, while false and true are both
        /// written, so an explicit false still reaches the receiver.
        /// </summary>
        [ProtoMember(12, IsRequired = false, Name = @"remove_activation_time", DataFormat = DataFormat.Default)]
        public bool? remove_activation_time
        {
            get
            {
                return _remove_activation_time;
            }
            set
            {
                _remove_activation_time = value;
            }
        }

        [ProtoMember(13, IsRequired = false, Name = @"suspension_utc_time", DataFormat = DataFormat.ZigZag)]
        public long? suspension_utc_time
        {
            get
            {
                return _suspension_utc_time;
            }
            set
            {
                _suspension_utc_time = value;
            }
        }

        /// <summary>
        /// This flag is tag 14, separate from suspension_utc_time, so the time and the flag can
        /// each be set, omitted or both sent in one message. The class puts no rule between them.
        /// </summary>
        [ProtoMember(14, IsRequired = false, Name = @"remove_suspension_utc_time", DataFormat = DataFormat.Default)]
        public bool? remove_suspension_utc_time
        {
            get
            {
                return _remove_suspension_utc_time;
            }
            set
            {
                _remove_suspension_utc_time = value;
            }
        }

        /// <summary>
        /// A null leaves tag 15 out; a set value is written as a varint, as the TwosComplement
        /// format specifies.
        /// </summary>
        [ProtoMember(15, IsRequired = false, Name = @"duration", DataFormat = DataFormat.TwosComplement)]
        public Order.Duration? duration
        {
            get
            {
                return _duration;
            }
            set
            {
                _duration = value;
            }
        }

        /// <summary>
        /// good_thru_date and good_thru_utc_time are distinct tags 16 and 17, each optional on its
        /// own, so both, either or neither may be present.
        /// </summary>
        [ProtoMember(16, IsRequired = false, Name = @"good_thru_date", DataFormat = DataFormat.ZigZag)]
        public long? good_thru_date
        {
            get
            {
                return _good_thru_date;
            }
            set
            {
                _good_thru_date = value;
            }
        }

        [ProtoMember(17, IsRequired = false, Name = @"good_thru_utc_time", DataFormat = DataFormat.ZigZag)]
        public long? good_thru_utc_time
        {
            get
            {
                return _good_thru_utc_time;
            }
            set
            {
                _good_thru_utc_time = value;
            }
        }

        /// <summary>
        /// Returns the store of unknown tags, creating it only when createIfMissing is true.
        /// </summary>
        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
    }
}
