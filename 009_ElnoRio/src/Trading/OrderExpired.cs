/*
 * Order event for an expired order, built from a transport order and tagged OrderExpired.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;


namespace ElnoRio.Trading
{
public class OrderExpired : OrderEvent {
	internal OrderExpired(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl) {
		EventType = OrderEventType.OrderExpired;
	}
}

}
