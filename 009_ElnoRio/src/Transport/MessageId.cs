/*
 * Wraps a 32-bit unsigned id that is compared and hashed by its value, where zero means unset and
 * prints as empty text. An id is read from a serializer's buffer four bytes past its offset,
 * written back through the serializer, and advanced with ++.
 */
using System;

namespace ElnoRio.Transport
{
	public struct MessageId
	{
		uint _value;

		public override string ToString()
		{
			if ( !IsZero )
				return "message(" + _value + ")";
			else
				return "";
		}

		public override bool Equals( object obj )
		{
			if ( !( obj is MessageId ) )
				return false;
			else
				return this == (MessageId)obj;
		}
		public override int GetHashCode()
		{
			// The cast keeps all 32 bits, so ids above int.MaxValue hash as negative numbers.
			return (int)_value;
		}
		public static bool operator ==( MessageId id1, MessageId id2 )
		{
			return id1._value == id2._value;
		}
		public static bool operator !=( MessageId id1, MessageId id2 )
		{
			return !( id1 == id2 );
		}

		/// <summary>
		/// The operand is a struct copy, so a new id is returned; in an unchecked context
		/// uint.MaxValue wraps to zero, which reads as unset.
		/// </summary>
		public static MessageId operator ++( MessageId messageId )
		{
			messageId._value++;
			return messageId;
		}

		internal bool IsZero
		{
			get
			{
				return _value == 0;
			}
		}
	
		internal MessageId( ISerializer serializer )
		{
			// The id is the four bytes 4 past the frame start, read in machine byte order.
			_value = BitConverter.ToUInt32( serializer.Buffer, serializer.Offset + 4 );
		}

		internal byte[] GetBytes()
		{
			return BitConverter.GetBytes( _value );
		}

		internal void Serialize( ISerializer serializer )
		{
			serializer.Serialize( _value );
		}
	}
}
