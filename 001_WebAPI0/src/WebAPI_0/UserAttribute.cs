/*
 * Protocol-buffer name/value pair carried in Order.user_attribute. The name is required, while the
 * value and a delete flag are optional and omitted when null.
 */
using System;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"UserAttribute")]
  public class UserAttribute : global::ProtoBuf.IExtensible
  {
    public UserAttribute() {}
    
    private string _name;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"name", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string name
    {
      get { return _name; }
      set { _name = value; }
    }
  
    private string _value;
    /// <summary>
    /// Inside the setter, value is the implicit parameter, which hides the property of the same
    /// name, so _value receives the assigned string.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"value", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string value
    {
      get { return _value; }
      set { _value = value; }
    }
  
    /// <summary>
    /// Nullable flag: null leaves tag 3 out, which a receiver can tell apart from an explicit
    /// false.
    /// </summary>
    private bool? _delete;
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"delete", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? delete
    {
      get { return _delete; }
      set { _delete = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
  }

}
