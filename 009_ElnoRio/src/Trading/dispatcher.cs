/*
 * Routes a context's account events through a ReplayDispatcher while one exists, and drops it once
 * it reports completion so later events go straight to dispatchEvent. dispatchEvent resolves
 * events whose instrument reference lacks an instrument through an InstrumentEventDispatcher, and
 * sends all others directly to the context.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.Control;

namespace ElnoRio.Trading {
  internal class Dispatcher : ElnoRio.Dispatcher<Context, AccountEvent> {
    ReplayDispatcher _replayDispatcher = null;

    public Dispatcher(Context context)
      : base(context) {
      Reset();

      Start(GetType());
    }

    public void Reset() {
      Context context = Owner;

      // A replay dispatcher is created only when the Replay filter is selected.
      if (context.selected(EventFilters.Replay))
        _replayDispatcher = new ReplayDispatcher(context);
    }

    protected override void dispatch(AccountEvent dispatch) {
      if (_replayDispatcher == null) {
        dispatchEvent(dispatch);
        return;
      }

      _replayDispatcher.Add(dispatch);

      if (_replayDispatcher.IsComplete)
        _replayDispatcher = null;
    }

    internal void dispatchEvent(AccountEvent dispatch) {
      Context context = Owner;

      // Events arriving without an owning context are dropped.
      if (context == null)
        return;

      IInstrumentReference instrumentReference = dispatch as IInstrumentReference;

      if (instrumentReference != null && instrumentReference.Instrument == null) {
        InstrumentEventDispatcher instrumentDispatcher =
            new InstrumentEventDispatcher(context, instrumentReference);

        instrumentDispatcher.Dispatch();
        return;
      }

      context.dispatch(dispatch);
    }
  }
}
