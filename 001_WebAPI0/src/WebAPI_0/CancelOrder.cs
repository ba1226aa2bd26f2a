/*
 * Describes a cancel request as a protobuf-net message with the same five required members and tag
 * numbers as ActivateOrder. Protobuf writes no type name, so an encoded CancelOrder and an
 * ActivateOrder holding equal values produce identical bytes. Which of the two is meant has to
 * come from wherever the bytes are carried. Tags that are not recognized during decoding are kept
 * in extensionObject.
 */
using System;
using ProtoBuf;

namespace WebAPI_0
{
    [Serializable, ProtoContract(Name = @"CancelOrder")]
    public class CancelOrder : global::ProtoBuf.IExtensible
    {
        private string _order_id;

        private int _account_id;

        private string _orig_cl_order_id;

        private string _cl_order_id;

        private long _when_utc_time;

        private IExtension extensionObject;

        public CancelOrder()
        {
        }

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

        /// <summary>
        /// IsRequired makes the serializer write this value even when it is 0, so the field appears
        /// on the wire for every instance. ZigZag keeps timestamps of either sign compact; for
        /// example, 1000 is encoded as 2000 in two bytes.
        /// </summary>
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

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
    }
}
