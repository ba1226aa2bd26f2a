/*
 * Watches registered connections from a thread tied to the session and pings those that have gone
 * quiet. Update adds a connection, calling its OnConnect first, or removes it, and both happen
 * under a lock on the list. Each onResetEvent increments an iteration count, copies the list into
 * a snapshot under the lock, and checks every entry outside the lock. A connection whose message
 * count has grown is treated as alive. Otherwise it is pinged, and once the pings run out or the
 * connection is found closed, its OnConnectError runs and a MonitorException ends that check.
 */
using System.IO;
using System.Net.Sockets;
using System.Threading;
using System.Collections.Generic;

using ElnoRio;
using ElnoRio.Transport;

namespace ElnoRio
{
    /*
     * Monitors idle Connections, and sends Ping messages.
     */
    internal class ConnectionMonitor : Thread<Session>
    {
        int _iteration;
        List<Monitor> _monitors = new List<Monitor>();

        public ConnectionMonitor(Session session) :
            base(session, 995)
        {
            Start(GetType());
        }

        public void Update(IMonitoredConnection connection, bool monitor)
        {
            if (monitor) connection.OnConnect();

            lock (_monitors)
            {
                if (monitor)
                {
                    // Duplicates are ignored, so each connection has at most one Monitor and one
                    // set of counters.
                    var found = _monitors.Find(m => m.Connection == connection);
                    if (found == null)
                        _monitors.Add(new Monitor(connection));
                }
                else
                    _monitors.RemoveAll(m => m.Connection == connection);
            }
        }

        protected override void onResetEvent()
        {
            _iteration++;

            // The snapshot list is reused each cycle, so a change made by Update during a cycle is
            // seen on the next one.
            _monitorsSnapshot.Clear();
            lock (_monitors) _monitorsSnapshot.AddRange(_monitors);

            foreach (var monitor in _monitorsSnapshot)
            {
                if (Owner == null) return;
                try
                {
                    monitor.Update(_iteration);
                }
                catch (IOException) {}
            }
        }

        List<Monitor> _monitorsSnapshot = new List<Monitor>();

        class Monitor
        {
            public IMonitoredConnection Connection
            {
                get;
                private set;
            }

            public Monitor(IMonitoredConnection connection)
            {
                Connection = connection;
            }

            public void Update(int iteration)
            {
                if (!Connection.IsOpen)
                    _onError();

                if (!Connection.Monitor(iteration))
                    return;

                // Connection open and is active if there are new Messages.
                //
                if (Connection.Messages > _messages)
                {
                    _messages = Connection.Messages;
                    _pings = 0;
                    return;
                }

                // With _maxPings at 3, three silent checks in a row each send a ping and the
                // fourth calls _onError; any new message resets the count to zero.
                if (_pings < _maxPings)
                {
                    Connection.Ping();

                    _pings++;
                    return;
                }

                _onError();
            }

            private void _onError()
            {
                /*
                 * If we're here, then the other party has disappeared, the
                 * connection has died, or we have lost internet connectivity.
                 */
                Connection.OnConnectError(null);
                throw new MonitorException();
            }

            private class MonitorException : IOException
            {
                public MonitorException() {}
            }

            const int _maxPings = 3;

            int _messages, _pings;
        }
    }
}
