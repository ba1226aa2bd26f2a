using ElnoRio.Transport;
using ElnoRio.Transport.Trading;

using Cast = ElnoRio.Transport.Trading.Order.Cast;
using Overlay = ElnoRio.Transport.MessageOverlay<ElnoRio.Transport.Trading.Order>;

namespace ElnoRio.Trading
{
/// <summary>
/// Order event for a cancel request; it only tags the shared order data with its event type.
/// </summary>
public class CancelRequest : OrderEvent {
	internal CancelRequest(Context context, Order impl) : base(context, impl) {
		EventType = OrderEventType.CancelRequest;
	}
}

}
