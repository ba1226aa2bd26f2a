/*
 * Wraps a one-byte exchange code as a value-like object, with equality, hashing and ToString based
 * on the code. Name is resolved by using the code as an index into a fixed list.
 */
using System;
using ElnoRio.Trading;

namespace ElnoRio
{
	public class Exchange
	{
		/// <summary>
		/// Indexed directly by code, so the order of entries is the mapping. The 19 entries cover
		/// codes 0 to 18, and a larger code makes Name throw IndexOutOfRangeException.
		/// </summary>
		static private String[] _names = new String[] {
			"Test exchange (auto)",
			"Chicago Mercantile Exchange", 
			"Chicago Board of Trade",
			"New York Mercantile Exchange",
			"New York Board of Trade",
			"Eurex Exchange",
			"London International Financial Futures and Options Exchange",
			"Marché à Terme International de France",
			"Hotspot FX",
			"Kansas City Board of Trade",
			"Minneapolis Grain Exchange",
		    "Forex Capital Markets (Retail)",
			"IntercontinentalExchange",
			"NYSE Liffe U.S.",
			"American Stock Exchange",
			"New York Stock Exchange",
			"NASDAQ Stock Market",
			"Test exchange (ElnoRio)",
			"Commodity Exchange"
		};	
		
		private Byte _code;

		public ExchangeCode Code { get { return (ExchangeCode) _code; }}

		public String Name { get { return _names[(int)_code]; }}

        /// <summary>
        /// Leaves the code at 0, whose Name is the first entry.
        /// </summary>
        public Exchange()
        { }

		public override Boolean Equals(object obj)
		{
			if (!(obj is Exchange))
				return false;

			return (this == (Exchange) obj);
		}
		
		public override int GetHashCode()
		{
			return _code;
		}

		public override string ToString()
		{			 
			return Code.ToString();
		}

		public static Boolean operator ==(Exchange exchange1, Exchange exchange2)
		{
			// The same reference, including both null, is equal. Exactly one null is unequal;
			// otherwise the codes are compared.
			if ((Object)exchange1 == (Object)exchange2)
				return true;
			if ((Object)exchange1 == null && (Object)exchange2 != null)
				return false;
			if ((Object)exchange1 != null && (Object)exchange2 == null)
				return false;

			return (exchange1._code == exchange2._code);
		}

		public static Boolean operator !=(Exchange exchange1, Exchange exchange2)
		{
			return (!(exchange1 == exchange2));
		}
		
		internal Exchange(Byte code)
		{
			_code = code;
		}
	}
}
