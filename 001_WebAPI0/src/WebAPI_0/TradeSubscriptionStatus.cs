/*
 * Protocol-buffer message reporting a subscription's state. It holds a required id, a required
 * status code from the nested StatusCode enum, and an optional text message that is left out when
 * null.
 */
using System;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"TradeSubscriptionStatus")]
  public class TradeSubscriptionStatus : global::ProtoBuf.IExtensible
  {
    public TradeSubscriptionStatus() {}
    
    private uint _id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint id
    {
      get { return _id; }
      set { _id = value; }
    }
  
    private TradeSubscriptionStatus.StatusCode _status_code;
    /// <summary>
    /// Required, so even SUCCESS, which is 0 and thus the default of a new instance, is written
    /// explicitly rather than omitted.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"status_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public TradeSubscriptionStatus.StatusCode status_code
    {
      get { return _status_code; }
      set { _status_code = value; }
    }
  
    private string _text_message;
    /// <summary>
    /// Null omits tag 3, so a status can arrive without text.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    /// <summary>
    /// Unlike the other enums in these messages, this one has a zero member, and its values are not
    /// contiguous: 0, 1 and then 101. The Value numbers are what go on the wire, so they must stay
    /// as they are for peers to agree.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"StatusCode")]
    public enum StatusCode
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"DISCONNECTED", Value=1)]
      DISCONNECTED = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FAILURE", Value=101)]
      FAILURE = 101
    }
  
  }

}
