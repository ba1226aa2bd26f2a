// Stand-in for the outside OEC client library: the client class and the event delegates OECInterOp uses.
// The client talks to an in-process Broker (Broker.cs); its requests return at once and the answers come
// back as events raised on the broker's thread.
using System;
using System.Collections.Generic;
using OEC.Data;

namespace OEC.API
{
    public delegate void OnLoginCompleteEvent();
    public delegate void OnLoginFailedEvent(FailReason reason);
    public delegate void OnDisconnectedEvent(bool unexpected);
    public delegate void OnCommandUpdatedEvent(Order order, Command command);
    public delegate void OnOrderConfirmedEvent(Order order, int oldOrderID);
    public delegate void OnOrderFilledEvent(Order order, Fill fill);
    public delegate void OnOrderStateChangedEvent(Order order, OrderState oldOrderState);
    public delegate void OnPositionChangedEvent(Account account, Position contractPosition);
    public delegate void OnAccountSummaryChangedEvent(Account account, Currency currency);
    public delegate void OnBalanceChangedEvent(Account account, Currency currency);
    public delegate void OnSymbolLookupEvent(SymbolLookupCriteria symbolLookup, ContractList contracts);
    public delegate void OnPriceChangedEvent(Contract contract, Price price);
    public delegate void OnTicksReceivedEvent(Contract contract, Ticks ticks);
    public delegate void OnDOMChangedEvent(Contract contract);
    public delegate void OnErrorEvent(Exception ex);
    public delegate void OnLoggedUserClientsChangedEvent(LoggedUserClientList loggedUserClientList);
    public delegate void OnMarginCalculationCompletedEvent(MarginCalculator.MarginCalculatorResponse response);

    public class OECClient
    {
        /// <summary>
        /// Of these events, OnAccountSummaryChanged, OnBalanceChanged, OnPriceTick, OnPriceChanged,
        /// OnLoggedUserClientsChanged and OnMarginCalculationCompleted are never raised by this
        /// stub, because the class has no Raise method for them and only the class can invoke its
        /// events; a handler subscribed to any of them here never runs. The real client library, by
        /// contrast, reports price and balance changes through such events.
        /// </summary>
        public event OnLoginCompleteEvent OnLoginComplete;
        public event OnLoginFailedEvent OnLoginFailed;
        public event OnDisconnectedEvent OnDisconnected;
        public event OnCommandUpdatedEvent OnCommandUpdated;
        public event OnOrderConfirmedEvent OnOrderConfirmed;
        public event OnOrderFilledEvent OnOrderFilled;
        public event OnOrderStateChangedEvent OnOrderStateChanged;
        public event OnPositionChangedEvent OnDetailedPositionChanged;
        public event OnAccountSummaryChangedEvent OnAccountSummaryChanged;
        public event OnPositionChangedEvent OnAvgPositionChanged;
        public event OnBalanceChangedEvent OnBalanceChanged;
        public event OnSymbolLookupEvent OnSymbolLookupReceived;
        public event OnPriceChangedEvent OnPriceTick;
        public event OnPriceChangedEvent OnPriceChanged;
        public event OnTicksReceivedEvent OnTicksReceived;
        public event OnDOMChangedEvent OnDOMChanged;
        public event OnErrorEvent OnError;
        public event OnLoggedUserClientsChangedEvent OnLoggedUserClientsChanged;
        public event OnMarginCalculationCompletedEvent OnMarginCalculationCompleted;

        public string UUID { get; set; }
        /// <summary>Contracts this client knows: those of its positions and orders and those found by lookups.</summary>
        public List<Contract> Contracts { get; } = new List<Contract>();
        public List<Account> Accounts { get; } = new List<Account>();
        public OrderList Orders { get; } = new OrderList();

        internal Broker broker;
        internal string userName;
        internal readonly Dictionary<Contract, DateTime> tickSubscriptions = new Dictionary<Contract, DateTime>();
        internal readonly HashSet<Contract> domSubscriptions = new HashSet<Contract>();

        /// <summary>
        /// Connects to the broker started at host:port and logs in; the outcome arrives as
        /// OnLoginComplete or OnLoginFailed. Throws when no broker listens there.
        /// </summary>
        public void Connect(string host, int port, string user, string password, bool primary)
        {
            Broker found = Broker.Find(host, port);
            if (found == null)
            {
                throw new System.Net.Sockets.SocketException(10061);   // connection refused
            }
            found.Post(this, () => found.Login(this, user, password));
        }

        /// <summary>Logs out: the broker drops this client and raises OnDisconnected(false).</summary>
        public void Disconnect()
        {
            Broker session = broker;
            if (session != null) session.Post(this, () => session.Logout(this));
        }

        public void SymbolLookup(SymbolLookupCriteria criteria) { Request(b => b.Lookup(this, criteria)); }
        public void SubscribeTicks(Contract contract, DateTime since) { Request(b => b.SubscribeTicks(this, contract, since)); }
        public void SubscribeDOM(Contract contract) { Request(b => b.SubscribeDOM(this, contract)); }
        public void Unsubscribe(Contract contract) { Request(b => tickSubscriptions.Remove(contract)); }
        public void UnsubscribeDOM(Contract contract) { Request(b => domSubscriptions.Remove(contract)); }

        public NewOrderDraft CreateDraft() { return new NewOrderDraft(); }
        public ModifyOrderDraft CreateDraft(Order order) { return new ModifyOrderDraft(order); }
        public void SendOrder(NewOrderDraft draft) { Request(b => b.Send(this, draft)); }
        public void ModifyOrder(ModifyOrderDraft draft) { Request(b => b.Modify(this, draft)); }
        public void CancelOrder(Order order) { Request(b => b.Cancel(this, order)); }

        /// <summary>Hands the request to the broker's thread; the answer comes back as events.</summary>
        private void Request(Action<Broker> request)
        {
            Broker session = broker;
            if (session == null)
            {
                throw new InvalidOperationException("Not logged in");
            }
            session.Post(this, () => request(session));
        }

        internal void RaiseLoginComplete() { OnLoginComplete?.Invoke(); }
        internal void RaiseLoginFailed(FailReason reason) { OnLoginFailed?.Invoke(reason); }
        internal void RaiseDisconnected(bool unexpected) { OnDisconnected?.Invoke(unexpected); }
        internal void RaiseCommandUpdated(Order order, Command command) { OnCommandUpdated?.Invoke(order, command); }
        internal void RaiseOrderConfirmed(Order order, int oldOrderID) { OnOrderConfirmed?.Invoke(order, oldOrderID); }
        internal void RaiseOrderFilled(Order order, Fill fill) { OnOrderFilled?.Invoke(order, fill); }
        internal void RaiseOrderStateChanged(Order order, OrderState oldState) { OnOrderStateChanged?.Invoke(order, oldState); }
        internal void RaiseSymbolLookup(SymbolLookupCriteria criteria, ContractList contracts) { OnSymbolLookupReceived?.Invoke(criteria, contracts); }
        internal void RaiseTicks(Contract contract, Ticks ticks) { OnTicksReceived?.Invoke(contract, ticks); }
        internal void RaiseDOMChanged(Contract contract) { OnDOMChanged?.Invoke(contract); }
        internal void RaiseError(Exception ex) { OnError?.Invoke(ex); }

        internal void RaisePositionChanged(Account account, Position position)
        {
            OnDetailedPositionChanged?.Invoke(account, position);
            OnAvgPositionChanged?.Invoke(account, position);
        }
    }
}
