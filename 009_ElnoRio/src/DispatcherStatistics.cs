using System;

namespace ElnoRio
{
  /// <summary>
  /// Runtime dispatcher statistics.
  /// </summary>
  public class DispatcherStatistics
  {
    /// <summary>
    /// Enqueued dispatcher event statistics.
    /// </summary>
    public EventStatistics Enqueued
    {
      get;
      private set;
    }

    //----------------------------------------------------------------------
    // protected operators
    //----------------------------------------------------------------------

    #region protected operators

    /// <summary>
    /// Formats this instance.
    /// </summary>
    /// <returns>The formatted string.</returns>
    public override string ToString()
    {
      return "DispatcherStatistics" +
        "(" + Enqueued + " enqueued)";
    }
    #endregion

    //----------------------------------------------------------------------
    // internals
    //----------------------------------------------------------------------

    internal DispatcherStatistics()
      : this(new EventStatistics())
    { }

    internal DispatcherStatistics(EventStatistics enqueued)
    {
      Enqueued = enqueued;
    }
  }

  /// <summary>
  /// Dispatcher event statistics.
  /// </summary>
  public class EventStatistics
  {
    /// <summary>
    /// Number of events.
    /// </summary>
    public Int32 Events
    {
      get;
      private set;
    }

    /// <summary>
    /// Maximum number of events.
    /// </summary>
    public Int32 MaxEvents
    {
      get;
      set;
    }

    //----------------------------------------------------------------------
    // protected operators
    //----------------------------------------------------------------------

    #region protected operators

    /// <summary>
    /// Formats this instance.
    /// </summary>
    /// <returns>The formatted string.</returns>
    public override string ToString()
    {
      // Formatted as current/maximum, for example "3/10".
      return (Events + "/" + MaxEvents);
    }

    #endregion

    /// <summary>
    /// Updates statistics.
    /// </summary>
    /// <param name="events">Number of events.</param>
    public void Update(Int32 events)
    {
      // Events holds the latest count, while MaxEvents only ever rises, so it is the highest count
      // seen since it was last set.
      Events = events;
      MaxEvents = Math.Max(
        MaxEvents,
        events);
    }
  }
}
