/*
 * Wraps a 64-bit order number exchanged with a serializer, with zero meaning no order; instances
 * compare by value.
 */
using System.Globalization;
using ElnoRio.Transport;

namespace ElnoRio
{
  public struct OrderId
  {
    private ulong _value;

    public override string ToString()
    {
      // Unlike AccountId, an invalid ID formats as an empty string.
      if (!IsValid)
      {
        return string.Empty;
      }

      return _value.ToString(Format.CultureInfo);
    }

    public override bool Equals(object obj)
    {
      if (!(obj is OrderId))
      {
        return false;
      }

      return this == (OrderId) obj;
    }

    public override int GetHashCode()
    {
      // The cast keeps only the low 32 bits, so IDs that differ only above them share a hash;
      // equality still tells them apart.
      return (int) _value;
    }

    public static bool operator ==(OrderId id1, OrderId id2)
    {
      return id1._value == id2._value;
    }

    public static bool operator !=(OrderId id1, OrderId id2)
    {
      return !(id1 == id2);
    }

    public bool IsValid
    {
      get
      {
        return _value != 0;
      }
    }

    internal OrderId(ISerializer serializer)
    {
      serializer.Deserialize(out _value);
    }

    /// <summary>
    /// Eight bytes in the machine's byte order.
    /// </summary>
    internal byte[] getBytes()
    {
      return System.BitConverter.GetBytes(_value);
    }

    internal void serialize(ISerializer serializer)
    {
      serializer.Serialize(_value);
    }
  }
}
