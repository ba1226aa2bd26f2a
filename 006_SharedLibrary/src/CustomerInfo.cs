/*
 * Holds one customer's account, subscription, billing and API-usage data as public fields, filled
 * either with fixed defaults or from a database row whose column names come from
 * DatabaseDefinitions. The row constructor first sets every field to the same defaults as the
 * blank constructor. It then overwrites each field from its column: text is copied as a string,
 * while dates, flags and enum values are converted inside separate try blocks, so a value that
 * fails to convert leaves only that field at its default. CanUpdateOnline derives a yes/no answer
 * from the charge method.
 */
using System;
using System.Data;
using System.Security.Cryptography;

namespace SharedLibrary
{
	public class CustomerInfo
	{
		/// <summary>
		/// All fields are public and writable; the constructors only set starting values, so any
		/// later code may change them.
		/// </summary>
		public string userName;
		public string password;
		public string firstName;
		public string lastName;
		public string address;
		public string city;
		public string state;
		public string zip;
		public string country;
		public string phone;
		public string email;
        public string userIP;
		/// <summary>
		/// Neither constructor leaves a DateTime field at DateTime's own zero value; both first set
		/// each one to the same far-future date.
		/// </summary>
		public DateTime createdDate;
		public DateTime inactiveDate;
		public bool isActive;
		public bool isFirstTime;
		public bool isValidEmail;
		public bool isBetaTester;
		public Roles role;
        public CustomerGroups customerGroup;
		public Backends backend;
		public SubscriptionTypes subscriptionType;
		public DateTime subscriptionExpDate;
		public SubscriptionCategory subscriptionCategory;
		public ChargeGateway chargeGateway;
		public ChargeTypes chargeType;
		public ChargeMethods chargeMethod;
		public string chargeID;
		public bool isChargeFailure;
		public DateTime chargeGraceExpDate;
		public string PIN;
        public string traderID;
        public string account;
        public FCMs FCM;
		public string salesCode;
		public BillingCodes billingCode;
		public string notes;
		public DateTime lastLoginTimeStamp;
		public DateTime priceAPITimeStamp;
		public DateTime thirdPartyPriceAPITimeStamp;
		public DateTime tradingAPITimeStamp;
		public string priceAPI;
		public string thirdPartyPriceAPI;
		public string tradingAPI;

		/// <summary>
		/// Gives every string field an empty value rather than null, so string methods can be
		/// called on any field of a fresh object without a null check.
		/// </summary>
		public CustomerInfo()
		{
			userName						= "";
			password						= "";
			firstName						= "";
			lastName						= "";
			address							= "";
			city							= "";
			state							= "";
			zip								= "";
			country							= "";
			phone							= "";
			email							= "";
			// Every date field starts at this one far-future date, which is also the value kept in
			// the row constructor whenever a date column can't be cast.
			createdDate						= new System.DateTime(2099,1,1);
			inactiveDate					= new System.DateTime(2099,1,1);
			isActive						= false;
			isFirstTime						= false;
			isValidEmail					= false;
			isBetaTester					= false;
            role                            = Roles.Customer;
            customerGroup                   = CustomerGroups.Zenrevel;
			backend							= Backends.Sim;
			subscriptionType				= SubscriptionTypes.Trial;
			subscriptionExpDate				= new System.DateTime(2099,1,1);
			subscriptionCategory			= SubscriptionCategory.Undefined;
			chargeGateway					= ChargeGateway.Undefined;
			chargeType						= ChargeTypes.Monthly;
			chargeMethod					= ChargeMethods.CreditCard;
			chargeID						= "";
			isChargeFailure					= false;
			chargeGraceExpDate				= new System.DateTime(2099,1,1);
			PIN								= "";
            traderID                        = "";
            FCM                             = FCMs.Undefined;
            account                         = "";
			salesCode						= "";
			billingCode						= BillingCodes.Undefined;
			notes							= "";
			lastLoginTimeStamp				= new System.DateTime(2099,1,1);
			priceAPITimeStamp				= new System.DateTime(2099,1,1);
			thirdPartyPriceAPITimeStamp		= new System.DateTime(2099,1,1);
			tradingAPITimeStamp				= new System.DateTime(2099,1,1);
			priceAPI						= "";
			thirdPartyPriceAPI				= "";
			tradingAPI						= "";
            userIP                          = "";
		}

		/// <summary>
		/// Repeats the blank constructor's defaults before reading the row because each conversion
		/// below sits in its own try with an empty catch, so the default is what remains when a
		/// column is null or of the wrong kind. Keep the two default lists matching if either
		/// changes.
		/// </summary>
		public CustomerInfo(DataRow row)
		{
			userName						= "";
			password						= "";
			firstName						= "";
			lastName						= "";
			address							= "";
			city							= "";
			state							= "";
			zip								= "";
			country							= "";
			phone							= "";
			email							= "";
			createdDate						= new System.DateTime(2099,1,1);
			inactiveDate					= new System.DateTime(2099,1,1);
			isActive						= false;
			isFirstTime						= false;
			isValidEmail					= false;
			isBetaTester					= false;
            role                            = Roles.Customer;
            customerGroup                   = CustomerGroups.Zenrevel;
			backend							= Backends.Sim;
			subscriptionType				= SubscriptionTypes.Trial;
			subscriptionExpDate				= new System.DateTime(2099,1,1);
			subscriptionCategory			= SubscriptionCategory.Undefined;
			chargeGateway					= ChargeGateway.Undefined;
			chargeType						= ChargeTypes.Monthly;
			chargeMethod					= ChargeMethods.CreditCard;
			chargeID						= "";
			isChargeFailure					= false;
			chargeGraceExpDate				= new System.DateTime(2099,1,1);
			PIN								= "";
            traderID                        = "";
            account                         = "";
            FCM                             = FCMs.Undefined;
			salesCode						= "";
			billingCode						= BillingCodes.Undefined;
			notes							= "";
			lastLoginTimeStamp				= new System.DateTime(2099,1,1);
			priceAPITimeStamp				= new System.DateTime(2099,1,1);
			thirdPartyPriceAPITimeStamp		= new System.DateTime(2099,1,1);
			tradingAPITimeStamp				= new System.DateTime(2099,1,1);
			priceAPI						= "";
			thirdPartyPriceAPI				= "";
			tradingAPI						= "";
            userIP                          = "";

            // Text columns are read without a try: a null database value becomes an empty string
            // through ToString, but a column missing from the row's table throws out of the
            // constructor.
            userName						= row[DatabaseDefinitions.CN_UserName].ToString();
			password						= row[DatabaseDefinitions.CN_Password].ToString();
			firstName						= row[DatabaseDefinitions.CN_FirstName].ToString();
			lastName						= row[DatabaseDefinitions.CN_LastName].ToString();
			address							= row[DatabaseDefinitions.CN_Address].ToString();
			city							= row[DatabaseDefinitions.CN_City].ToString();
			state							= row[DatabaseDefinitions.CN_State].ToString();
			zip								= row[DatabaseDefinitions.CN_Zip].ToString();
			country							= row[DatabaseDefinitions.CN_Country].ToString();
			phone							= row[DatabaseDefinitions.CN_Phone].ToString();
			email							= row[DatabaseDefinitions.CN_Email].ToString();
			
			// The direct cast works only when the column already holds a DateTime; a null value,
			// or a date stored as text, throws InvalidCastException and the field keeps its
			// default.
			try
			{
				createdDate					= (DateTime)row[DatabaseDefinitions.CN_CreatedDate];
			}
			catch
			{
			}
			try
			{
				inactiveDate				= (DateTime)row[DatabaseDefinitions.CN_InactiveDate];
			}
			catch
			{
			}
			// Boolean.Parse accepts only the words true or false, ignoring case and surrounding
			// spaces. A bool value round-trips through ToString, but a null gives an empty string,
			// and text such as 1 is rejected; both throw and leave the flag false.
			try
			{
				isActive					= Boolean.Parse(row[DatabaseDefinitions.CN_IsActive].ToString());
			}
			catch
			{
			}
			try
			{
				isFirstTime					= Boolean.Parse(row[DatabaseDefinitions.CN_IsFirstTime].ToString());
			}
			catch
			{
			}
			try
			{
				isValidEmail				= Boolean.Parse(row[DatabaseDefinitions.CN_IsValidEmail].ToString());
			}
			catch
			{
			}
			try
			{
				isBetaTester				= Boolean.Parse(row[DatabaseDefinitions.CN_IsBetaTester].ToString());
			}
			catch
			{
			}
			// Enum.Parse, as called here, matches a member name case-sensitively or accepts a
			// number. For example, the text Customer gives Roles.Customer, while an empty or
			// unknown name throws and keeps the default; a numeric string parses even if no member
			// has that value.
			try
			{
                role                        = (Roles)Enum.Parse(typeof(Roles), row[DatabaseDefinitions.CN_Role].ToString());
			}
			catch
			{
			}
			try
			{
                customerGroup               = (CustomerGroups)Enum.Parse(typeof(CustomerGroups), row[DatabaseDefinitions.CN_CustomerGroup].ToString());
			}
			catch
			{
			}
			try
			{
				backend						= (Backends)Enum.Parse(typeof(Backends), row[DatabaseDefinitions.CN_Backend].ToString());
			}
			catch
			{
			}
			try
			{
				subscriptionType			= (SubscriptionTypes)Enum.Parse(typeof(SubscriptionTypes), row[DatabaseDefinitions.CN_SubscriptionType].ToString());
			}
			catch
			{
			}
			try
			{
				subscriptionExpDate			= (DateTime)row[DatabaseDefinitions.CN_SubscriptionExpDate];
			}
			catch
			{
			}
			try
			{
				subscriptionCategory		= (SubscriptionCategory)Enum.Parse(typeof(SubscriptionCategory), row[DatabaseDefinitions.CN_SubscriptionCategory].ToString());
			}
			catch
			{
			}
			try
			{
				chargeGateway				= (ChargeGateway)Enum.Parse(typeof(ChargeGateway), row[DatabaseDefinitions.CN_ChargeGateway].ToString());
			}
			catch
			{
			}
			try
			{
				chargeType					= (ChargeTypes)Enum.Parse(typeof(ChargeTypes), row[DatabaseDefinitions.CN_ChargeType].ToString());
			}
			catch
			{
			}
			try
			{
				chargeMethod				= (ChargeMethods)Enum.Parse(typeof(ChargeMethods), row[DatabaseDefinitions.CN_ChargeMethod].ToString());
			}
			catch
			{
			}
			// chargeID here, and PIN, traderID, account, salesCode and notes below, are copied as
			// text outside any try, like the fields at the top.
			chargeID						= row[DatabaseDefinitions.CN_ChargeID].ToString();
			try
			{
				isChargeFailure				= Boolean.Parse(row[DatabaseDefinitions.CN_IsChargeFailure].ToString());
			}
			catch
			{
			}
			try
			{
				chargeGraceExpDate			= (DateTime)row[DatabaseDefinitions.CN_ChargeGraceExpDate];
			}
			catch
			{
			}
			PIN								= row[DatabaseDefinitions.CN_PIN].ToString();
			traderID						= row[DatabaseDefinitions.CN_TraderID].ToString();
			account							= row[DatabaseDefinitions.CN_Account].ToString();
			salesCode						= row[DatabaseDefinitions.CN_SalesCode].ToString();
			try
			{
				billingCode					= (BillingCodes)Enum.Parse(typeof(BillingCodes), row[DatabaseDefinitions.CN_BillingCode].ToString());
			}
			catch
			{
			}
			try
			{
				FCM							= (FCMs)Enum.Parse(typeof(FCMs), row[DatabaseDefinitions.CN_FCM].ToString());
			}
			catch
			{
			}
			notes							= row[DatabaseDefinitions.CN_Notes].ToString();
			// Unlike the other dates, the four timestamps are first checked for an empty text
			// form, which skips a null column without an exception; a non-empty value that isn't a
			// DateTime still reaches the catch and keeps the default. The check itself is outside
			// the try, so a missing column throws.
			if(row[DatabaseDefinitions.CN_LastLoginTimeStamp].ToString() != "")
			{
				try
				{
					lastLoginTimeStamp			= (DateTime)row[DatabaseDefinitions.CN_LastLoginTimeStamp];
				}
				catch
				{
				}
			}
			if (row[DatabaseDefinitions.CN_PriceAPITimeStamp].ToString() != "")
			{
				try
				{
					priceAPITimeStamp			= (DateTime)row[DatabaseDefinitions.CN_PriceAPITimeStamp];
				}
				catch
				{
				}
			}
			if (row[DatabaseDefinitions.CN_ThirdPartyPriceAPITimeStamp].ToString() != "")
			{
				try
				{
					thirdPartyPriceAPITimeStamp	= (DateTime)row[DatabaseDefinitions.CN_ThirdPartyPriceAPITimeStamp];
				}
				catch
				{
				}
			}
			if (row[DatabaseDefinitions.CN_TradingAPITimeStamp].ToString() != "")
			{
				try
				{
					tradingAPITimeStamp			= (DateTime)row[DatabaseDefinitions.CN_TradingAPITimeStamp];
				}
				catch
				{
				}
			}
            // The last four text reads also sit outside any try; a missing column here throws
            // after every earlier field is set, and no object reaches the caller.
            userIP = row[DatabaseDefinitions.CN_UserIP].ToString();
			priceAPI						= row[DatabaseDefinitions.CN_PriceAPI].ToString();
			thirdPartyPriceAPI				= row[DatabaseDefinitions.CN_ThirdPartyPriceAPI].ToString();
			tradingAPI						= row[DatabaseDefinitions.CN_TradingAPI].ToString();
		}

		/// <summary>
		/// True when the charge method is Undefined, CreditCard or CheckOrOther and false for any
		/// other ChargeMethods value; a fresh object, whose method defaults to CreditCard, reports
		/// true.
		/// </summary>
		public bool CanUpdateOnline
		{
			get
			{
				if(chargeMethod == ChargeMethods.Undefined || chargeMethod == ChargeMethods.CreditCard || chargeMethod == ChargeMethods.CheckOrOther)
					return true;
				else
					return false;
			}
		}
	}
}
