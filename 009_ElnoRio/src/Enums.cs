using System;

namespace ElnoRio
{
    /// <summary>
    /// Lower values are more severe; a message is logged when its level is no greater than the
    /// configured one, so ALL logs everything.
    /// </summary>
    public enum LogLevel
    {
        Error = 0,
        Warning = 1,
        Status = 2,
        Info = 3,
        Debug = 4,
        Trace = 5,
        ALL = 6
    }

    public delegate void Log(LogLevel logLevel, string message);

    [Flags]
    public enum ConnectionTypes
    {
        None = 0,
        Session = 1,
        MarketData = 2,
        Trading = 4
    }

    public enum ConnectionStatusType
    {
        Connected,
        RetryPending,
        Disconnected
    }

    public enum AccountType
    {
        None = 0,
        Live = 1,
        Simulator = 2
    }

    public enum InstrumentTypes
    {
        None = 0,
        Future = 1,
        Cash = 2,
        Equity = 3,
        FutureOption = 4,
        CashOption = 5,
        EquityOption = 6
    }

    /// <summary>
    /// Sent with each order as 4 bytes and echoed back by the server.
    /// </summary>
    public enum LicenseType
    {
        None = 0,
        RealTrader = 1
    }

    /// <summary>
    /// ISO 4217 numeric codes, as carried by the 2-byte currency id.
    /// </summary>
    public enum CurrencyCode : ushort
    {
        AUD = 36,
        CAD = 124,
        CNY = 156,
        CZK = 203,
        ILS = 376,
        JPY = 392,
        KRW = 410,
        MXN = 484,
        NZD = 554,
        NOK = 578,
        RUB = 643,
        ZAR = 710,
        SEK = 752,
        CHF = 756,
        GBP = 826,
        USD = 840,
        EUR = 978,
        BRL = 986,
        XXX = 999
    }

    /// <summary>
    /// In the order of the names in <see cref="Exchange"/>.
    /// </summary>
    public enum ExchangeCode : byte
    {
        TEST = 0,
        CME = 1,
        CBOT = 2,
        NYMEX = 3,
        NYBOT = 4,
        EUREX = 5,
        LIFFE = 6,
        MATIF = 7,
        HOTSPOT = 8,
        KCBT = 9,
        MGEX = 10,
        FXCM = 11,
        ICE = 12,
        NYSELIFFE = 13,
        AMEX = 14,
        NYSE = 15,
        NASDAQ = 16,
        ELNORIO = 17,
        COMEX = 18
    }

    public delegate void OnConnectionStatus(Session session, ConnectionStatus connectionStatus);
    public delegate void OnInstrument(Session session, IInstrument instrument);
    public delegate void OnInstrumentError(Session session, InstrumentError instrumentError);
}
