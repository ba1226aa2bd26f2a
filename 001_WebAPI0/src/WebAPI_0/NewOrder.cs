/*
 * Protocol-buffer message, serialized with protobuf-net, that wraps one Order under field 1 and
 * adds an optional suspend flag under field 2. The field numbers, not the C# names, identify each
 * value on the wire.
 */
using System;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"NewOrder")]
  public class NewOrder : global::ProtoBuf.IExtensible
  {
    public NewOrder() {}
    
    private Order _order;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"order", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public Order order
    {
      get { return _order; }
      set { _order = value; }
    }
  
    /// <summary>
    /// Null leaves field 2 out of the message entirely, so a receiver can tell an unset flag from
    /// an explicit false.
    /// </summary>
    private bool? _suspend;
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"suspend", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? suspend
    {
      get { return _suspend; }
      set { _suspend = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
  }

}
