/*
 * Event arguments carrying a caller-supplied state object and an exception slot that starts as
 * null; Connect adds nothing further.
 */
using System;

namespace ElnoRio.Network {
   internal class EventArgs : System.EventArgs {
      public System.Exception Exception { get; set; }
      public object State { get; set; }
      public EventArgs(object state)
      {
         Exception = null;
         State = state;
      }
   }

   internal class Connect : EventArgs {
      public Connect(object state) : base(state) { }
   }
}
