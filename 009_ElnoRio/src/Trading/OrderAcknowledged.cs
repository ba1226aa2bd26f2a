/*
 * Order event for an acknowledged order, built from a transport order and tagged
 * OrderAcknowledged.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;


namespace ElnoRio.Trading
{
public class OrderAcknowledged : OrderEvent {
	internal OrderAcknowledged(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl) {
		EventType = OrderEventType.OrderAcknowledged;
	}
}

}
