/*
 * Internal order and instrument enums, plus public order status and reason ordinals.
 * SyntheticLegType takes None from the transport TypeId enum.
 */
using ElnoRio.Transport;

namespace ElnoRio.Server {
    internal enum SyntheticLegType {
        None = (int) TypeId.none,
        OCA = 133,
        OSO1 = 134,
        OSO2 = 135
    }

    /// <summary>
    /// Numbered like public InstrumentTypes, so a cast maps Spot 2 to Cash and Security 3 to
    /// Equity.
    /// </summary>
    internal enum InstrumentType {
        None = 0,
        Future = 1,
        Spot = 2,
        Security = 3,
        FutureOption = 4,
        SpotOption = 5,
        SecurityOption = 6
    }

    /// <summary>
    /// Numbered unlike TimeInForce (Day 0, GTC 1, FOK 4), so converting needs an explicit mapping
    /// rather than a cast.
    /// </summary>
    internal enum Duration {
        None = 0,
        FOK = 1,
        Day = 2,
        GTC = 3
    }

    /// <summary>
    /// This is a separate type from ElnoRio.OrderStatus, and its values are small ordinals rather
    /// than character codes.
    /// </summary>
    public enum OrderStatus {
        None = 0,
        Prepared = 1,
        Sent = 2,
        Pending = 3,
        Open = 4,
        ModifyPending = 5,
        Complete = 6,
        TriggerPending = 7
    }

    public enum Reason {
        None = 0,
        Filled = 1,
        Partial = 2,
        Canceled = 3,
        Failed = 4,
        Rejected = 5,
        Busted = 6,
        Invalid = 7
    }
}
