/*
 * Keeps a time-windowed list of ticks in a linked list. AddTick appends at the end and then trims
 * older ticks from the front against MinTickTime. MergeTicks appends a batch with no trimming.
 * Because the trim only looks at the front, the window holds only if ticks arrive in time order.
 */
using System;
using System.Collections.Generic;

namespace SharedLibrary
{
    public delegate void WebBarCallbackDelegate(ProductTrade trade, WebBar bar);

        public class TickCollection
    {
            #region properties
            protected LinkedList<Tick> ticks;
            public LinkedList<Tick> Ticks
            {
                get
                {
                    return ticks;
                }

                set
                {
                    ticks = value;
                }
            }
            #endregion

            #region Propertie2
            protected DateTime minTickTime;
            public DateTime MinTickTime
            {
                get
                {
                    return minTickTime;
                }
                set
                {
                    minTickTime = value;
                }
            }
            #endregion

            #region constructors
            public TickCollection(DateTime _minTickTime)
            {
                ticks = new LinkedList<Tick>();
                minTickTime = _minTickTime;
            }
            #endregion

            #region member functions
            public void AddTick(Tick t)
            {
                ticks.AddLast(t);

                // Example: the window starts at 10:00 and the list holds 09:58, 09:59 and 10:01.
                // Adding 10:02 removes the two older ticks and stops at 10:01. A newly added tick
                // that is older than the window is itself removed once every tick ahead of it is
                // gone.
                while(ticks.First != null)
                {
                    //remove the ticks if they are out of the minTickTime range, we are done looking once
                    //one of the ticks happens after the minTime
                    if(ticks.First.Value.TradeTime < minTickTime)
                        ticks.RemoveFirst();
                    else 
                        break;
                }
            }

            public void MergeTicks(LinkedList<Tick> newTicks)
            {
                foreach(Tick t in newTicks)
                {
                    ticks.AddLast(t);
                }
            }

            public void Clear()
            {
                ticks.Clear();
            }
            #endregion
        }
}
