/*
 * Groups orders as OCA legs of a multi-leg order, logging and throwing when a leg's instrument
 * differs from the one recorded. Sending sends every leg, and cancelling cancels the first leg.
 */
using System.Linq;
using ElnoRio.Trading;

namespace ElnoRio
{
	public class OCAOrder : MultiLegOrder
	{
		private IInstrument _instrument;

		internal OCAOrder(IAccount account, bool sent)
			: base(account, sent)
		{
		}

		public void Add(IOrder leg)
		{
			if ((_instrument != null) && (leg.Instrument != _instrument))
			{
				var errorMsg = this + ": cannot add leg (wrong instrument)";
				Logger.Error(errorMsg);
				throw new MultiLegOrderException(this, errorMsg);
			}

			Add(LegType.OCA, leg);
			_instrument = leg.Instrument;
		}

		protected override void DoSend()
		{
			foreach (var order in Legs)
				OrderUtil.send(order);
		}

		protected override void DoCancel()
		{
			// First() throws if there are no legs.
			OrderUtil.Cancel(Legs.First());
		}
	}
}
