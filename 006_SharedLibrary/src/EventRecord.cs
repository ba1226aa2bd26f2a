/*
 * Describes one event entry with an account name, date range, balance, commission, position limits
 * and fee, built either from a database row or from text fields. A failed conversion inside a try
 * block sets a private flag and leaves that field at its type's default instead of throwing.
 * IsBadRecord reports that flag, and also flags any record whose start is not before its end, so
 * callers check it before trusting the values.
 */
using System;
using System.Data;

namespace SharedLibrary
{
	public class EventRecord
	{
		private string eventName = "";
		private string accountName ="";
		private DateTime startDate = new DateTime();
		private DateTime endDate = new DateTime();
		private bool isBadRecord;
		private CustomerGroups customerGroup;
		private EventTypes eventType;
		private double startingBalance;
		private double commissionRate;
		private int maxLotSize;
		private int maxPositionSize;
		private int maxOvernightPositionSize;
		private double maxDrawDown;
		private double maxDailyLossLimit;
		private double accountBalanceLimit;
		private double eventFee;

		public bool IsBadRecord
		{
			// For example, when both dates fail to read they stay at DateTime's minimum, so start
			// equals end and the record is bad even without the flag.
			get {return isBadRecord || startDate >= endDate;}
		}

		public CustomerGroups CustomerGroup
		{
			get {return customerGroup;}
		}

		public EventTypes EventType
		{
			get {return eventType;}
		}

		public string EventName
		{
			get {return eventName;}
		}

		public string AccountName
		{
			get {return accountName;}
		}

		public DateTime StartDate
		{
			get {return startDate;}
		}

		public DateTime EndDate
		{
			get {return endDate;}
		}

		public double StartingBalance
		{
			get {return startingBalance;}
		}

		public double CommissionRate
		{
			get {return commissionRate;}
		}

		public int MaxLotSize
		{
			get {return maxLotSize;}
		}

		public int MaxPositionSize
		{
			get {return maxPositionSize;}
		}

		public int MaxOvernightPositionSize
		{
			get {return maxOvernightPositionSize;}
		}

		public double MaxDrawDown
		{
			get {return maxDrawDown;}
		}

		public double MaxDailyLossLimit
		{
			get {return maxDailyLossLimit;}
		}

		public double AccountBalanceLimit
		{
			get {return accountBalanceLimit;}
		}

		public double EventFee
		{
			get {return eventFee;}
		}

		/// <summary>
		/// Name and account columns are read outside any try, so a missing column throws, while a
		/// null gives an empty string. Only the account is upper-cased and trimmed, matching the
		/// text constructor's form.
		/// </summary>
		public EventRecord(DataRow row)
		{
			try
			{
				customerGroup				= (CustomerGroups)Enum.Parse(typeof(CustomerGroups), row[DatabaseDefinitions.CN_CustomerGroup].ToString());
			}
			catch
			{
				isBadRecord					= true;
			}
            eventName                       = row[DatabaseDefinitions.EV_EventName].ToString();
			accountName						= row[DatabaseDefinitions.EV_AccountName].ToString();
            accountName                     = accountName.ToUpper().Trim();
			try
			{
				eventType					= (EventTypes)Enum.Parse(typeof(EventTypes), row[DatabaseDefinitions.EV_EventType].ToString());
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				startDate					= (DateTime)row[DatabaseDefinitions.EV_StartDate];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				endDate						= (DateTime)row[DatabaseDefinitions.EV_EndDate];
			}
			catch
			{
				isBadRecord					= true;
			}
			
			try
			{
				// These are unboxing casts: the column must hold exactly a double, so a decimal or
				// float value throws and marks the record bad even when the number itself is fine.
				startingBalance				= (double)row[DatabaseDefinitions.EV_StartingBalance];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				commissionRate				= (double)row[DatabaseDefinitions.EV_CommissionRate];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				// Likewise the size columns must hold an int; a long or short value fails the
				// cast.
				maxLotSize					= (int)row[DatabaseDefinitions.EV_MaxLotSize];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				maxPositionSize				= (int)row[DatabaseDefinitions.EV_MaxPositionSize];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				maxOvernightPositionSize	= (int)row[DatabaseDefinitions.EV_MaxOvernightPositionSize];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				maxDrawDown					= (double)row[DatabaseDefinitions.EV_MaxDrawDown];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				maxDailyLossLimit			= (double)row[DatabaseDefinitions.EV_MaxDailyLossLimit];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				accountBalanceLimit			= (double)row[DatabaseDefinitions.EV_AccountBalanceLimit];
			}
			catch
			{
				isBadRecord					= true;
			}
			try
			{
				eventFee					= (double)row[DatabaseDefinitions.EV_EventFee];
			}
			catch
			{
				isBadRecord					= true;
			}
		}

		/// <summary>
		/// A null name or account string throws out of this constructor, since those calls sit
		/// outside any try.
		/// </summary>
		public EventRecord(CustomerGroups _customerGroup, EventTypes _eventType, string _eventName, string _accountName, string _startDate, string _endDate, string _startingBalance, 
							string _commissionRate, string _maxLotSize, string _maxPositionSize, string _maxOvernightPositionSize, string _maxDrawDown, string _maxDailyLossLimit, string _accountBalanceLimit, string _eventFee)
		{
			customerGroup = _customerGroup;
			eventType = _eventType;
			eventName = _eventName.Replace("'","");
			eventName = eventName.Replace("/","");
			eventName = eventName.Replace("\\","");
			// Names of 128 or more characters are cut to 128 and the record is flagged.
			if(eventName.Length >= 128)
			{
				eventName = eventName.Substring(0,128);
				isBadRecord = true;
			}
			// Example: " ab/c&d " loses the ampersand, turns the slash into a hyphen, then is
			// upper-cased and trimmed to AB-CD.
			accountName = _accountName.Replace("'","");
			accountName = accountName.Replace("&", "");
			accountName = accountName.Replace("/","-");
			accountName = accountName.Replace("\\","-");
			accountName = accountName.ToUpper().Trim();
			// The length test runs after trimming, so surrounding spaces don't count; 32 or more
			// characters are cut to 32 and flagged.
			if(accountName.Length >= 32)
			{
				accountName = accountName.Substring(0,32);
				isBadRecord = true;
			}
			try
			{
				startDate = DateTime.Parse(_startDate);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				string eDate = _endDate;
				// An empty end date becomes the start's short date plus 15 days at 17:15:00,
				// parsed back in the same current culture; a start at noon on day D ends at 17:15
				// on day D+15.
				if(eDate == "")
					eDate = startDate.AddDays(15).ToShortDateString() + " 17:15:00";
				endDate = DateTime.Parse(eDate);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				// double.Parse and int.Parse use the current culture; an empty or null string
				// throws, is caught, and flags the record, and text such as 2.5 fails int.Parse
				// for the size fields.
				startingBalance = double.Parse(_startingBalance);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				commissionRate = double.Parse(_commissionRate);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				maxLotSize = int.Parse(_maxLotSize);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				maxPositionSize = int.Parse(_maxPositionSize);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				maxOvernightPositionSize = int.Parse(_maxOvernightPositionSize);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				maxDrawDown = double.Parse(_maxDrawDown);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				maxDailyLossLimit = double.Parse(_maxDailyLossLimit);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				accountBalanceLimit = double.Parse(_accountBalanceLimit);
			}
			catch
			{
				isBadRecord = true;
			}
			try
			{
				eventFee = double.Parse(_eventFee);
			}
			catch
			{
				isBadRecord = true;
			}
		}
	}
}
