using ElnoRio.Transport;
using ElnoRio.Transport.Trading;

using Cast = ElnoRio.Transport.Trading.Order.Cast;
using Overlay = ElnoRio.Transport.MessageOverlay<ElnoRio.Transport.Trading.Order>;

namespace ElnoRio.Trading
{
/// <summary>
/// Order event reported when an order expires; it only tags the shared order data with its event
/// type.
/// </summary>
public class OrderExpired : OrderEvent {
	internal OrderExpired(Context context, Order impl) : base(context, impl) {
		EventType = OrderEventType.OrderExpired;
	}
}

}
