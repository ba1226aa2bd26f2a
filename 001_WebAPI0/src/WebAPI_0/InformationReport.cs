using System;
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI_0
{
	/// <summary>
	/// An information report carried in ServerMsg's list of tag 1. It declares no fields of its own:
	/// whatever the server puts in it is kept in the extension object and written back unchanged.
	/// </summary>
	[global::System.Serializable, ProtoContract(Name=@"InformationReport")]
  public class InformationReport : global::ProtoBuf.IExtensible
  {
    public InformationReport() {}

    private global::ProtoBuf.IExtension extensionObject;

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
  }

}
