/*
 * Order event for a replace request, whose limit and trigger prices need the order's instrument
 * precision.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;


namespace ElnoRio.Trading
{
public class ReplaceRequest : OrderEvent {
	internal ReplaceRequest(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl) {
		EventType = OrderEventType.ReplaceRequest;
		// The session looks up the instrument by id and passes it to _initialize, which sets both
		// prices.
		this.Account.Session.getInstrument(_initialize, impl.InstrumentId);
	}

	private void _initialize(Session ignored, IInstrument instrument) {
		LimitPrice      = new Price(instrument.Precision, _impl.LimitPrice);
		TriggerPrice    = new Price(instrument.Precision, _impl.TriggerPrice);
	}
}

}
