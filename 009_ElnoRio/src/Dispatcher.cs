using System;
using System.Collections.Generic;



namespace ElnoRio {

    /// <summary>Invokes subscriber callbacks on a dedicated thread.</summary>
    /// The <code>Transport</code> thread subscribes to socket reads and hands them off to
    /// <code>Dispatch</code>, which buffers received messages while the subscriber processes
    /// the current batch.  The <code>Dispatch</code> thread must not establish new connections
    /// or create synchronous connections to the <code>Transport</code> else it will lose
    /// the ability to service incoming messages.
    internal abstract class Dispatcher<OwnerType, EventType> : Thread<OwnerType> where OwnerType : class {

        protected List<EventType> _dispatching = new List<EventType>();
        protected List<EventType> _pending = new List<EventType>();
        private readonly Object _pendingLock = new Object();

        public DispatcherStatistics Statistics { get; private set; }

        public Dispatcher(OwnerType owner) : base(owner) {
            this.Statistics = new DispatcherStatistics();
        }

        /// <summary>Enqueues <paramref name="dispatchEvent"/> to the pending list and signals the processing
        /// thread.</summary>
        public void Add(EventType dispatchEvent) {
            // Signalling only on the change from empty to non-empty avoids repeated Set calls
            // while a batch waits.
            Boolean wasEmpty = false;
            lock (this._pendingLock) {
                if (this._pending.Count == 0) { wasEmpty = true; }
                this._pending.Add(dispatchEvent);
            }
            if (wasEmpty) { this.ResetEvent.Set(); }
        }

        protected abstract void dispatch(EventType dispatchEvent);

        /// <summary>
        /// Swaps the two lists under the lock so that producers can keep adding while this batch
        /// runs without holding the lock.
        /// </summary>
        protected override void onResetEvent() {
            List<EventType> dispatch;
            lock (this._pendingLock) {
                dispatch = this._pending;
                this._pending = this._dispatching;
                this._dispatching = dispatch;
            }
            for (Int32 i = 0; i < this._dispatching.Count; i++) {
                // Processing stops if the owner goes away; events not yet handled are still
                // dropped by the Clear below.
                if (this.Owner == null) { break; }
                // Queue depth is what remains in this batch plus what has arrived since: 3 pending
                // at i = 1 in a batch of 5 gives 7.
                Int32 count = this._pending.Count + this._dispatching.Count - i;
                this.Statistics.Enqueued.Update(count);
                // A throwing subscriber is logged, so the events after it are still dispatched.
                try { this.dispatch(this._dispatching[i]); }
                catch (Exception exc) { Logger.Error(exc); }
            }
            this._dispatching.Clear();
        }
    }
}
