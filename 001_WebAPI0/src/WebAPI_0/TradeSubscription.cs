/*
 * Protocol-buffer request that turns a trade subscription on or off. It carries a required id and
 * subscribe flag, a repeated scope list, an optional publication type with three optional
 * selectors (account, sales series, brokerage), and optional snapshot controls. Only set nullable
 * fields and non-empty lists are written. The nested SubscriptionScope enum is also the element
 * type of TradeSnapshotCompletion's scope list.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"TradeSubscription")]
  public class TradeSubscription : global::ProtoBuf.IExtensible
  {
    public TradeSubscription() {}
    
    private uint _id;
    /// <summary>
    /// Required uint, written even when 0; TradeSubscriptionStatus carries an id of the same type
    /// under the same tag 1.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint id
    {
      get { return _id; }
      set { _id = value; }
    }
    /// <summary>
    /// Get-only and never null: callers add scopes to it. Each scope is written as a separate tag-2
    /// varint, and duplicates are kept as given.
    /// </summary>
    private readonly global::System.Collections.Generic.List<TradeSubscription.SubscriptionScope> _subscription_scope = new global::System.Collections.Generic.List<TradeSubscription.SubscriptionScope>();
    [global::ProtoBuf.ProtoMember(2, Name=@"subscription_scope", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public global::System.Collections.Generic.List<TradeSubscription.SubscriptionScope> subscription_scope
    {
      get { return _subscription_scope; }
    }
  
    private TradeSubscription.PublicationType? _publication_type;
    /// <summary>
    /// Null omits tag 3. This class does not tie the chosen PublicationType to which of account_id,
    /// sales_series_number or brokerage_id is filled.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"publication_type", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public TradeSubscription.PublicationType? publication_type
    {
      get { return _publication_type; }
      set { _publication_type = value; }
    }
  
    private uint? _account_id;
    /// <summary>
    /// Declared uint? with a plain varint here, while Order.account_id is a ZigZag int, so the same
    /// number is encoded differently in the two messages.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint? account_id
    {
      get { return _account_id; }
      set { _account_id = value; }
    }
  
    private string _sales_series_number;
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"sales_series_number", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string sales_series_number
    {
      get { return _sales_series_number; }
      set { _sales_series_number = value; }
    }
  
    private uint? _brokerage_id;
    [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"brokerage_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint? brokerage_id
    {
      get { return _brokerage_id; }
      set { _brokerage_id = value; }
    }
  
    private bool _subscribe;
    /// <summary>
    /// Required bool, written even when false, so an unsubscribe request carries an explicit false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = true, Name=@"subscribe", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool subscribe
    {
      get { return _subscribe; }
      set { _subscribe = value; }
    }
  
    private long? _last_order_update_utc_time;
    /// <summary>
    /// Signed long with ZigZag, so it stays compact whatever its sign; null omits tag 8.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name=@"last_order_update_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long? last_order_update_utc_time
    {
      get { return _last_order_update_utc_time; }
      set { _last_order_update_utc_time = value; }
    }
  
    private bool? _skip_orders_snapshot;
    /// <summary>
    /// Tri-state: null leaves the field out, which is distinct from an explicit false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name=@"skip_orders_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? skip_orders_snapshot
    {
      get { return _skip_orders_snapshot; }
      set { _skip_orders_snapshot = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    /// <summary>
    /// Values start at 1, and the nullable publication_type is the only field that uses this enum.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"PublicationType")]
    public enum PublicationType
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"ACCOUNT", Value=1)]
      ACCOUNT = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"SALES_SERIES", Value=2)]
      SALES_SERIES = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"BROKERAGE", Value=3)]
      BROKERAGE = 3,
            
      [global::ProtoBuf.ProtoEnum(Name=@"ALL_AUTHORIZED", Value=4)]
      ALL_AUTHORIZED = 4
    }
  
    /// <summary>
    /// Shared with TradeSnapshotCompletion, so renumbering a member changes what both messages mean
    /// on the wire.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"SubscriptionScope")]
    public enum SubscriptionScope
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"ORDERS", Value=1)]
      ORDERS = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"POSITIONS", Value=2)]
      POSITIONS = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"COLLATERAL", Value=3)]
      COLLATERAL = 3
    }
  
  }

}
