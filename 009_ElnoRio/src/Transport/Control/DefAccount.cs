/*
 * Decodes an account definition control message: ids, clearing, broker, origin and currency
 * numbers, codes, table ids, a loss limit, give-up details, exchange accounts and a properties
 * string.
 */
using System;


namespace ElnoRio.Transport.Control
{
    class DefAccount : Message
    {
        public AccountId Id;
        public UInt16 ClearingId;
        public UInt16 BrokerId;
        public UInt16 OriginId;
        public UInt16 CurrencyId;
        public string Code;
        public string Key;
        public UInt32 MarginTableId;
        public UInt32 LimitTableId;
        public UInt32 FeeTableId;
        public UInt32 CommissionTableId;
        public UInt32 LossLimitTableId;
        public Int64 LossLimit;
        public string GiveUpFirm;
        public string GiveUpIndicator;
        public string GiveUpAccount;
        public string ExchangeAccounts;
        public string Properties;

        /// <summary>
        /// Reads every field in declaration order from one serializer; the order must match the
        /// message layout, since moving one read shifts every field after it.
        /// </summary>
        public DefAccount(ISerializer serializer)
            : base(TypeId.def_account)
        {
            // Id comes first, followed by four 16-bit numbers, two strings, and then five 32-bit
            // table ids.
            serializer.Deserialize(out Id);
            serializer.Deserialize(out ClearingId);
            serializer.Deserialize(out BrokerId);
            serializer.Deserialize(out OriginId);
            serializer.Deserialize(out CurrencyId);
            serializer.Deserialize(out Code);
            serializer.Deserialize(out Key);
            serializer.Deserialize(out MarginTableId);
            serializer.Deserialize(out LimitTableId);
            serializer.Deserialize(out FeeTableId);
            serializer.Deserialize(out CommissionTableId);
            serializer.Deserialize(out LossLimitTableId);
            // The 64-bit loss limit sits between the table ids and the trailing strings.
            serializer.Deserialize(out LossLimit);
            serializer.Deserialize(out GiveUpFirm);
            serializer.Deserialize(out GiveUpIndicator);
            serializer.Deserialize(out GiveUpAccount);
            serializer.Deserialize(out ExchangeAccounts);
            serializer.Deserialize(out this.Properties);
        }
    }
}
