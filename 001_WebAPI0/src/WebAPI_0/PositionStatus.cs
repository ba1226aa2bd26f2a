/*
 * Reports the position state of one contract in one account as a protobuf-net message. Besides the
 * subscription ids, snapshot flag, account, contract and short flag, it nests repeated
 * OpenPosition messages under tag 6 and PurchaseAndSalesGroup messages under tag 7, each carrying
 * its own trade data, plus optional ContractMetadata under tag 8. Both list properties are
 * getter-only and created up front, so deserialization fills the existing lists and they are never
 * null.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI_0
{
    [global::ProtoBuf.ProtoContract(Name = @"PositionStatus")]
    [global::System.Serializable]
    public class PositionStatus : global::ProtoBuf.IExtensible
    {
        private readonly List<uint> _subscription_id = new List<uint>();
        [global::ProtoBuf.ProtoMember(1, Name = @"subscription_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public List<uint> subscription_id
        {
            get { return _subscription_id; }
        }

        bool? _is_snapshot;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool? is_snapshot
        {
            get { return _is_snapshot; }
            set { _is_snapshot = value; }
        }
        int _account_id;

        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int account_id
        {
            get { return _account_id; }
            set { _account_id = value; }
        }

		/// <summary>
		/// Plain unsigned varint, unlike the ZigZag account_id above; a contract id above 127 needs
		/// two or more bytes.
		/// </summary>
		uint _contract_id;
		[global::ProtoBuf.ProtoMember(4, IsRequired=true, Name=@"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
		public uint contract_id
		{
		  get { return _contract_id; }
		  set { _contract_id = value; }
		}
		/// <summary>
		/// Required plain bool, so it is written even when false, unlike the nullable is_snapshot.
		/// </summary>
		bool _is_short_open_position;
		[global::ProtoBuf.ProtoMember(5, IsRequired=true, Name=@"is_short_open_position", DataFormat = global::ProtoBuf.DataFormat.Default)]
		public bool is_short_open_position
		{
		  get { return _is_short_open_position; }
		  set { _is_short_open_position = value; }
		}
		/// <summary>
		/// Each OpenPosition is written as a length-delimited nested message with tag 6; reading
		/// into an instance that already holds entries appends to them.
		/// </summary>
		private readonly List<global::WebAPI_0.OpenPosition> _open_position = new List<global::WebAPI_0.OpenPosition>();
		[global::ProtoBuf.ProtoMember(6, Name=@"open_position", DataFormat = global::ProtoBuf.DataFormat.Default)]
		public List<global::WebAPI_0.OpenPosition> open_position
		{
			get { return _open_position; }
		}
  
		private readonly List<global::WebAPI_0.PurchaseAndSalesGroup> _purchase_and_sales_group = new List<global::WebAPI_0.PurchaseAndSalesGroup>();
		[global::ProtoBuf.ProtoMember(7, Name=@"purchase_and_sales_group", DataFormat = global::ProtoBuf.DataFormat.Default)]
		public List<global::WebAPI_0.PurchaseAndSalesGroup> purchase_and_sales_group
		{
			get { return _purchase_and_sales_group; }
		}
  
		/// <summary>
		/// Optional nested message: not written when null, and left null when tag 8 is absent.
		/// </summary>
		global::WebAPI_0.ContractMetadata _contract_metadata;
		[global::ProtoBuf.ProtoMember(8, IsRequired = false, Name=@"contract_metadata", DataFormat = global::ProtoBuf.DataFormat.Default)]
		public global::WebAPI_0.ContractMetadata contract_metadata
		{
		  get { return _contract_metadata; }
		  set { _contract_metadata = value; }
		}
		private global::ProtoBuf.IExtension extensionObject;
		global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
}
