using ElnoRio.Transport;
using ElnoRio.Transport.Control;
using ElnoRio.Trading;

namespace ElnoRio
{
  public class Account : IAccount
  {
    private DefAccount _impl;

    /// <summary>
    /// Application defined account id.
    /// </summary>
    public AccountId Id
    {
      get { return _impl.Id; }
    }

    /// <summary>
    /// Counterpary id.
    /// </summary>
    public ushort ClearingId
    {
      get { return _impl.ClearingId; }
    }

    /// <summary>
    /// Broker id.
    /// </summary>
    public ushort BrokerId
    {
      get { return _impl.BrokerId; }
    }

    /// <summary>
    /// Origin id.
    /// </summary>
    public ushort OriginId
    {
      get { return _impl.OriginId; }
    }

    /// <summary>
    /// English account name.
    /// </summary>
    public string Name
    {
      // Name returns the definition's Code field.
      get { return _impl.Code; }
    }

    /// <summary>
    /// Account loss limit.
    /// </summary>
    public long LossLimit
    {
      get { return _impl.LossLimit; }
    }

    /// <summary>
    /// Assigned give-up firm.
    /// </summary>
    public string GiveUpFirm
    {
      get { return _impl.GiveUpFirm; }
    }

    /// <summary>
    /// Assigned give-up indicator.
    /// </summary>
    public string GiveUpIndicator
    {
      get { return _impl.GiveUpIndicator; }
    }

    /// <summary>
    /// Assigned give-up account.
    /// </summary>
    public string GiveUpAccount
    {
      get { return _impl.GiveUpAccount; }
    }

    /// <summary>
    /// Assigned alpha account.
    /// </summary>
    public string ExchangeAccounts
    {
      get { return _impl.ExchangeAccounts; }
    }

    public AccountType AccountType
    {
      get
      {
        // Matched case-insensitively. Any value other than live or sim is logged and reported as
        // None.
        string s = Properties["account_type"];
        if (string.Compare(s, "live", Format.IgnoreCase) == 0)
        {
          return ElnoRio.AccountType.Live;
        }

        if (string.Compare(s, "sim", Format.IgnoreCase) == 0)
        {
          return ElnoRio.AccountType.Simulator;
        }

        Logger.Error("no account_type in: " + Properties);
        return ElnoRio.AccountType.None;
      }
    }

    /// <summary>
    /// Default account currency.
    /// </summary>
    public Currency Currency
    {
      get;
      private set;
    }

    /// <summary>
    /// Account properties.
    /// </summary>
    public Properties Properties
    {
      get;
      private set;
    }

    #region object members

    public override string ToString()
    {
      return Name;
    }
    #endregion

    //----------------------------------------------------------------------
    // internals
    //----------------------------------------------------------------------

    public Session Session
    {
      get;
      private set;
    }

    internal Account(Session session,
      DefAccount impl)
    {
      // Currency and properties are copied into wrapper objects once, when the account is created.
      Currency = new Currency(impl.CurrencyId);
      Properties = new Properties(impl.Properties);
      Session = session;
      _impl = impl;
    }
  }
}
