/*
 * Groups matched trades with their realized profit or loss as a protobuf-net message.
 * PositionStatus holds a list of these under tag 7, and each group holds its MatchedTrade entries
 * under tag 3. The id and realized_profit_loss are required, so they are written even when 0.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI_0
{
    [global::ProtoBuf.ProtoContract(Name = @"PurchaseAndSalesGroup")]
    [global::System.Serializable]
    public class PurchaseAndSalesGroup : global::ProtoBuf.IExtensible
    {
        int _id;
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int id
        {
            get { return _id; }
            set { _id = value; }
        }
        double _realized_profit_loss;
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"realized_profit_loss", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public double realized_profit_loss
        {
            get { return _realized_profit_loss; }
            set { _realized_profit_loss = value; }
        }
        /// <summary>
        /// Getter-only and created up front, so the list is never null; incoming matched_trade
        /// elements are appended in wire order.
        /// </summary>
        private readonly List<global::WebAPI_0.MatchedTrade> _matched_trade = new List<global::WebAPI_0.MatchedTrade>();
        [global::ProtoBuf.ProtoMember(3, Name=@"matched_trade", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public List<global::WebAPI_0.MatchedTrade> matched_trade
        {
            get { return _matched_trade; }
        }
        private global::ProtoBuf.IExtension extensionObject;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
}
