/*
 * Order event for a replaced order, built from a transport order and tagged OrderReplaced.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;


namespace ElnoRio.Trading
{
public class OrderReplaced : OrderEvent {
	internal OrderReplaced(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl) {
		EventType = OrderEventType.OrderReplaced;
	}
}

}
