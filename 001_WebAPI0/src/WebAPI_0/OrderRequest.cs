/*
 * Protocol-buffer envelope for an order request. It holds a required request_id, five optional
 * sub-message slots (new, modify, cancel, activate and user-attribute changes) and an optional
 * on-behalf-of user string. Each slot is written only when non-null. Nothing in this class limits
 * how many slots are set at once, so the sender decides which to fill.
 */
using System;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"OrderRequest")]
  public class OrderRequest : global::ProtoBuf.IExtensible
  {
    public OrderRequest() {}
    
    private uint _request_id;
    /// <summary>
    /// Required uint, written even when 0. OrderRequestReject carries a request_id of the same type
    /// under the same tag 1.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_id
    {
      get { return _request_id; }
      set { _request_id = value; }
    }
  
    private NewOrder _new_order;
    /// <summary>
    /// A null reference omits tag 2; when set, the NewOrder is written as a nested length-delimited
    /// message that itself carries a full Order.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"new_order", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public NewOrder new_order
    {
      get { return _new_order; }
      set { _new_order = value; }
    }
  
    private ModifyOrder _modify_order;
    /// <summary>
    /// The remaining four slots follow the same rule: a null reference omits the tag, and a set one
    /// is written as a nested message.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"modify_order", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public ModifyOrder modify_order
    {
      get { return _modify_order; }
      set { _modify_order = value; }
    }
  
    private CancelOrder _cancel_order;
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"cancel_order", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public CancelOrder cancel_order
    {
      get { return _cancel_order; }
      set { _cancel_order = value; }
    }
  
    private ActivateOrder _activate_order;
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"activate_order", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public ActivateOrder activate_order
    {
      get { return _activate_order; }
      set { _activate_order = value; }
    }
  
    private ModifyUserAttributes _modify_user_attributes;
    [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"modify_user_attributes", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public ModifyUserAttributes modify_user_attributes
    {
      get { return _modify_user_attributes; }
      set { _modify_user_attributes = value; }
    }
  
    private string _on_behalf_of_user;
    /// <summary>
    /// Optional string; null leaves tag 7 out of the encoded request.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name=@"on_behalf_of_user", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string on_behalf_of_user
    {
      get { return _on_behalf_of_user; }
      set { _on_behalf_of_user = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// Explicit IExtensible implementation that keeps unmapped wire fields in extensionObject,
    /// creating it only when asked to.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
  }

}
