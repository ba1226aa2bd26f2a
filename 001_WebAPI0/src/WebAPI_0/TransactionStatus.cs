/*
 * Describes one transaction event on an order as a protobuf-net message, with the kind of event
 * held in the nested Status enum. Only status, trans_id, trans_utc_time and cl_order_id are
 * required. Every other scalar field is nullable or a string and is written only when set, and
 * trades are appended to the list under tag 9. Most order attributes appear twice, as a prev_
 * field and a plain field with the same type and wire format, so one message carries both values
 * side by side. Tags 1 to 35 and the enum values fix the wire layout.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI_0
{
    [global::ProtoBuf.ProtoContract(Name = @"TransactionStatus")]
    [global::System.Serializable]
    public class TransactionStatus : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Required enum written as a varint of its numeric value. Status declares no member for 0,
        /// so a newly constructed instance holds an undeclared value until status is assigned.
        /// </summary>
        private TransactionStatus.Status _status;
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"status", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public TransactionStatus.Status status
        {
            get { return _status; }
            set { _status = value; }
        }
        /// <summary>
        /// Unsigned 64-bit varint; ids up to 127 take one byte, and the full ulong range fits in
        /// ten.
        /// </summary>
        ulong _trans_id;
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"trans_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public ulong trans_id
        {
            get { return _trans_id; }
            set { _trans_id = value; }
        }
        /// <summary>
        /// ZigZag makes negative values as cheap as positive ones: -2 goes out as 3 and 2 as 4.
        /// </summary>
        long _trans_utc_time;
        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = @"trans_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long trans_utc_time
        {
            get { return _trans_utc_time; }
            set { _trans_utc_time = value; }
        }
        /// <summary>
        /// Nullable ulong with the same varint format as trans_id; null leaves out tag 4, which is
        /// distinct from an explicit 0.
        /// </summary>
        ulong? _ref_trans_id;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"ref_trans_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public ulong? ref_trans_id
        {
            get { return _ref_trans_id; }
            set { _ref_trans_id = value; }
        }
        /// <summary>
        /// Optional string: null is not written, and a missing tag 5 leaves it null.
        /// </summary>
        string _orig_cl_order_id;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"orig_cl_order_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public string orig_cl_order_id
        {
            get { return _orig_cl_order_id; }
            set { _orig_cl_order_id = value; }
        }
        /// <summary>
        /// The only required string here; orig_cl_order_id, fill_counterparty, route_cl_order_id
        /// and text_message are all optional.
        /// </summary>
        string _cl_order_id;
        [global::ProtoBuf.ProtoMember(6, IsRequired = true, Name = @"cl_order_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public string cl_order_id
        {
            get { return _cl_order_id; }
            set { _cl_order_id = value; }
        }
        /// <summary>
        /// Nullable, so a transaction with no fill leaves out tag 7. fill_price uses ZigZag because
        /// it is signed, while quantities are unsigned plain varints.
        /// </summary>
        uint? _fill_qty;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"fill_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? fill_qty
        {
            get { return _fill_qty; }
            set { _fill_qty = value; }
        }
        int? _fill_price;
        [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name = @"fill_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int? fill_price
        {
            get { return _fill_price; }
            set { _fill_price = value; }
        }
        /// <summary>
        /// Getter-only list of nested Trade messages. Each tag 9 element that is read is appended,
        /// so merging two messages into one instance joins their trades.
        /// </summary>
        private readonly List<Trade> _trade = new List<Trade>();
        [global::ProtoBuf.ProtoMember(9, Name = @"trade", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public List<Trade> trade
        {
            get { return _trade; }
        }
        /// <summary>
        /// First of the prev_/plain pairs, whose members share type and DataFormat. For example,
        /// prev_order_qty 5 and order_qty 8 are both one-byte unsigned varints, and either can be
        /// null on its own.
        /// </summary>
        uint? _prev_order_qty;
        [global::ProtoBuf.ProtoMember(10, IsRequired = false, Name = @"prev_order_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? prev_order_qty
        {
            get { return _prev_order_qty; }
            set { _prev_order_qty = value; }
        }

        uint? _order_qty;
        [global::ProtoBuf.ProtoMember(11, IsRequired = false, Name = @"order_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? order_qty
        {
            get { return _order_qty; }
            set { _order_qty = value; }
        }

        /// <summary>
        /// Prices here are ints in ZigZag, matching Trade.price; a limit of -7 is written as 13.
        /// </summary>
        int? _prev_limit_price;
        [global::ProtoBuf.ProtoMember(12, IsRequired = false, Name = @"prev_limit_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int? prev_limit_price
        {
            get { return _prev_limit_price; }
            set { _prev_limit_price = value; }
        }

        int? _limit_price;
        [global::ProtoBuf.ProtoMember(13, IsRequired = false, Name = @"limit_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int? limit_price
        {
            get { return _limit_price; }
            set { _limit_price = value; }
        }

        /// <summary>
        /// Same encoding as the limit price pair; null in either field means that tag was not sent.
        /// </summary>
        int? _prev_stop_price;
        [global::ProtoBuf.ProtoMember(14, IsRequired = false, Name = "prev_stop_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int? prev_stop_price
        {
            get { return _prev_stop_price; }
            set { _prev_stop_price = value; }
        }

        int? _stop_price;
        [global::ProtoBuf.ProtoMember(15, IsRequired = false, Name = "stop_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int? stop_price
        {
            get { return _stop_price; }
            set { _stop_price = value; }
        }

        /// <summary>
        /// Visible quantities are unsigned varints. Null and 0 differ: null leaves the tag out,
        /// while 0 is written.
        /// </summary>
        uint? _prev_visible_qty;
        [global::ProtoBuf.ProtoMember(16, IsRequired = false, Name = "prev_visible_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? prev_visible_qty
        {
            get { return _prev_visible_qty; }
            set { _prev_visible_qty = value; }
        }

        uint? _visible_qty;
        [global::ProtoBuf.ProtoMember(17, IsRequired = false, Name = "visible_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? visible_qty
        {
            get { return _visible_qty; }
            set { _visible_qty = value; }
        }

        uint? _prev_min_visible_qty;
        [global::ProtoBuf.ProtoMember(18, IsRequired = false, Name = "prev_min_visible_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? prev_min_visible_qty
        {
            get { return _prev_min_visible_qty; }
            set { _prev_min_visible_qty = value; }
        }

        uint? _min_visible_qty;
        [global::ProtoBuf.ProtoMember(19, IsRequired = false, Name = "min_visible_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? min_visible_qty
        {
            get { return _min_visible_qty; }
            set { _min_visible_qty = value; }
        }

        /// <summary>
        /// Pairs with fill_qty at tag 7 rather than an adjacent tag; likewise prev_fill_price at
        /// tag 21 pairs with fill_price at tag 8.
        /// </summary>
        uint? _prev_fill_qty;
        [global::ProtoBuf.ProtoMember(20, IsRequired = false, Name = "prev_fill_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? prev_fill_qty
        {
            get { return _prev_fill_qty; }
            set { _prev_fill_qty = value; }
        }

        int? _prev_fill_price;
        [global::ProtoBuf.ProtoMember(21, IsRequired = false, Name = "prev_fill_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int? prev_fill_price
        {
            get { return _prev_fill_price; }
            set { _prev_fill_price = value; }
        }

        /// <summary>
        /// Nullable Order.OrderType, sent as its numeric value in a varint only when set.
        /// </summary>
        Order.OrderType? _prev_order_type;
        [global::ProtoBuf.ProtoMember(22, IsRequired = false, Name = "prev_order_type", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public Order.OrderType? prev_order_type
        {
            get { return _prev_order_type; }
            set { _prev_order_type = value; }
        }

        Order.OrderType? _order_type;
        [global::ProtoBuf.ProtoMember(23, IsRequired = false, Name = "order_type", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public Order.OrderType? order_type
        {
            get { return _order_type; }
            set { _order_type = value; }
        }

        /// <summary>
        /// Repeated enum. Without IsPacked, each Order.ExecInstruction value is written as its own
        /// tag 24 entry. An empty list writes nothing, so empty and absent look the same to a
        /// reader.
        /// </summary>
        private readonly List<Order.ExecInstruction> _prev_exec_instruction = new List<Order.ExecInstruction>();
        [global::ProtoBuf.ProtoMember(24, Name = "prev_exec_instruction", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public List<Order.ExecInstruction> prev_exec_instruction
        {
            get { return _prev_exec_instruction; }
        }

        private readonly List<Order.ExecInstruction> _exec_instruction = new List<Order.ExecInstruction>();
        [global::ProtoBuf.ProtoMember(25, Name = "exec_instruction", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public List<Order.ExecInstruction> exec_instruction
        {
            get { return _exec_instruction; }
        }

        /// <summary>
        /// Nullable Order.Duration pair, with the same varint enum encoding as the order type pair.
        /// </summary>
        Order.Duration? _prev_duration;
        [global::ProtoBuf.ProtoMember(26, IsRequired = false, Name = "prev_duration", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public Order.Duration? prev_duration
        {
            get { return _prev_duration; }
            set { _prev_duration = value; }
        }

        Order.Duration? _duration;
        [global::ProtoBuf.ProtoMember(27, IsRequired = false, Name = "duration", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public Order.Duration? duration
        {
            get { return _duration; }
            set { _duration = value; }
        }

        /// <summary>
        /// Signed 64-bit ZigZag values; a 0 that is present is written and read back as 0, while
        /// null leaves tag 28 out.
        /// </summary>
        long? _prev_good_thru_date;
        [global::ProtoBuf.ProtoMember(28, IsRequired = false, Name = "prev_good_thru_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long? prev_good_thru_date
        {
            get { return _prev_good_thru_date; }
            set { _prev_good_thru_date = value; }
        }

        long? _good_thru_date;
        [global::ProtoBuf.ProtoMember(29, IsRequired = false, Name = "good_thru_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long? good_thru_date
        {
            get { return _good_thru_date; }
            set { _good_thru_date = value; }
        }

        /// <summary>
        /// Unsigned nullable code; this class gives its values no meaning and only carries them.
        /// </summary>
        uint? _reject_code;
        [global::ProtoBuf.ProtoMember(30, IsRequired = false, Name = "reject_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint? reject_code
        {
            get { return _reject_code; }
            set { _reject_code = value; }
        }

        /// <summary>
        /// Like the other optional strings, it is skipped on write when null and stays null when
        /// its tag is absent.
        /// </summary>
        string _fill_counterparty;
        [global::ProtoBuf.ProtoMember(31, IsRequired = false, Name = "fill_counterparty", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public string fill_counterparty
        {
            get { return _fill_counterparty; }
            set { _fill_counterparty = value; }
        }

        string _route_cl_order_id;
        [global::ProtoBuf.ProtoMember(32, IsRequired = false, Name = "route_cl_order_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public string route_cl_order_id
        {
            get { return _route_cl_order_id; }
            set { _route_cl_order_id = value; }
        }

        string _text_message;
        [global::ProtoBuf.ProtoMember(33, IsRequired = false, Name = "text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public string text_message
        {
            get { return _text_message; }
            set { _text_message = value; }
        }

        /// <summary>
        /// The last pair, with the same ZigZag long? encoding as the good-thru date pair at tags 28
        /// and 29.
        /// </summary>
        long? _prev_good_thru_utc_time;
        [global::ProtoBuf.ProtoMember(34, IsRequired = false, Name = "prev_good_thru_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long? prev_good_thru_utc_time
        {
            get { return _prev_good_thru_utc_time; }
            set { _prev_good_thru_utc_time = value; }
        }

        long? _good_thru_utc_time;
        [global::ProtoBuf.ProtoMember(35, IsRequired = false, Name = "good_thru_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long? good_thru_utc_time
        {
            get { return _good_thru_utc_time; }
            set { _good_thru_utc_time = value; }
        }

        /// <summary>
        /// Holds fields with tags this class doesn't declare, created only when protobuf-net asks
        /// with createIfMissing true, so they are written again when this instance is serialized.
        /// </summary>
        private global::ProtoBuf.IExtension extensionObject;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
        /// <summary>
        /// Each ProtoEnum Value equals its C# value, and that number is what travels on the wire,
        /// so renumbering either one breaks exchange with existing peers.
        /// </summary>
        [global::ProtoBuf.ProtoContract(Name = @"Status")]
        public enum Status
        {
            
            /// <summary>
            /// Values run from 1 to 19 with no gaps and no 0; a new member needs an unused number,
            /// 20 or higher, so the existing numbers keep their meaning.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"IN_TRANSIT", Value = 1)]
            IN_TRANSIT = 1,
            
            [global::ProtoBuf.ProtoEnum(Name = @"REJECTED", Value = 2)]
            REJECTED = 2,
            
            [global::ProtoBuf.ProtoEnum(Name = @"ACK_PLACE", Value = 3)]
            ACK_PLACE = 3,
            
            [global::ProtoBuf.ProtoEnum(Name = @"EXPIRED", Value = 4)]
            EXPIRED = 4,
            
            [global::ProtoBuf.ProtoEnum(Name = @"IN_CANCEL", Value = 5)]
            IN_CANCEL = 5,
            
            [global::ProtoBuf.ProtoEnum(Name = @"ACK_CANCEL", Value = 6)]
            ACK_CANCEL = 6,
            
            [global::ProtoBuf.ProtoEnum(Name = @"REJECT_CANCEL", Value = 7)]
            REJECT_CANCEL = 7,
            
            [global::ProtoBuf.ProtoEnum(Name = @"IN_MODIFY", Value = 8)]
            IN_MODIFY = 8,
            
            [global::ProtoBuf.ProtoEnum(Name = @"ACK_MODIFY", Value = 9)]
            ACK_MODIFY = 9,
            
            [global::ProtoBuf.ProtoEnum(Name = @"REJECT_MODIFY", Value = 10)]
            REJECT_MODIFY = 10,
            
            /// <summary>
            /// FILL through FILL_BUST are the contiguous values 11 to 15, so a range check of 11 to
            /// 15 currently selects exactly these five members.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"FILL", Value = 11)]
            FILL = 11,
            
            [global::ProtoBuf.ProtoEnum(Name = @"SUSPEND", Value = 12)]
            SUSPEND = 12,
            
            [global::ProtoBuf.ProtoEnum(Name = @"FILL_CORRECT", Value = 13)]
            FILL_CORRECT = 13,
            
            [global::ProtoBuf.ProtoEnum(Name = @"FILL_CANCEL", Value = 14)]
            FILL_CANCEL = 14,
            
            [global::ProtoBuf.ProtoEnum(Name = @"FILL_BUST", Value = 15)]
            FILL_BUST = 15,
            
            [global::ProtoBuf.ProtoEnum(Name = @"ACTIVEAT", Value = 16)]
            ACTIVEAT = 16,
            
            [global::ProtoBuf.ProtoEnum(Name = @"DISCONNECT", Value = 17)]
            DISCONNECT = 17,
            
            [global::ProtoBuf.ProtoEnum(Name = @"SYNTHETIC_ACTIVATED", Value = 18)]
            SYNTHETIC_ACTIVATED = 18,
            
            [global::ProtoBuf.ProtoEnum(Name = @"UPDATE", Value = 19)]
            UPDATE = 19,
            
        }

    }
}
