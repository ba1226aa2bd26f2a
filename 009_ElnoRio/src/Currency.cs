/*
 * Wraps a numeric currency code as a value-like object. Equality, hashing and ToString all come
 * from the stored code, and Name maps the code to a display name through a fixed lookup table. The
 * code is set only by the internal constructor and cannot change afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElnoRio.Trading;


namespace ElnoRio
{
	public class Currency
	{
		/// <summary>
		/// Lookup table for Name, searched in order. Its XXX entry is the fallback for any code
		/// that has no entry here.
		/// </summary>
		static private KeyValuePair<CurrencyCode, String>[] _names = new [] {
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.AUD, "Australian dollar"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.CAD, "Canadian dollar"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.CNY, "Chinese yuan"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.CZK, "Czech koruna"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.ILS, "Israeli new shekel"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.JPY, "Japanese yen"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.KRW, "South Korean won"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.MXN, "Mexican peso"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.NZD, "New Zealand dollar"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.NOK, "Norwegian krone"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.RUB, "Russian ruble"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.ZAR, "South African rand"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.SEK, "Swedish krona"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.CHF, "Swiss franc"),	
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.GBP, "Pound sterling"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.USD, "United States dollar"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.EUR, "Euro"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.BRL, "Brazilian real"),
			new KeyValuePair<CurrencyCode, String>(CurrencyCode.XXX, "No currency")
		};
			
		private UInt16 _code;

		public CurrencyCode Code { get { return (CurrencyCode)_code; }}

        public Currency()
        {
        }
		public String Name 
		{ 
			get 
			{
				var code = Code;
				// When the code is absent, FirstOrDefault returns a default pair whose Value is
				// null. The next check catches that, so an unlisted code yields "No currency".
				var name = _names.FirstOrDefault(p => p.Key == code);
				if (String.IsNullOrEmpty(name.Value))
					name = _names.First(p => p.Key == CurrencyCode.XXX);

				return name.Value;
			}
		}
		
		public override Boolean Equals(object obj)
		{
			if (!(obj is Currency))
				return false;
			
			// Delegates to the == operator, so two distinct instances with the same code compare
			// equal.
			return (this == (Currency)obj);
		}
		
		public override int GetHashCode()
		{
			// The hash is the code itself, which keeps hashing consistent with equality by code.
			return _code;
		}
	
		public override string ToString()
		{			 
			return Code.ToString();
		}
		
		public static Boolean operator ==(Currency currency1, Currency currency2)
		{
			// This covers the same reference and the case where both are null. The next two checks
			// handle exactly one null, so the final comparison never dereferences null.
			if ((Object)currency1 == (Object)currency2)
				return true;
			if ((Object)currency1 != null && (Object)currency2 == null)
				return false;
			if ((Object)currency1 == null && (Object)currency2 != null)
				return false;
			
			return (currency1._code == currency2._code);
		}

		public static Boolean operator !=(Currency currency1, Currency currency2)
		{
			return (! (currency1 == currency2));
		}

		internal Currency(UInt16 code)
		{
			_code = code;
		}
	}
}
