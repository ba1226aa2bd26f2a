/*
 * Base for a named background thread that waits on an auto-reset event and calls the subclass's
 * onResetEvent on each wake-up until its owner is cleared. Start must come before Stop, since it
 * names the thread after the owner, which Stop sets to null.
 */
namespace ElnoRio {
   internal abstract class Thread<OwnerType> : System.IDisposable where OwnerType : class {
      public Thread(OwnerType owner)
         : this(owner, -1)
      {
      }

      /// <summary>
      /// A timeout of -1, as passed by the one-argument constructor, makes the wait unbounded; a
      /// finite timeout makes the loop poll.
      /// </summary>
      public Thread(OwnerType owner, int timeout)
      {
         Owner = owner;
         ResetEvent = new System.Threading.AutoResetEvent(false);
         _timeout = timeout;
      }

      public void Dispose()
      {
         Stop();
         System.GC.SuppressFinalize(this);
      }

      public void Stop()
      {
         // Clearing Owner before Set makes the woken loop skip onResetEvent and exit; Join then
         // blocks until it has, unless Stop is called on the thread itself. A second call does
         // nothing.
         if(Owner != null) {
            Owner = null;
            ResetEvent.Set();
            if(System.Threading.Thread.CurrentThread != _thread) _thread.Join();
         }
      }

      public void Start(System.Type threadType)
      {
         _thread = new System.Threading.Thread(_threadMethod);
         _thread.Name = Owner.ToString();
         _threadType = threadType;
         _thread.Start();
      }

      internal OwnerType Owner { get; private set; }
      internal System.Threading.EventWaitHandle ResetEvent { get; private set; }

      private void _threadMethod()
      {
         Logger.Log(LogLevel.Info, _thread.Name + " started");
         while(Owner != null) {
            // The wait result is ignored, so onResetEvent runs after a timeout as well as after
            // Set.
            ResetEvent.WaitOne(_timeout);
            if(Owner != null) {
               onResetEvent();
            }
         }
         Logger.Log(LogLevel.Info, _thread.Name + " exiting");
      }
      protected abstract void onResetEvent();

      private System.Threading.Thread _thread;
      private System.Type _threadType;
      private int _timeout;
   }
}
