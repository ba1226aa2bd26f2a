using ElnoRio.Transport;
using ElnoRio.Transport.Trading;

using Cast = ElnoRio.Transport.Trading.Order.Cast;
using Overlay = ElnoRio.Transport.MessageOverlay<ElnoRio.Transport.Trading.Order>;

namespace ElnoRio.Trading
{
/// <summary>
/// Order event reported when an order is replaced; it only tags the shared order data with its
/// event type.
/// </summary>
public class OrderReplaced : OrderEvent {
	internal OrderReplaced(Context context, Order impl) : base(context, impl) {
		EventType = OrderEventType.OrderReplaced;
	}
}

}
