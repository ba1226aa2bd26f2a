/*
 * Marks the end of a replay; when given an account it is also timestamped.
 */
using ElnoRio.Transport;

namespace ElnoRio.Trading
{
    public class EndOfReplay : AccountEvent {
        internal EndOfReplay() : this(null) {}
        internal EndOfReplay(IAccount account) : base(TypeId.order_eor, account) {
            if (account != null) {
                setTimestamp();
            }
        }
    }
}
