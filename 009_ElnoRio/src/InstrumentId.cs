/*
 * Wraps a 32-bit unsigned instrument number as a value type, read from and written to an
 * ISerializer. Equality, hashing and text form depend on that number alone, and zero marks an
 * invalid id.
 */
using System;
using System.Text;
using System.Globalization;

namespace ElnoRio {
	public struct InstrumentId {
		uint _value;

		public override string ToString() {
			var ci = Format.CultureInfo;
			// An invalid (zero) id prints as "Instrument()" rather than showing the 0.
			var val = IsValid ? _value.ToString(ci) : String.Empty;
			return $"Instrument({val})";
		}
		public override bool Equals(object obj) {
			if (!(obj is InstrumentId))
				return false;
			return this == (InstrumentId) obj;
		}

		public override int GetHashCode() {
			return unchecked((int) _value);
		}
		public static bool operator == (InstrumentId id1, InstrumentId id2) {
			return id1._value == id2._value;
		}
		public static bool operator != (InstrumentId id1, InstrumentId id2) {
			return !(id1 == id2);
		}

		public bool IsValid {
			get { return _value != 0u; }
		}

		internal InstrumentId(ISerializer serializer) {
			serializer.Deserialize(out _value);
		}

		internal byte[] getBytes() {
			return BitConverter.GetBytes(_value);
		}

		internal bool ZFES {
			get { return _value == 103144u; }
		}

		internal void serialize(ISerializer serializer) {
			serializer.Serialize(_value);
		}
	}
}
