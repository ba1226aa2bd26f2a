using System;
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI_0
{
	/// <summary>
	/// Contract details sent along with an OrderStatus (tag 19) or a PositionStatus (tag 8). It declares
	/// no fields of its own: whatever the server puts in it is kept in the extension object and written
	/// back unchanged.
	/// </summary>
	[global::System.Serializable, ProtoContract(Name=@"ContractMetadata")]
  public class ContractMetadata : global::ProtoBuf.IExtensible
  {
    public ContractMetadata() {}

    private global::ProtoBuf.IExtension extensionObject;

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
  }

}
