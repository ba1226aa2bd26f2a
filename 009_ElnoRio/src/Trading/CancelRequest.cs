/*
 * Order event for a cancel request, built from a transport order and tagged CancelRequest.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;


namespace ElnoRio.Trading
{
public class CancelRequest : OrderEvent {
	internal CancelRequest(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl) {
		EventType = OrderEventType.CancelRequest;
	}
}

}
