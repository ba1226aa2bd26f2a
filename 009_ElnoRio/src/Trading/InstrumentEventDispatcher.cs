/*
 * Asks the session for the instrument behind an event reference and finishes the work in the
 * session's callback. There it hands the reference to the context and, if a callback was given,
 * passes the resolved instrument on, so nothing is dispatched until the session answers.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.Control;

namespace ElnoRio.Trading {
  internal class InstrumentEventDispatcher {
    internal delegate void OnDispatch(IInstrument instrument);

    private Context _context;
    private IInstrumentReference _instrumentReference;
    private OnDispatch _onDispatch;

    public InstrumentEventDispatcher(Context context, IInstrumentReference instrumentReference) {
      _context = context;
      _instrumentReference = instrumentReference;
    }

    public void Dispatch() {
      InstrumentId instrumentId = _instrumentReference.InstrumentId;

      _context.Account.Session.getInstrument(new OnInstrument(_dispatch), instrumentId);
    }

    public void Dispatch(OnDispatch onDispatch) {
      _onDispatch = onDispatch;
      Dispatch();
    }

    private void _dispatch(Session ignored, IInstrument instrument) {
      _context.dispatch(_instrumentReference);

      if (_onDispatch != null)
        _onDispatch(instrument);
    }
  }
}
