/*
 * Decodes a balance report or replay body into public fields, read one after another from the
 * serializer, in declaration order, directly after the trading header.
 */
using System;



namespace ElnoRio.Transport.Trading {

    internal class Balance : Message {
		public UInt16 CurrencyId;
		public UInt16 Flags;
		public Money LiquidationValue;
		public Money CashOnHand;
		public Money UsedMargin;
		public Money OpenPL;
		public Money ClosedPL;
		public Money Cost;
		public Money OpenValue;
		public Money ServerLiquidationValue;
		public Money LiquidationValueOpenPL;
		public Money Fee;
		public Money Commission;
		public Money NetPL;
		public Money AccountLossLimit;
		public Int32 NetPosition;
		public Int32 PositionCount;
		public UInt16 AccountCurrencyId;
		public Double Rate;

		/// <summary>
		/// Each call picks the Deserialize overload by the field's declared type. The order and the
		/// types here must therefore match the sender's layout exactly, because reordering a line
		/// or changing a field's type shifts every field read after it.
		/// </summary>
		public Balance(TypeId typeId, ISerializer serializer) : base(typeId) {
			serializer.Deserialize(out this.CurrencyId);
			serializer.Deserialize(out this.Flags);
			serializer.Deserialize(out this.LiquidationValue);
			serializer.Deserialize(out this.CashOnHand);
			serializer.Deserialize(out this.UsedMargin);
			serializer.Deserialize(out this.OpenPL);
			serializer.Deserialize(out this.ClosedPL);
			serializer.Deserialize(out this.Cost);
			serializer.Deserialize(out this.OpenValue);
			serializer.Deserialize(out this.ServerLiquidationValue);
			serializer.Deserialize(out this.LiquidationValueOpenPL);
			serializer.Deserialize(out this.Fee);
			serializer.Deserialize(out this.Commission);
			serializer.Deserialize(out this.NetPL);
			serializer.Deserialize(out this.AccountLossLimit);
			serializer.Deserialize(out this.NetPosition);
			serializer.Deserialize(out this.PositionCount);
			serializer.Deserialize(out this.AccountCurrencyId);
			serializer.Deserialize(out this.Rate);
		}
	}
}
