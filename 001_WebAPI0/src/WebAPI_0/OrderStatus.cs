/*
 * Reports the state of one order as a protobuf-net message: the status code, ids, timestamps, fill
 * and remaining quantities, an optional nested Order, and repeated lists of subscription ids,
 * TransactionStatus and ContractMetadata entries. Required members are written even at their
 * default values, and nullable ones only when set. The three lists are created once, never
 * replaced, and grown by the serializer as it appends each decoded element. The nested Status enum
 * supplies the numeric wire values for status, and unknown tags are kept in extensionObject across
 * a decode and re-encode.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI_0
{
    [Serializable, ProtoContract(Name = @"OrderStatus")]
    public class OrderStatus : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Each decoded tag 1 value is appended to this list. Without IsPacked the ids are written
        /// one tag per value, so three ids take three tag-value pairs.
        /// </summary>
        private readonly List<uint> _subscription_id = new List<uint>();

        /// <summary>
        /// A null omits tag 2, so a receiver can tell a message without the flag from one that says
        /// false.
        /// </summary>
        private bool? _is_snapshot;

        /// <summary>
        /// This field defaults to 0, which matches no Status member because the enum starts at 1,
        /// so set it before the message is encoded.
        /// </summary>
        private Status _status;

        private string _order_id;

        private string _chain_order_id;

        private string _exec_order_id;

        private long _status_utc_time;

		private long _submission_utc_time;

		/// <summary>
		/// fill_qty, fill_cnt and remaining_qty are unsigned and written as plain varints, so none
		/// of them can carry a negative value.
		/// </summary>
		private uint _fill_qty;

        private uint _fill_cnt;

        /// <summary>
        /// avg_fill_price is signed and ZigZag-encoded: -2 is written as 3 and 2 as 4, each in a
        /// single byte.
        /// </summary>
        private int _avg_fill_price;

        private long? _active_at_utc_time;

        private uint _remaining_qty;

		/// <summary>
		/// This nested message is optional. A null leaves tag 14 out, and a set Order is written
		/// length-delimited under tag 14.
		/// </summary>
		private Order _order;

		private readonly List<TransactionStatus> _transaction_status = new List<TransactionStatus>();

		private string _entered_by_user;

		/// <summary>
		/// first_statement_date is required and always written, while last_statement_date is
		/// nullable and omitted when null.
		/// </summary>
		private long _first_statement_date;

		private long? _last_statement_date;

		private readonly List<ContractMetadata> _contract_metadata = new List<ContractMetadata>();

        private int _account_id;

        private IExtension extensionObject;

        public OrderStatus()
        {
        }

        [ProtoMember(1, Name = @"subscription_id", DataFormat = DataFormat.TwosComplement)]
        public List<uint> subscription_id
        {
            get
            {
                return _subscription_id;
            }
        }

        [ProtoMember(2, IsRequired = false, Name = @"is_snapshot", DataFormat = DataFormat.Default)]
        public bool? is_snapshot
        {
            get
            {
                return _is_snapshot;
            }
            set
            {
                _is_snapshot = value;
            }
        }

        /// <summary>
        /// Status is written as a plain varint of the enum number; for example, WORKING is sent as
        /// 3.
        /// </summary>
        [ProtoMember(3, IsRequired = true, Name = @"status", DataFormat = DataFormat.TwosComplement)]
        public Status status
        {
            get
            {
                return _status;
            }
            set
            {
                _status = value;
            }
        }

        [ProtoMember(4, IsRequired = true, Name = @"order_id", DataFormat = DataFormat.Default)]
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

        [ProtoMember(5, IsRequired = true, Name = @"chain_order_id", DataFormat = DataFormat.Default)]
        public string chain_order_id
        {
            get
            {
                return _chain_order_id;
            }
            set
            {
                _chain_order_id = value;
            }
        }

        /// <summary>
        /// A null exec_order_id is not written, unlike the required order_id and chain_order_id.
        /// </summary>
        [ProtoMember(6, IsRequired = false, Name = @"exec_order_id", DataFormat = DataFormat.Default)]
        public string exec_order_id
        {
            get
            {
                return _exec_order_id;
            }
            set
            {
                _exec_order_id = value;
            }
        }

        [ProtoMember(7, IsRequired = true, Name = @"status_utc_time", DataFormat = DataFormat.ZigZag)]
        public long status_utc_time
        {
            get
            {
                return _status_utc_time;
            }
            set
            {
                _status_utc_time = value;
            }
        }

        [ProtoMember(8, IsRequired = true, Name = @"submission_utc_time", DataFormat = DataFormat.ZigZag)]
        public long submission_utc_time
        {
            get
            {
                return _submission_utc_time;
            }
            set
            {
                _submission_utc_time = value;
            }
        }

        [ProtoMember(9, IsRequired = true, Name = @"fill_qty", DataFormat = DataFormat.TwosComplement)]
        public uint fill_qty
        {
            get
            {
                return _fill_qty;
            }
            set
            {
                _fill_qty = value;
            }
        }

        [ProtoMember(10, IsRequired = true, Name = @"fill_cnt", DataFormat = DataFormat.TwosComplement)]
        public uint fill_cnt
        {
            get
            {
                return _fill_cnt;
            }
            set
            {
                _fill_cnt = value;
            }
        }

        [ProtoMember(11, IsRequired = true, Name = @"avg_fill_price", DataFormat = DataFormat.ZigZag)]
        public int avg_fill_price
        {
            get
            {
                return _avg_fill_price;
            }
            set
            {
                _avg_fill_price = value;
            }
        }

        /// <summary>
        /// A null omits tag 12; a set value is ZigZag-encoded like the other time members.
        /// </summary>
        [ProtoMember(12, IsRequired = false, Name = @"active_at_utc_time", DataFormat = DataFormat.ZigZag)]
        public long? active_at_utc_time
        {
            get
            {
                return _active_at_utc_time;
            }
            set
            {
                _active_at_utc_time = value;
            }
        }

        [ProtoMember(13, IsRequired = true, Name = @"remaining_qty", DataFormat = DataFormat.TwosComplement)]
        public uint remaining_qty
        {
            get
            {
                return _remaining_qty;
            }
            set
            {
                _remaining_qty = value;
            }
        }

        [ProtoMember(14, IsRequired = false, Name = @"order", DataFormat = DataFormat.Default)]
        public Order order
        {
            get
            {
                return _order;
            }
            set
            {
                _order = value;
            }
        }

        /// <summary>
        /// Each tag 15 entry decodes to a new TransactionStatus that is appended here in wire
        /// order, so entries are only added, never replaced.
        /// </summary>
        [ProtoMember(15, Name = @"transaction_status", DataFormat = DataFormat.Default)]
        public List<TransactionStatus> transaction_status
        {
            get
            {
                return _transaction_status;
            }
        }

        [ProtoMember(16, IsRequired = true, Name = @"entered_by_user", DataFormat = DataFormat.Default)]
        public string entered_by_user
        {
            get
            {
                return _entered_by_user;
            }
            set
            {
                _entered_by_user = value;
            }
        }

        [ProtoMember(17, IsRequired = true, Name = @"first_statement_date", DataFormat = DataFormat.ZigZag)]
        public long first_statement_date
        {
            get
            {
                return _first_statement_date;
            }
            set
            {
                _first_statement_date = value;
            }
        }

        [ProtoMember(18, IsRequired = false, Name = @"last_statement_date", DataFormat = DataFormat.ZigZag)]
        public long? last_statement_date
        {
            get
            {
                return _last_statement_date;
            }
            set
            {
                _last_statement_date = value;
            }
        }

        /// <summary>
        /// Tag 19 entries are appended in the order they are received, in the same way as
        /// transaction_status.
        /// </summary>
        [ProtoMember(19, Name = @"contract_metadata", DataFormat = DataFormat.Default)]
        public List<ContractMetadata> contract_metadata
        {
            get
            {
                return _contract_metadata;
            }
        }

        /// <summary>
        /// account_id uses tag 20 here but tag 2 in the request messages. Tag numbers belong to
        /// each message type, so the same name can carry different numbers and must be matched per
        /// class.
        /// </summary>
        [ProtoMember(20, IsRequired = true, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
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

        /// <summary>
        /// Returns the unknown-tag store, created lazily and only when createIfMissing is true.
        /// </summary>
        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }

		/// <summary>
		/// Each member's ProtoEnum Value equals its C# value, so the wire number is the number
		/// shown. The values run from 1 to 11 with no gaps and no zero.
		/// </summary>
		[ProtoContract(Name = @"Status")]
		public enum Status
		{
			[ProtoEnum(Name = @"IN_TRANSIT", Value = 1)]
			IN_TRANSIT = 1,

			[ProtoEnum(Name = @"REJECTED", Value = 2)]
			REJECTED = 2,

			[ProtoEnum(Name = @"WORKING", Value = 3)]
			WORKING = 3,

			[ProtoEnum(Name = @"EXPIRED", Value = 4)]
			EXPIRED = 4,

			[ProtoEnum(Name = @"IN_CANCEL", Value = 5)]
			IN_CANCEL = 5,

			[ProtoEnum(Name = @"IN_MODIFY", Value = 6)]
			IN_MODIFY = 6,

			[ProtoEnum(Name = @"CANCELLED", Value = 7)]
			CANCELLED = 7,

			[ProtoEnum(Name = @"FILLED", Value = 8)]
			FILLED = 8,

			[ProtoEnum(Name = @"SUSPENDED", Value = 9)]
			SUSPENDED = 9,

			[ProtoEnum(Name = @"DISCONNECTED", Value = 10)]
			DISCONNECTED = 10,

			[ProtoEnum(Name = @"ACTIVEAT", Value = 11)]
			ACTIVEAT = 11
        }
    }
}
