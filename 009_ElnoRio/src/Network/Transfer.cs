/*
 * Wraps a receive buffer of length-prefixed frames together with the offset of the current frame,
 * where a frame's first two bytes are its body length and its third byte is its type id. insert
 * puts bytes saved from an earlier read back in front of newly received data.
 */
using System;

using ElnoRio.Transport;



namespace ElnoRio.Network {

    internal class Transfer : EventArgs {
        public byte[] Buffer { get; private set; }
        public int Offset { get; private set; }
        public TypeId TypeId { get { return (TypeId)Buffer[Offset + 2]; } }

        public Transfer(object state, byte[] buffer) : base(state) {
            this.Buffer = buffer;
            this.Offset = 0;
        }

        internal void advance(int size) {
            this.Offset += size;
        }

        /// <summary>
        /// For example, headerLength 8 and a stored body length of 100 give 108 bytes for the whole
        /// frame.
        /// </summary>
        internal int expectedSize(int headerLength) {
            return headerLength + BitConverter.ToUInt16(this.Buffer, this.Offset);
        }

        internal void insert(byte[] leftover, int received) {
            Logger.Debug("inserting " + leftover.Length + " saved bytes");

            int required = leftover.Length + received;
            // Growth at least doubles: with a 1024-byte buffer, 300 leftover bytes and 900
            // received bytes, 1200 are needed and 2048 are allocated. The received bytes shift
            // right so that leftover fits at index 0.
            if (this.Buffer.Length < required) {
                int length = Math.Max(2 * this.Buffer.Length, required);
                Logger.Info("expanding buffer from " + this.Buffer.Length + " to " + length +
                       " bytes");
                byte[] newBuffer = new byte[length];
                Array.Copy(this.Buffer, 0, newBuffer, leftover.Length, received);
                this.Buffer = newBuffer;
            } else {
                Array.Copy(this.Buffer, 0, this.Buffer, leftover.Length, received);
            }

            leftover.CopyTo(this.Buffer, 0);
        }
    }
}
