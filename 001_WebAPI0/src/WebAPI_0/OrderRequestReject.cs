/*
 * Protocol-buffer message reporting a rejected request, with a required request_id and reject_code
 * (both plain-varint unsigned integers) and an optional text message. Its request_id has the same
 * type and tag as OrderRequest's, which lets a receiver pair the two.
 */
using System;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"OrderRequestReject")]
  public class OrderRequestReject : global::ProtoBuf.IExtensible
  {
    public OrderRequestReject() {}
    
    private uint _request_id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_id
    {
      get { return _request_id; }
      set { _request_id = value; }
    }
  
    private uint _reject_code;
    /// <summary>
    /// Numeric code only; this class gives no meaning to particular values.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"reject_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint reject_code
    {
      get { return _reject_code; }
      set { _reject_code = value; }
    }
  
    private string _text_message;
    /// <summary>
    /// Null omits tag 3, so the message may carry a code with no text.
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
  }

}
