namespace LorraRel
{
	/// <summary>
	/// Values start at 100 rather than 0, so an unset field never reads as a known state; keep the
	/// numbers fixed since they may cross the interop boundary.
	/// </summary>
	public enum DLLOrderStates
	{
		Undefined = 100,
		/// <summary>
		/// placed but not yet on the exchange (but includes before order confirmation & initial exchange confirmation);
		/// </summary>
		Pending = 101,
		/// <summary>
		/// same as "on the exchange" (and exchange confirmation has been received)
		/// </summary>
		Working = 102,
		/// <summary>
		/// canceled by some user action
		/// </summary>
		Cancelled = 103,
		/// <summary>
		/// partially filled order then BALANCED cancelled
		/// </summary>
		BalanceCancelled = 104,
		/// <summary>
		/// the order completed
		/// </summary>
		Filled = 105,

		/// <summary>
		/// the order was not placed for some reason
		/// </summary>
		Rejected = 106
	}

	/// <summary>
	/// Codes sit in the 200 range, apart from order states, so a stray order-state value cannot be
	/// taken for an order type.
	/// </summary>
	public enum DLLOrderTypes
	{
		Undefined = 200,
		Market = 201,
		Limit = 202,
		Stop = 203,
		StopLimit = 204
	}

	/// <summary>
	/// These codes reuse the 100 range of order states, so a bare integer cannot tell a trade
	/// direction from an order state.
	/// </summary>
	public enum DLLTradeTypes
	{
		Undefined = 100,
		Long = 101,
		Short = 102
	}

	public enum StatusCallbackCodes
	{
		/// <summary>
		/// Later members count up from 1, so inserting a member shifts every value after it.
		/// </summary>
		Connected = 1,
		Disconnected,
		LoginSuccess,
		LoginFailure,
		DownloadingData
	}
}
