/*
 * Declares four interop contracts with the same shape. Each has a session opened by Initialize and
 * closed by Shutdown, Subscribe and Unsubscribe keyed by exchange, product and symbol, calls that
 * wait for and enumerate positions and orders, and new, amend and cancel order calls. The
 * contracts differ in the connection details Initialize takes, and ICQGWebInterOp's Subscribe also
 * takes a book depth. Every member reports its outcome only as a bool.
 */
namespace LorraRel
{
	public interface IT4InterOp
	{
		/// <summary>
		/// Unlike the other three contracts, this one takes a firm and a live flag instead of
		/// server addresses.
		/// </summary>
		bool Initialize(string firm, bool isLive, string userName, string password, string apiDirectory);
		bool Shutdown();

		// instrument (not-async conventions)
		bool Subscribe(string exchange, string product, string symbol);
		bool Unsubscribe(string exchange, string product, string symbol);

		// quote/execution data
		bool WaitForPositionsAndOrdersToLoad();
		bool EnumerateAllPositionsAndOrders();

		/// <summary>
		/// Prices are whole tick counts, not decimals. The caller supplies tmpOrderID, the
		/// direction comes from DLLTradeTypes and the kind from DLLOrderTypes.
		/// </summary>
		bool NewOrder(string account, string exchange, string product, string symbol, string tmpOrderID, DLLTradeTypes tradeType, DLLOrderTypes orderType, bool isGTC, int priceTicks, int price2Ticks, int lots);
		/// <summary>
		/// Amend and cancel identify the order by an orderID string alone, without instrument
		/// fields.
		/// </summary>
		bool AmendOrder(string orderID, int priceTicks, int price2Ticks, int lots);
		bool CancelOrder(string orderID);
	}

	public interface IOECInterOp
	{
		/// <summary>
		/// Takes primary, price and trade servers plus a uuid, which IElnoRioInterOp's Initialize
		/// lacks.
		/// </summary>
		bool Initialize(string userName, string password, string primaryServer, string priceServer, string tradeServer, string apiDirectory, string uuid);
		bool Shutdown();

		// instrument (not-async conventions)
		bool Subscribe(string exchange, string product, string symbol);
		bool Unsubscribe(string exchange, string product, string symbol);

		// quote/execution data
		bool WaitForPositionsAndOrdersToLoad();
		bool EnumerateAllPositionsAndOrders();

		bool NewOrder(string account, string exchange, string product, string symbol, string tmpOrderID, DLLTradeTypes tradeType, DLLOrderTypes orderType, bool isGTC, int priceTicks, int price2Ticks, int lots);
		bool AmendOrder(string orderID, int priceTicks, int price2Ticks, int lots);
		bool CancelOrder(string orderID);
	}

	public interface IElnoRioInterOp
	{
		/// <summary>
		/// Same parameters as IOECInterOp.Initialize, minus the uuid.
		/// </summary>
		bool Initialize(string userName, string password, string primaryServer, string priceServer, string tradeServer, string apiDirectory);
		bool Shutdown();

		// instrument (not-async conventions)
		bool Subscribe(string exchange, string product, string symbol);
		bool Unsubscribe(string exchange, string product, string symbol);

		// quote/execution data
		bool WaitForPositionsAndOrdersToLoad();
		bool EnumerateAllPositionsAndOrders();

		bool NewOrder(string account, string exchange, string product, string symbol, string tmpOrderID, DLLTradeTypes tradeType, DLLOrderTypes orderType, bool isGTC, int priceTicks, int price2Ticks, int lots);
		bool AmendOrder(string orderID, int priceTicks, int price2Ticks, int lots);
		bool CancelOrder(string orderID);
	}

	public interface ICQGWebInterOp
	{
		/// <summary>
		/// Adds a revision string to the three-server sign-in.
		/// </summary>
		bool Initialize(string userName, string password, string primaryServer, string priceServer, string tradeServer, string apiDirectory, string revision);
		bool Shutdown();

		/// <summary>
		/// This is the only contract whose subscription takes a bookDepth.
		/// </summary>
		bool Subscribe(string exchange, string product, string symbol, int bookDepth);
		bool Unsubscribe(string exchange, string product, string symbol);

		bool WaitForPositionsAndOrdersToLoad();
		bool EnumerateAllPositionsAndOrders();

		bool NewOrder(string account, string exchange, string product, string symbol, string tmpOrderID, DLLTradeTypes tradeType, DLLOrderTypes orderType, bool isGTC, int priceTicks, int price2Ticks, int lots);
		bool AmendOrder(string orderID, int priceTicks, int price2Ticks, int lots);
		bool CancelOrder(string orderID);
	}
}
