/*
 * Records one executed trade as a protobuf-net message that TransactionStatus carries under tag 9.
 * Its string id, contract id, statement and trade dates, UTC time, price, side and quantity are
 * all required; the counterparty string and aggressive flag are optional. Unlike OpenPosition and
 * MatchedTrade, the price is an int and the UTC time is not nullable. Tags 1 to 10 fix the wire
 * layout.
 */
using System;
using ProtoBuf;

namespace WebAPI_0
{
    [global::ProtoBuf.ProtoContract(Name = @"Trade")]
    [global::System.Serializable]
    public class Trade : global::ProtoBuf.IExtensible
    {
        string _trade_id;
		[global::ProtoBuf.ProtoMember(1, IsRequired=true, Name=@"trade_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
		public string trade_id
		{
		  get { return _trade_id; }
		  set { _trade_id = value; }
		}

		uint _contract_id;
		[global::ProtoBuf.ProtoMember(2, IsRequired=true, Name=@"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
		public uint contract_id
		{
		  get { return _contract_id; }
		  set { _contract_id = value; }
		}

		long _statement_date;
		[global::ProtoBuf.ProtoMember(3, IsRequired=true, Name=@"statement_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long statement_date
		{
		  get { return _statement_date; }
		  set { _statement_date = value; }
		}

		long _trade_utc_time;
		[global::ProtoBuf.ProtoMember(4, IsRequired=true, Name=@"trade_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long trade_utc_time
		{
		  get { return _trade_utc_time; }
		  set { _trade_utc_time = value; }
		}

		long _trade_date;
		[global::ProtoBuf.ProtoMember(5, IsRequired=true, Name=@"trade_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long trade_date
		{
		  get { return _trade_date; }
		  set { _trade_date = value; }
		}

		/// <summary>
		/// Signed int in ZigZag, so a negative price such as -5 goes out as 9 in one byte rather
		/// than as a ten-byte varint.
		/// </summary>
		int _price;
		[global::ProtoBuf.ProtoMember(6, IsRequired=true, Name=@"price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public int price
		{
		  get { return _price; }
		  set { _price = value; }
		}

		/// <summary>
		/// Order.Side is an enum written as its numeric value in a varint; because the field is
		/// required, it is written even when it holds the enum's default.
		/// </summary>
		Order.Side _side;
		[global::ProtoBuf.ProtoMember(7, IsRequired=true, Name=@"side", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
		public Order.Side side
		{
		  get { return _side; }
		  set { _side = value; }
		}

		uint _qty;
		[global::ProtoBuf.ProtoMember(8, IsRequired=true, Name=@"qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
		public uint qty
		{
		  get { return _qty; }
		  set { _qty = value; }
		}

		string _trade_counterparty;
		/// <summary>
		/// Optional reference field: null is not written, and a missing tag 9 leaves it null.
		/// </summary>
		[global::ProtoBuf.ProtoMember(9, IsRequired=false, Name=@"trade_counterparty", DataFormat = global::ProtoBuf.DataFormat.Default)]
		public string trade_counterparty
		{
		  get { return _trade_counterparty; }
		  set { _trade_counterparty = value; }
		}

		bool? _is_aggressive;

        /// <summary>
        /// Nullable, so a missing tag 10 can be told apart from false.
        /// </summary>
        [global::ProtoBuf.ProtoMember(10, IsRequired = false, Name = @"is_aggressive", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool? is_aggressive
        {
            get { return _is_aggressive; }
            set { _is_aggressive = value; }
        }

		private global::ProtoBuf.IExtension extensionObject;
		global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
	}
}
