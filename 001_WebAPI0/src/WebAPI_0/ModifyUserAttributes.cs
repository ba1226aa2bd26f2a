/*
 * Carries a chain order id, an account id and a list of UserAttribute entries as a protobuf-net
 * message. The two ids are required, and the list is a repeated field under tag 3.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI_0
{
    [Serializable, ProtoContract(Name = @"ModifyUserAttributes")]
    public class ModifyUserAttributes : global::ProtoBuf.IExtensible
    {
        private string _chain_order_id;

        private int _account_id;

        private IExtension extensionObject;

        /// <summary>
        /// The list is readonly and has no setter, so it is never null and is filled through the
        /// getter. Protobuf-net decodes each tag 3 entry by appending it, so decoding into an
        /// instance that already holds entries keeps the old ones.
        /// </summary>
        private readonly List<UserAttribute> _user_attribute = new List<UserAttribute>();

        public ModifyUserAttributes()
        {
        }

        [ProtoMember(1, IsRequired = true, Name = @"chain_order_id", DataFormat = DataFormat.Default)]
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

        [ProtoMember(3, Name = @"user_attribute", DataFormat = DataFormat.Default)]
        public List<UserAttribute> user_attribute
        {
            get
            {
                return _user_attribute;
            }
        }
        
        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
    }
}
