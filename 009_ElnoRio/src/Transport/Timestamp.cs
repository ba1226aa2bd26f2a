/*
 * Converts seconds since 1970 plus microseconds to a DateTime. A second is 10,000,000 ticks and a
 * microsecond is 10, so 60 seconds and 500 microseconds land 600,005,000 ticks after the epoch.
 */
using System;



namespace ElnoRio.Transport {

    public partial struct Timestamp {
        static DateTime _unixEpoch = new DateTime(1970, 1, 1);
        uint _timestamp;
        uint _usec;

        public DateTime DateTime { get {
            Int64 seconds = _unixEpoch.Ticks + 10000000L * this._timestamp;
            return new DateTime(seconds + (10L * this._usec));
        } }

        public Timestamp(uint timestamp, uint usec) {
            this._timestamp = timestamp;
            this._usec = usec;
        }

        public Timestamp(ulong timestamp, ulong usec) : this((uint)timestamp, (uint)usec) {
        }
    }
}
