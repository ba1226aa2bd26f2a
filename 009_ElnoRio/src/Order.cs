using System;
using System.Collections.Generic;
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;
using ElnoRio.Trading;

using OrderExecution = ElnoRio.Trading.OrderExecution;

namespace ElnoRio
{
  /// <summary>
  /// Describes order.
  /// </summary>
  public class Order : IOrder, ElnoRio.Trading.IOrderInput
  {
    internal ElnoRio.Trading.IOrderInput _input;
    private OrderEvent _lastEvent;
    internal bool _sent;

    /// <summary>
    /// <see cref="Position"/> this order has changed.
    /// </summary>
    public IPosition Position
    {
      get;
      private set;
    }

    /// <summary>
    /// Order identifier.
    /// </summary>
    public OrderId Id
    {
      get;
      set;
    }

    /// <summary>
    /// Time of latest event.
    /// </summary>
    public Timestamp Timestamp
    {
      get;
      set;
    }

    /// <summary>
    /// Status of last event.
    /// </summary>
    public OrderStatus Status
    {
      // An order that has received no event yet reports None.
      get { return LastEvent == null ? OrderStatus.None : LastEvent.Status; }
    }

    /// <summary>
    /// Application defined state.
    /// </summary>
    public object State
    {
      get;
      set;
    }
    #region implements IOrderInput

    /// <summary>
    /// <see cref="ElnoRio.Account"/>.
    /// </summary>
    public IAccount Account
    {
      get { return _input.Account; }
    }

    /// <summary>
    /// <see cref="ElnoRio.Instrument"/>.
    /// </summary>
    public IInstrument Instrument
    {
      get { return _input.Instrument; }
    }

    /// <summary>
    /// Order type.
    /// </summary>
    public OrderType OrderType
    {
      get { return _input.OrderType; }
    }

    /// <summary>
    /// Order side.
    /// </summary>
    public Side Side
    {
      get { return _input.Side; }
    }

    /// <summary>
    /// Quantity to trade.
    /// </summary>
    public long Quantity
    {
      get { return _input.Quantity; }
    }

    /// <summary>
    /// Limit price for this order.
    /// </summary>
    public Price LimitPrice
    {
      get { return _input.LimitPrice; }
    }

    /// <summary>
    /// Trigger price for this order.
    /// </summary>
    public Price TriggerPrice
    {
      get { return _input.TriggerPrice; }
    }

    public TimeInForce TimeInForce
    {
      get { return _input.TimeInForce; }
    }

    public LicenseType LicenseType
    {
      get { return _input.LicenseType; }
    }

    public bool IsManual
    {
      get { return _input.IsManual; }
    }
    #endregion

    public OrderEvent LastEvent
    {
      get { return _lastEvent; }
      set
      {
        // Setting the event also makes it the source of the order's input fields, so later reads
        // of Account, Quantity and so on reflect the latest event.
        value.Order = this;
        // Only events that carry a valid multi-leg id are forwarded to the trading context, to
        // update the parent order.
        if (value.MultiLegOrderId.IsValid)
        {
          _tradingContext.updateMultiLegOrder(value);
        }
        _input = _lastEvent = value;
      }
    }

    /// <summary>
    /// Order executions.
    /// </summary>
    public IEnumerable<OrderExecution> Executions
    {
      get
      {
        IEnumerable<OrderExecution> executions;
        // Returns a snapshot copy taken under the lock, so callers can enumerate it while
        // executions keep arriving.
        lock (_executions)
        {
          executions = _executions.ToArray();
        }
        return executions;
      }
    }

    /// <summary>
    /// Type of leg or empty for non multi-leg orders.
    /// </summary>
    public LegType LegType
    {
      get; set;
    }

    public IMultiLegOrder MultiLegOrder
    {
      get; set;
    }

    private readonly List<OrderExecution> _executions =
      new List<OrderExecution>();


    /// <summary>
    /// Creates an instance from specified input.
    /// </summary>
    public Order(OrderInput orderInput)
    {
      // The input is cloned, so later changes by the caller to orderInput do not affect this
      // order.
      OrderInput = orderInput.clone();
      _initialize();
    }

    #region object members

    public override string ToString()
    {
      return OrderUtil.format(
        "Order", Account, _input, Id, Status);
    }
    #endregion

    /// <summary>
    /// Sends this order.
    /// </summary>
    /// <exception cref="ElnoRio.OrderException"/>
    public void Send()
    {
      // An order can be sent only once. Use Replace to change it afterwards.
      if (_sent)
      {
        throw new OrderException(this, "already sent");
      }

      // A leg must be sent through its multi-leg order, not on its own.
      if (MultiLegOrder != null)
      {
        const string msg = "cannot send MultiLegOrder leg";
        Logger.Error(msg);
        throw new MultiLegOrderException(MultiLegOrder, msg);
      }

      send();
    }

    /// <summary>
    /// Replaces this order with new input.
    /// </summary>
    /// <param name="orderInput"></param>
    public void Replace(OrderInput orderInput)
    {
      // Replacing needs an id assigned by the server, so it throws if the order was never sent or
      // has no valid id yet.
      _validate();

      // Fields the new input leaves unset are taken from the current input.
      OrderInput = orderInput.clone(_input);
      _tradingContext.replaceOrder(this);
    }

    /// <summary>
    /// Returns true if the status of this order is a "complete state".
    /// </summary>
    /// <returns></returns>
    public bool isComplete()
    {
      return OrderUtil.isComplete(Status);
    }

    /// <summary>
    /// Cancels this order.
    /// </summary>
    /// <exception cref="ElnoRio.OrderException"/>
    public void Cancel()
    {
      if (MultiLegOrder != null)
      {
        const string msg = "cannot cancel MultiLegOrder leg";
        Logger.Error(msg);
        throw new MultiLegOrderException(MultiLegOrder, msg);
      }
      cancel();
    }

    internal OrderInput MakeOrderInput()
    {
      return new OrderInput(_tradingContext, _input);
    }

    /// <summary>
    /// Sets input for this order.
    /// May be reset prior to sending or replacing.
    /// </summary>
    public OrderInput OrderInput
    {
      get; set;
    }

    /// <summary>
    /// Builds an order from a server event, for example an order that already exists when the
    /// session starts. It counts as already sent.
    /// </summary>
    internal Order(
      ElnoRio.Trading.Context tradingContext,
        OrderEvent orderEvent)
    {
      Id = orderEvent.OrderId;
      LegType = orderEvent.LegType;
      _input = orderEvent;
      _sent  = true;

      _initialize(tradingContext, orderEvent.Instrument);
      // Assigned after _initialize, because the LastEvent setter uses _tradingContext.
      LastEvent = orderEvent;
    }
    
    internal Order(
      ElnoRio.Trading.Context tradingContext,
      IInstrument instrument,
      OrderType orderType,
      Side side,
      long quantity,
      Price limitPrice,
      Price triggerPrice,
      TimeInForce timeInForce,
      bool isManual,
      LicenseType licenseType)
    {
      OrderInput = tradingContext.MakeOrderInput(
        instrument,
        orderType,
        side,
        quantity,
        limitPrice,
        triggerPrice,
        timeInForce,
        isManual,
        licenseType);

      // Validation runs before _initialize, so invalid input throws before any position is
      // created.
      OrderInput.validate();
      _initialize();
    }

    internal ElnoRio.Trading.Context _tradingContext
    {
      get; set;
    }

    //----------------------------------------------------------------------
    // internals
    //----------------------------------------------------------------------

    public void cancel()
    {
      _validate();
      _tradingContext.cancelOrder(this);
    }

    public void send()
    {
      // Marked as sent before the request goes out, so a second Send throws even if sendOrder
      // fails.
      _sent = true;
      _tradingContext.sendOrder(this);
    }

    public OrderEvent update(OrderEvent orderEvent)
    {
      var orderExecution = orderEvent as OrderExecution;
      if (orderExecution != null)
      {
        return _update(orderExecution);
      }

      // A late PendingNew must not overwrite a status the order already has. In that case null is
      // returned, meaning the event was ignored.
      if (orderEvent.Status == OrderStatus.PendingNew &&
        Status != OrderStatus.None)
      {
        return null;
      }

      if (LastEvent != orderEvent)
      {
        LastEvent = orderEvent;
      }
      return LastEvent;
    }

    //----------------------------------------------------------------------
    // privates
    //----------------------------------------------------------------------

    private void _initialize()
    {
      _input = OrderInput;
      _initialize(OrderInput.Context, OrderInput.Instrument);
    }

    private void _initialize(ElnoRio.Trading.Context context,
      IInstrument instrument)
    {
      _tradingContext = context;
      // If the context has no position for the instrument, a new one is created.
      Position = context.GetPosition(instrument);
      if (Position == null)
      {
        Position = new Position(context, instrument);
      }
    }

    private OrderExecution _update(OrderExecution orderExecution)
    {
      var id = orderExecution.ExchangeExecutionId;

      // Executions are matched by exchange execution id. A new id is appended, and a different
      // instance with the same id replaces the old one.
      lock (_executions)
      {
        int i = _executions.FindIndex(e =>
        {
          return
            e.ExchangeExecutionId == id;
        });

        if (i < 0)
        {
          _executions.Add(orderExecution);
        }
        else if (_executions[i] != orderExecution)
        {
          Logger.Info("updating " + _executions[i]);
          _executions[i] = orderExecution;
        }
        else
        {
          // The same instance seen again is returned unchanged and does not touch LastEvent.
          return _executions[i]; // already have this one
        }
      }

      // update last event _after_ updating executions
      LastEvent = orderExecution;
      return orderExecution;
    }

    internal void _validate()
    {
      // Both conditions are needed: an id is only meaningful once the order has been sent.
      if (!_sent || !Id.IsValid)
      {
        throw new OrderException(this, "no id");
      }
    }
  }
}
