/*
 * Order states as character codes; Replaced 53 is declared late, but its value lies between
 * Canceled 52 and PendingCancel 54.
 */
namespace ElnoRio {
    public enum OrderStatus {
        None = 0,
        New = 48,
        PartiallyFilled = 49,
        Filled = 50,
        DoneForDay = 51,
        Canceled = 52,
        PendingCancel = 54,
        Stopped = 55,
        Rejected = 56,
        Suspended = 57,
        PendingNew = 65,
        Calculated = 66,
        Expired = 67,
        Restated = 68,
        Replaced = 53,
        PendingReplace = 69
    }
}
