/*
 * Wraps a 32-bit account number that is read from or written to a serializer. Zero, which is also
 * the default struct value, marks it as invalid. Instances compare, hash and format by that number
 * alone.
 */
using System.Globalization;
using ElnoRio.Transport;

namespace ElnoRio
{
  public struct AccountId
  {
    private uint _value;

    public override string ToString()
    {
      CultureInfo culture = Format.CultureInfo;
      string value = IsValid ?
        _value.ToString(culture) :
        string.Empty;

      // An invalid ID still yields the wrapper text with empty parentheses, not an empty string.
      return string.Format(culture, "Account({0})", value);
    }
     
    public override bool Equals(object obj)
    {
      if (!(obj is AccountId))
      {
        return false;
      }

      return this == (AccountId) obj;
    }
     
    public override int GetHashCode()
    {
      return (int)_value;
    }

    public static bool operator == (AccountId id1, AccountId id2)
    {
      return id1._value == id2._value;
    }
    
    public static bool operator != (AccountId id1, AccountId id2)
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

    internal AccountId(ISerializer serializer)
    {
      serializer.Deserialize(out _value);
    }

    /// <summary>
    /// BitConverter follows the running machine's byte order, giving four bytes.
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
