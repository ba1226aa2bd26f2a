/*
 * Holds back and reorders account events during a replay. Plain orders pass straight through,
 * while leg orders, executions, positions (one per instrument) and balances (one per currency) are
 * collected. An order_eor event flushes the leg orders and starts synthesis, which resolves each
 * position's instrument through the session. Each callback dispatches that instrument's executions
 * and counts down _positionsRemaining. At zero the balances and an EndOfReplay go out and the
 * state becomes Done, after which every event goes directly to the context's dispatcher.
 */
using System.Collections.Generic;
using System.Linq;
using ElnoRio.Transport;

namespace ElnoRio.Trading {
  internal class ReplayDispatcher {
    /// <summary>
    /// Pairs an instrument with the latest position event seen for it; PositionEvent stays null
    /// when only orders or executions named the instrument.
    /// </summary>
    private class PositionHolder {
      public InstrumentId InstrumentId { get; private set; }
      public PositionEvent PositionEvent { get; set; }

      public PositionHolder(InstrumentId id) {
        InstrumentId = id;
      }
    }

    private class PositionHolderList : List<PositionHolder> {
      /// <summary>
      /// Returns the holder index for id, appending a holder if none exists, so each instrument
      /// appears once in first-seen order: with [A, B], Add(C) gives 2 and Add(A) gives 0.
      /// </summary>
      public int Add(InstrumentId id) {
        int index = FindIndex(h => h.InstrumentId == id);

        if (index < 0) {
          Add(new PositionHolder(id));
          index = Count - 1;
        }

        return index;
      }

      /// <summary>
      /// The latest position event for an instrument replaces any earlier one.
      /// </summary>
      public void Add(PositionEvent positionEvent) {
        int index = Add(positionEvent.InstrumentId);

        if (positionEvent != this[index].PositionEvent)
          this[index].PositionEvent = positionEvent;
      }
    }

    /// <summary>
    /// Moves Replaying, then Synthesizing, then Done, and never goes back.
    /// </summary>
    private enum State {
      Replaying,
      Synthesizing,
      Done
    }

    /// <summary>
    /// Distinct position currencies from the last balance release; used only for the warning.
    /// </summary>
    private int _currencies = 0;
    /// <summary>
    /// Instrument lookups still outstanding; balances and EndOfReplay wait until it reaches zero.
    /// </summary>
    private int _positionsRemaining = 0;
    /// <summary>
    /// Synthesis can be re-entered by balances arriving in the Synthesizing state; this flag keeps
    /// positions from being dispatched twice.
    /// </summary>
    private bool _positionsDispatched = false;

    private List<BalanceEvent> _balanceEvents = new List<BalanceEvent>();
    private List<PositionExecution> _executions = new List<PositionExecution>();
    private Context _context;
    private List<OrderEvent> _legEvents = new List<OrderEvent>();
    private PositionHolderList _positionHolders = new PositionHolderList();
    private State _state;

    public bool IsComplete { get { return _state == State.Done; } }

    public ReplayDispatcher(Context context) {
      _context = context;
      _state = State.Replaying;

      // Every known position loses its orders, so the replayed order events rebuild them from
      // scratch.
      foreach (var position in context.Positions) {
        PositionUtil.ClearOrders(position);
      }
    }

    public void Add(AccountEvent accountEvent) {
      if (IsComplete)
        _context.Dispatcher.dispatchEvent(accountEvent);
      else {
        // All leg events are first folded into their multi-leg orders and only then dispatched;
        // the order_eor event itself is only logged.
        if (accountEvent.TypeId == TypeId.order_eor) {
          foreach (OrderEvent legEvent in _legEvents) {
            new MultiLegOrder.UpdateIntl(_context, legEvent);
          }

          foreach (OrderEvent legEvent in _legEvents) {
            _context.Dispatcher.dispatchEvent(legEvent);
          }

          _log(accountEvent);
          _dispatchPositionsAndBalances();
        } else {
          _dispatch(accountEvent);
        }
      }
    }

    /// <summary>
    /// Keeps one balance per currency, and the latest event wins.
    /// </summary>
    private void _add(BalanceEvent balanceEvent) {
      Currency currency = balanceEvent.Currency;

      int index = _balanceEvents.FindIndex(b => b.Currency == currency);

      if (index < 0)
        _balanceEvents.Add(balanceEvent);
      else if (balanceEvent != _balanceEvents[index])
        _balanceEvents[index] = balanceEvent;
    }

    private void _dispatch(AccountEvent accountEvent) {
      _log(accountEvent);

      switch (accountEvent.TypeId) {
        case TypeId.balance_report:
        case TypeId.balance_replay:
          _add(accountEvent as BalanceEvent);

          // Once synthesis has started, a balance that arrives before the release is dispatched
          // with the others; after it, as a live event.
          if (_state == State.Synthesizing)
            _dispatchPositionsAndBalances();
          break;

        case TypeId.position_report:
        case TypeId.position_replay:
          PositionEvent positionEvent = accountEvent as PositionEvent;
          _positionHolders.Add(positionEvent);

          // A position arriving after the release is dispatched immediately instead of being held.
          if (_state == State.Synthesizing)
            _dispatch(positionEvent);
          break;

        case TypeId.order_report:
        case TypeId.order_replay:
          // Registers the instrument so it has a holder. Executions wait for their position's
          // callback, leg orders wait for order_eor, and other orders pass through now.
          IInstrumentReference instrumentReference = accountEvent as IInstrumentReference;
          _positionHolders.Add(instrumentReference.InstrumentId);

          OrderEvent orderEvent = accountEvent as OrderEvent;

          if (orderEvent == null)
            _executions.Add(accountEvent as PositionExecution);
          else if (orderEvent.MultiLegOrderId.IsValid)
            _legEvents.Add(orderEvent);
          else
            _context.Dispatcher.dispatchEvent(orderEvent);

          break;
      }
    }

    private void _dispatch(PositionEvent positionEvent) {
      // Each position gets its own lookup, whose callback is _onPositionEvent.
      InstrumentEventDispatcher dispatcher =
          new InstrumentEventDispatcher(_context, positionEvent);

      dispatcher.Dispatch(_onPositionEvent);
    }

    private void _dispatchBalances() {
      // The countdown check, the balance dispatch and the switch to Done all happen under one lock
      // on the balance list.
      lock (_balanceEvents) {
        // Returns while lookups are outstanding, or once Done, so balances and EndOfReplay go out
        // once.
        if (_positionsRemaining > 0 || _state == State.Done) {
          Logger.Debug(_positionsRemaining + " positions remaining");
          return;
        }

        // Balances go out only when the filter includes Balances; EndOfReplay is sent either way.
        if ((_context.Filter & EventFilters.Balances) != 0) {
          // A currency of the positions without a balance is logged; its balance, if it comes
          // later, is dispatched as a live event.
          if (_balanceEvents.Count < (_currencies = _positionCurrencies)) {
            // For example, positions in two currencies but only one balance produce this warning.
            Logger.Warning(_context.Account + ": " + _balanceEvents.Count + " balances for " + _currencies + " currencies");
          }

          foreach (var balanceEvent in _balanceEvents)
            _context.dispatch(balanceEvent);
        }

        _context.dispatch(new EndOfReplay(_context.Account));
        _log(_state = State.Done);
      }
    }

    /// <summary>
    /// The holder's position event supplies the position, or the context's position for the
    /// instrument if it has none. Old executions are saved before the updates and cleared after
    /// them, and an execution is dispatched only when UpdateExecutions returns that same object.
    /// </summary>
    private void _dispatchExecutions(IInstrument instrument) {
      InstrumentId id = instrument.Id;

      PositionHolder holder = _positionHolders.Find(h => h.InstrumentId == id);
      IPosition position = holder.PositionEvent.Position;

      if (position == null)
        position = _context.GetPosition(instrument);

      PositionUtil.SaveOldExecutions(position);

      foreach (PositionExecution execution in _executions.FindAll(e => e.Instrument == instrument)) {
        PositionExecution positionExecution = PositionUtil.UpdateExecutions(position, execution);

        if (object.ReferenceEquals(execution, positionExecution))
          _context.dispatch(execution);
      }

      PositionUtil.ClearOldExecutions(position);
    }

    private void _dispatchPositions() {
      if (_positionsDispatched)
        return;

      _positionsDispatched = true;
      // Counts only holders with a position event, since only those call back.
      _positionsRemaining = _positionHolders.Count(h => h.PositionEvent != null);

      PositionEvent positionEvent;

      foreach (PositionHolder holder in _positionHolders) {
        positionEvent = holder.PositionEvent;

        if (positionEvent != null)
          _dispatch(positionEvent);
      }
    }

    /// <summary>
    /// The state changes first so later balances and positions are released directly. With no
    /// position events the countdown is zero, and balances go out at once.
    /// </summary>
    private void _dispatchPositionsAndBalances() {
      _state = State.Synthesizing;

      _dispatchPositions();
      _dispatchBalances();
    }

    /// <summary>
    /// Logs the event type name, plus the order id for order events.
    /// </summary>
    private void _log(AccountEvent accountEvent) {
      string message = accountEvent.GetType().Name;

      if (accountEvent as OrderEvent != null)
        message += ", " + (accountEvent as OrderEvent).OrderId;

      _log(message);
    }

    private void _log(object message) {
      Logger.Debug(_context.Account + ": " + message);
    }

    /// <summary>
    /// Runs once per resolved position instrument; the last callback releases the balances.
    /// </summary>
    private void _onPositionEvent(IInstrument instrument) {
      _dispatchExecutions(instrument);

      if (--_positionsRemaining == 0)
        _dispatchBalances();
    }

    /// <summary>
    /// Counts distinct currencies over the instruments of held position events, skipping holders
    /// without an event and events without an instrument: instruments in EUR, EUR and USD give 2.
    /// </summary>
    private int _positionCurrencies {
      get {
        var events = from p in _positionHolders select p.PositionEvent;
        var positionEvents = from p in events where p != null select p;
        var instruments = from p in positionEvents select p.Instrument;
        var validInstruments = from i in instruments where i != null select i;
        var currencies = from i in validInstruments select i.Currency;

        return currencies.Distinct().Count();
      }
    }
  }
}
