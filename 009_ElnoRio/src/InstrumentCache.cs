/*
 * Resolves instruments by symbol or by InstrumentId and hands the result to every callback waiting
 * on it. InstrumentCache keeps one InstrumentDispatcher per outstanding or resolved request.
 * GetInstrument either joins an existing dispatcher or adds a new one and has the Session send it,
 * and Serialize stamps the outgoing request with a MessageId. When a DefInstrument reply arrives,
 * Dispatch matches it to its dispatcher by that MessageId, builds or reuses the IInstrument, and
 * the dispatcher fires its success or its error callbacks. The cache lock guards the list, and
 * each dispatcher has its own lock for its callback lists.
 */
using System;
using System.Collections.Generic;
using ElnoRio.Transport.Control;



namespace ElnoRio {
    using OnInstrumentList = List<OnInstrument>;
    using OnInstrumentErrorList = List<OnInstrumentError>;

    /// <summary>
    /// Deriving from List supplies Find, FindAll, Add and Remove directly; every use of them in
    /// this class is wrapped in the _this lock.
    /// </summary>
    internal class InstrumentCache : List<InstrumentDispatcher> {
		private object _this = new object();

		/// <summary>
		/// A symbolic and an id-based dispatcher can resolve to the same InstrumentId, so this
		/// first search reuses an IInstrument that is already built and both dispatchers end up
		/// holding one shared object.
		/// </summary>
		public void Dispatch(DefInstrument defInstrument) {
			IInstrument instrument = null;
			InstrumentDispatcher dispatcher = null;
			lock (this._this) {
				InstrumentId instrumentId = defInstrument.Id;
				// we may have two dispatchers for instrument - symbolic and non
				dispatcher = this.Find(delegate(InstrumentDispatcher atom) {
                    return atom.Instrument != null && atom.Instrument.Id == instrumentId;
                });
                if (dispatcher != null) {
					instrument = dispatcher.Instrument;
				}

				// look for a dispatcher for this request (could be an instrument error)
				dispatcher = this.Find(atom => atom.MessageId == defInstrument.MessageId);
				// An invalid Id marks a failed lookup. The dispatcher is dropped so that a later
				// request starts a fresh one, and no Instrument is built for it below, so unless
				// one was found by Id it is handed null and fires its error callbacks.
				if (!defInstrument.Id.IsValid) { this.Remove(dispatcher); }
			}

			// A reply to no pending request is logged and dropped. The instrument is built outside
			// the lock.
			if (dispatcher == null) {
				Logger.Error("no request for " + defInstrument.MessageId);
				return;
			}
			// Only a valid Id with no shared instrument builds a new Instrument, and the
			// dispatcher's Symbol is replaced by the instrument's own symbol, which GetInstrument
			// then matches on.
			if (instrument == null && defInstrument.Id.IsValid) {
				instrument = new Instrument(defInstrument);
				dispatcher.Symbol = instrument.Symbol;
				Logger.Debug("created " + instrument);
            }

            dispatcher.Dispatch(instrument);
        }

        /// <summary>
        /// Hands instrument to the symbolic dispatcher holding this very object (reference
        /// comparison, not Id) and reports whether one was found; nothing is called when none
        /// matches.
        /// </summary>
        public bool Dispatch(IInstrument instrument) {
            InstrumentDispatcher dispatcher = this._getDispatcher(instrument);
            if (dispatcher != null) {
                dispatcher.Dispatch(instrument);
            }
            return dispatcher != null;
        }

		/// <summary>
		/// FindAll copies the unresolved dispatchers into a new list while locked, so the caller
		/// walks a separate copy rather than the cache itself.
		/// </summary>
		public IEnumerable<InstrumentDispatcher> FindPending() {
			IEnumerable<InstrumentDispatcher> dispatchers;
			lock (this._this) {
				dispatchers = this.FindAll(dispatcher => dispatcher.Instrument == null);
			}
            return dispatchers;
        }

        /// <summary>
        /// InstrumentDef stores whatever the callbacks deliver. The returned value is non-null only
        /// if onInstrument ran before this call returns, for instance when a matching dispatcher
        /// already holds its instrument and Add calls back at once; otherwise null is returned.
        /// </summary>
        public IInstrument GetInstrument(String symbol, Session session) {
            InstrumentDef instDef = new InstrumentDef();
            this.GetInstrument(symbol, session, instDef.onInstrument, instDef.onInstrumentError);
            return instDef.instrument;
        }

        public void GetInstrument(
            String symbol, Session session, OnInstrument onInstrument,
            OnInstrumentError onInstrumentError
        ) {
            // A dispatcher matches by the symbol it was asked for or by its resolved instrument's
            // symbol, so repeated requests for one symbol share a single server request. Add may
            // invoke onInstrument immediately, with both the cache lock and the dispatcher lock
            // held.
            InstrumentDispatcher dispatcher;
            lock (this._this) {
                dispatcher = this.Find(
                    atom => atom.Symbol == symbol ||
                        (atom.Instrument != null && atom.Instrument.Symbol == symbol)
                );
                if (dispatcher == null) {
                    this._getInstrument(
                        new InstrumentDispatcher(symbol, session, onInstrument, onInstrumentError));
                } else {
                    dispatcher.Add(onInstrument, onInstrumentError);
                }
            }
        }

        /// <summary>
        /// Id-based requests register no error callback, so a failed lookup for them calls nothing.
        /// </summary>
        public void GetInstrument(InstrumentId id, Session session, OnInstrument onInstrument) {
            InstrumentDispatcher dispatcher;
            lock (this._this) {
                dispatcher = this.Find(
                    delegate(InstrumentDispatcher atom) { return atom.Id == id; }
                );
                if (dispatcher == null) {
                    this._getInstrument(new InstrumentDispatcher(id, session, onInstrument));
                } else {
                    dispatcher.Add(onInstrument, null);
                }
            }
        }

        /// <summary>
        /// Matches only symbolic dispatchers, and only by reference on the IInstrument object, so
        /// an id-based dispatcher sharing that object is never chosen.
        /// </summary>
        InstrumentDispatcher _getDispatcher(IInstrument instrument) {
            Predicate<InstrumentDispatcher> predicate = null;
            InstrumentDispatcher dispatcher;
            lock (this._this) {
                if (predicate == null) {
                    predicate = atom => (object)atom.Instrument == (object)instrument && atom.IsSymbolic;
                }
                dispatcher = this.Find(predicate);
            }
            return dispatcher;
        }
		/// <summary>
		/// Adding before sending means the dispatcher is already in the list when the request goes
		/// out; callers hold the cache lock.
		/// </summary>
		void _getInstrument(InstrumentDispatcher dispatcher) {
			this.Add(dispatcher);
			dispatcher.GetInstrument();
		}
	}

	/// <summary>
	/// Collects the callbacks for one instrument request and fires them when the reply arrives;
	/// IsSymbolic selects whether the request is made by symbol or by InstrumentId.
	/// </summary>
	internal class InstrumentDispatcher {
		Session _session;
		OnInstrumentList _callbacks = new OnInstrumentList();
		OnInstrumentErrorList _errorCallbacks = new OnInstrumentErrorList();
		object _this = new object();

		public String Symbol { get; set; }

		public InstrumentId Id { get; private set; }

		public Boolean IsSymbolic { get; private set; }

		public Transport.MessageId MessageId { get; private set; }

		public IInstrument Instrument { get; private set; }

		public InstrumentDispatcher(
            String symbol, Session session, OnInstrument callback,
			OnInstrumentError errorCallback
		) {
			this.Symbol = symbol;
            this.IsSymbolic = true;
			this._session = session;
            this._add(callback);
			this._add(errorCallback);
		}

		public InstrumentDispatcher(InstrumentId id, Session session, OnInstrument callback) {
			this.Id = id;
            this.IsSymbolic = false;
			this._session = session;
            this._add(callback);
		}

        /// <summary>
        /// Before resolution the callbacks are queued. Afterwards onInstrument is called at once
        /// with the stored instrument and errorCallback is dropped. The check and the call sit
        /// under the dispatcher lock, so they cannot interleave with Dispatch storing the
        /// instrument.
        /// </summary>
        public void Add(OnInstrument callback, OnInstrumentError errorCallback) {
            lock (this._this) {
                if (this.Instrument == null) {
                    this._add(callback);
                    this._add(errorCallback);
                } else {
                    callback(this._session, this.Instrument);
                }
            }
        }

        /// <summary>
        /// The lists are captured and then the fields are cleared under the lock, so a second
        /// Dispatch finds no queued callbacks; the callbacks themselves run outside the lock. A
        /// null instrument leaves Instrument unset and selects the error list.
        /// </summary>
        public void Dispatch(IInstrument instrument) {
            OnInstrumentList callbacks = this._callbacks;
            OnInstrumentErrorList errorCallbacks = this._errorCallbacks;
            lock (this._this) {
                this._callbacks = null;
                this._errorCallbacks = null;
				if (instrument != null) {
					this.Id = instrument.Id;
					this.Instrument = instrument;
				}
            }

            if (instrument == null) {
                this._dispatch(errorCallbacks);
            } else {
                this._dispatch(callbacks);
            }
        }

        public void GetInstrument() {
			this._session.getInstrument(this);
        }

        /// <summary>
        /// Records messageId so that InstrumentCache.Dispatch can match the reply. A symbolic
        /// request is sent as FindInstrument by Symbol and any other as GetInstrument by Id, and
        /// the method returns a text describing the request.
        /// </summary>
        public String Serialize(ISerializer serializer, Transport.MessageId messageId) {
            this.MessageId = messageId;
            if (this.IsSymbolic) {
                Transport.Control.FindInstrument findInstrument =
                    new Transport.Control.FindInstrument(this.Symbol, this.MessageId);
                findInstrument.Serialize(serializer);
                return "GetInstrument: " + this.Symbol;
            }

            Transport.Control.GetInstrument control =
                new Transport.Control.GetInstrument(this.Id, this.MessageId);
            control.Serialize(serializer);
            return "getInstrument: " + this.Id;
        }

        void _add(OnInstrument callback) {
            if (callback != null) { this._callbacks.Add(callback); }
        }

        void _add(OnInstrumentError errorCallback) {
            if (errorCallback != null) { this._errorCallbacks.Add(errorCallback); }
        }

        /// <summary>
        /// The requested Symbol appears in brackets only when it differs from the instrument's; for
        /// example, Symbol "ABC" resolved to an instrument whose symbol is "ABC1" logs "retrieved
        /// &lt;id&gt;: &lt;instrument&gt; [ABC]".
        /// </summary>
        void _dispatch(OnInstrumentList callbacks) {
            if (callbacks == null) { return; }

			System.Text.StringBuilder builder = new System.Text.StringBuilder("retrieved ", 64);
			builder.Append(this.Id).Append(": ").Append(this.Instrument);
			if (!String.IsNullOrEmpty(this.Symbol) && this.Symbol != this.Instrument.Symbol) {
				builder.Append(" [").Append(this.Symbol).Append("]");
			}
			Logger.Info(builder.ToString());

			foreach (OnInstrument callback in callbacks) {
                callback(this._session, this.Instrument);
            }
        }

        /// <summary>
        /// One InstrumentError built from Symbol is shared by every error callback; the id-based
        /// constructor never sets Symbol.
        /// </summary>
        void _dispatch(OnInstrumentErrorList errorCallbacks) {
            InstrumentError instrumentError = new InstrumentError(this.Symbol);
            foreach (OnInstrumentError onInstrumentError in errorCallbacks) {
                onInstrumentError(this._session, instrumentError);
            }
        }
    }

    /// <summary>
    /// Holds the values stored by the callbacks that GetInstrument(symbol, session) passes in, so
    /// that overload has something to return.
    /// </summary>
    internal class InstrumentDef {
        public IInstrument instrument;
        public InstrumentError instrumentError;
        public void onInstrument(Session session, IInstrument instrument) {
            this.instrument = instrument;
        }
        public void onInstrumentError(Session session, InstrumentError error) {
            this.instrumentError = error;
        }
    }
}
