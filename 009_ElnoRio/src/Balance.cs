using System.Collections.Generic;

namespace ElnoRio
{
  public class Balance : IBalance
  {
    /// <summary>
    /// The <see cref="ElnoRio.Currency"/>.
    /// </summary>
    public Currency Currency
    {
      get;
      private set;
    }

    /// <summary>
    /// The <see cref="ElnoRio.Trading.Context"/> instance.
    /// </summary>
    public ElnoRio.Trading.Context TradingContext
    {
      get;
      private set;
    }

    private List<IPosition> _positions = new List<IPosition>();

    /// <summary>
    /// Most recent event.
    /// </summary>
    public ElnoRio.Trading.BalanceEvent LastEvent
    {
      get;
      set;
    }

    /// <summary>
    /// May be null. Power e/l status (pre-release).
    /// </summary>
    public ElnoRio.Trading.BalanceMarkToMarket MarkToMarket
    {
      get;
      set;
    }

    /// <summary>
    /// The <see cref="IPosition"/> instances for this account.
    /// </summary>
    public IEnumerable<IPosition> Positions
    {
      get
      {
        IEnumerable<IPosition> positions;
        lock (_positions)
        {
          // Returns a copy taken under the lock, so enumeration is not affected by concurrent Add
          // calls.
          positions = _positions.ToArray();
        }
        return positions;
      }
    }

    /// <summary>
    /// Arbitrary application state.
    /// </summary>
    public object State
    {
      get;
      set;
    }

    /// <summary>
    /// Gets position for specified instrument.
    /// </summary>
    public IPosition GetPosition(IInstrument instrument)
    {
      IPosition position;
      lock (_positions)
      {
        // Matches by reference equality on the instrument, not by value.
        position = _positions.Find(p => (object)p.Instrument == instrument);
      }
      return position;
    }

    //----------------------------------------------------------------------
    // object
    //----------------------------------------------------------------------

    #region object members

    public override string ToString()
    {
      // Throws if no event has been received yet, because LastEvent is then null.
      return LastEvent.ToString();
    }
    #endregion

    //----------------------------------------------------------------------
    // internals
    //----------------------------------------------------------------------

    internal Balance(ElnoRio.Trading.Context tradingContext,
      Currency currency)
    {
      Currency = currency;
      TradingContext = tradingContext;
      // Registers itself with the context during construction, so the context can see the balance
      // before its fields beyond these two are set.
      tradingContext.add((IBalance)this);
    }

    /// <param name="position"></param>
    public void Add(IPosition position)
    {
      lock (_positions)
      {
        // Duplicates are not checked for, so adding the same position twice lists it twice.
        _positions.Add(position);
      }
    }
  }
}
