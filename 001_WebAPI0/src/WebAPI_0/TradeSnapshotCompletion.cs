/*
 * Protocol-buffer message holding a required subscription_id and a repeated list of scopes drawn
 * from TradeSubscription.SubscriptionScope. Its scope values are therefore the same numbers a
 * TradeSubscription request uses.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"TradeSnapshotCompletion")]
  public class TradeSnapshotCompletion : global::ProtoBuf.IExtensible
  {
    public TradeSnapshotCompletion() {}
    
    private uint _subscription_id;
    /// <summary>
    /// Required uint under tag 1, written even when 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"subscription_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint subscription_id
    {
      get { return _subscription_id; }
      set { _subscription_id = value; }
    }
    /// <summary>
    /// Get-only list created with the instance, so it is never null. Each scope goes out as its own
    /// unpacked tag-2 varint, and an empty list writes no tag at all.
    /// </summary>
    private readonly global::System.Collections.Generic.List<TradeSubscription.SubscriptionScope> _subscription_scope = new global::System.Collections.Generic.List<TradeSubscription.SubscriptionScope>();
    [global::ProtoBuf.ProtoMember(2, Name=@"subscription_scope", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public global::System.Collections.Generic.List<TradeSubscription.SubscriptionScope> subscription_scope
    {
      get { return _subscription_scope; }
    }
    private global::ProtoBuf.IExtension extensionObject;

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
  }

}
