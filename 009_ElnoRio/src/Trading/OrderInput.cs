/*
 * Holds the editable fields of an order, checks them, and copies them into a transport request.
 * Setters take a private lock so that clone can validate and copy a consistent snapshot; getters
 * read without the lock. clone produces a validated copy for a new order. clone with old
 * properties first insists that only quantity or prices change, and that at least one of them
 * does, as when replacing an order. initializeRequest then writes the fields into an OrderRequest,
 * taking the account from the context given at construction.
 */
using System.Collections.Generic;
using System.Linq;
using Transport = ElnoRio.Transport.Trading;

namespace ElnoRio.Trading {
   /// <summary>
   /// Represents an order.
   /// </summary>
   public class OrderInput : IOrderInput {
      /// <value>
      /// Gets or sets the <see cref="IAccount">account</see> to use to submit this <see cref="IOrderInput">order</see>.
      /// </value>
      public IAccount Account { get { return Context.Account; } }

      /// <value>
      /// Gets or sets the <see cref="IInstrument">instrument</see>.
      /// </value>
      public IInstrument Instrument { 
         get { return _instrument; }
         set {
            lock(_properties) {
               _instrument = value;
            }
         }
      }

      /// <value>
      /// Gets or sets the <see cref="OrderType">order type</see>.
      /// </value>
      public OrderType OrderType {
         get { return _orderType; }
         set {
            lock(_properties) {
               _orderType = value;
            }
         }
      }

      /// <value>
      /// Gets or sets the <see cref="Side">side</see>.
      /// </value>
      public Side Side {
         get { return _side; }
         set {
            lock(_properties) {
               _side = value;
            }
         }
      }

      /// <value>
      /// Gets or sets the <see cref="Quantity">quantity</see>.
      /// </value>
      public long Quantity {
         get { return _quantity; }
         set {
            lock(_properties) {
               _quantity = value;
            }
         }
      }

      /// <value>
      /// Gets or sets the limit <see cref="Price">price</see>.
      /// </value>
      public Price LimitPrice {
         get { return _limitPrice; }
         set {
            lock(_properties) {
               _limitPrice = value;
            }
         }
      }

      /// <value>
      /// Gets or sets the trigger <see cref="Price">price</see>.
      /// </value>
      public Price TriggerPrice {
         get { return _triggerPrice; }
         set {
            lock(_properties) {
               _triggerPrice = value;
            }
         }
      }

      /// <value>
      /// Gets or sets the <see cref="TimeInForce">time-in-force</see>.
      /// </value>
      public TimeInForce TimeInForce {
         get { return _timeInForce; }
         set {
            lock(_properties) {
               _timeInForce = value;
            }
         }
      }

      /// <summary>
      /// Defaults to true; when false, initializeRequest marks the request as automatic.
      /// </summary>
      public bool IsManual {
         get { return _isManual;  }
         set {
            lock(_properties) {
               _isManual = value;
            }
         }
      }

      public LicenseType LicenseType {
         get { return _licenseType; }
         set {
            lock(_properties) {
               _licenseType = value;
            }
         }
      }

      /// <summary>
      /// Returns a human-readable description of this instance.
      /// </summary>
      /// <returns>a human-readable description</returns>
      public override string ToString()
      {
         // Formats through the shared order formatter with a default order id and status None.
         return OrderUtil.format("OrderInput", Account, this, default(OrderId), OrderStatus.None);
      }

      internal OrderInput(Context context) {
         Context = context;
      }

      /// <summary>
      /// Copies every field except the account, which comes from the given context; null prices
      /// become empty ones in _initialize.
      /// </summary>
      internal OrderInput(Context context, IOrderInput orderInput)
         : this(context)
      {
         _initialize(orderInput.Instrument, orderInput.OrderType, orderInput.Side, orderInput.Quantity,
            orderInput.LimitPrice, orderInput.TriggerPrice, orderInput.TimeInForce, orderInput.IsManual, orderInput.LicenseType);
      }

      internal OrderInput(Context context, IInstrument instrument, OrderType orderType, Side side, long quantity,
                          Price limitPrice, Price triggerPrice, TimeInForce timeInForce, bool isManual, LicenseType licenseType) 
         : this(context)
      {
         _initialize(instrument, orderType, side, quantity, limitPrice, triggerPrice, timeInForce, isManual, licenseType);
      }

      internal Context Context { get; private set; }

      /// <summary>
      /// Holding the lock keeps setters on other threads from changing fields between validation
      /// and copying; validation failures surface as OrderInputException.
      /// </summary>
      internal OrderInput clone()
      {
         OrderInput orderInput;
         lock(_properties) {
            orderInput = _clone();
         }
         return orderInput;
      }

      /// <summary>
      /// Same as clone, but for a replacement: it throws InvalidReplace or NoChange before
      /// validating. Only this instance is locked, not oldProperties.
      /// </summary>
      internal OrderInput clone(IOrderInput oldProperties)
      {
         OrderInput orderInput;
         lock(_properties) {
            orderInput = _clone(oldProperties);
         }
         return orderInput;
      }

      internal void initializeRequest(ElnoRio.Transport.Trading.OrderRequest orderRequest)
      {
         orderRequest.InstrumentId = Instrument.Id;
         orderRequest.AccountId = Account.Id;
         orderRequest.OrderType = OrderType;
         orderRequest.Side = Side;
         // Narrowed to uint; validate, which clone runs, rejects zero and negative quantities.
         orderRequest.Quantity = (uint) Quantity;
         orderRequest.LimitPrice = LimitPrice;
         orderRequest.TriggerPrice = TriggerPrice;
         orderRequest.TimeInForce = TimeInForce;
         // Subtypes is assigned only for automatic orders; for manual ones it keeps whatever the
         // request already holds.
         if(!IsManual) {
            orderRequest.Subtypes = Subtypes.Automatic;
         }
         orderRequest.LicenseType = LicenseType;
      }

      /// <summary>
      /// Collects every problem instead of stopping at the first, then throws a single
      /// OrderInputException listing them all; with no problems it returns quietly.
      /// </summary>
      internal void validate()
      {
         List<OrderInputErrorType> errors = new List<OrderInputErrorType>();
         if(Instrument == null) {
            errors.Add(OrderInputErrorType.NoInstrument);
         }
         switch(OrderType) {
            // An order type not listed here gets no type-specific check.
            case OrderType.None: errors.Add(OrderInputErrorType.NoOrderType); break;
            case OrderType.Limit:
               _validate(OrderInputErrorValues.LimitPrice, LimitPrice, ref errors);
               break;
            case OrderType.Market:
               // Market orders need no price, but GTC is rejected for them.
               if(TimeInForce == TimeInForce.GTC) { errors.Add(OrderInputErrorType.InvalidTimeInForce); }
               break;
            case OrderType.StopLimit:
               _validate(OrderInputErrorValues.LimitPrice, LimitPrice, ref errors);
               _validate(OrderInputErrorValues.TriggerPrice, TriggerPrice, ref errors);
               break;
            case OrderType.StopMarket:
               _validate(OrderInputErrorValues.TriggerPrice, TriggerPrice, ref errors);
               break;
         }
         // Side and quantity are checked for every order type. For example, a limit order with an
         // instrument but no side, zero quantity and a zero limit price reports three errors.
         if(Side == Side.None) { errors.Add(OrderInputErrorType.NoSide); }
         if(Quantity <= 0) { errors.Add(OrderInputErrorType.InvalidQuantity); }

         if(errors.Count > 0) {
            throw new OrderInputException(this, errors);
         }
      }

      private OrderInput _clone()
      {
         validate();
         return new OrderInput(Context, this);
      }

      private OrderInput _clone(IOrderInput oldProperties)
      {
         // Fields that identify the order must match the old ones as compared by !=; any
         // difference makes the whole replace invalid.
         if(Account != oldProperties.Account || Instrument != oldProperties.Instrument || OrderType != oldProperties.OrderType
            || Side != oldProperties.Side || TimeInForce != oldProperties.TimeInForce 
            || IsManual != oldProperties.IsManual || LicenseType != oldProperties.LicenseType
            )
         {
            throw new OrderInputException(this, Enumerable.Repeat(OrderInputErrorType.InvalidReplace, 1));
         }

         // A replace must change quantity, limit price or trigger price.
         if(Quantity == oldProperties.Quantity && LimitPrice == oldProperties.LimitPrice 
            && TriggerPrice == oldProperties.TriggerPrice)
         {
            throw new OrderInputException(this, Enumerable.Repeat(OrderInputErrorType.NoChange, 1));
         }

         return _clone();
      }

      private void _initialize(IInstrument instrument, OrderType orderType, Side side, long quantity, 
                               Price limitPrice, Price triggerPrice, TimeInForce timeInForce, bool isManual, LicenseType licenseType)
      {
         _instrument = instrument;
         _orderType = orderType;
         _side = side;
         _quantity = quantity;
         // Null prices become empty Price objects, so _validate can read Significand on values set
         // here without a null check.
         _limitPrice = limitPrice == null ? new Price() : limitPrice;
         _triggerPrice = triggerPrice == null ? new Price() : triggerPrice;
         _timeInForce = timeInForce;
         _isManual = isManual;
         _licenseType = licenseType;
      }

      /// <summary>
      /// Builds each error code by OR-ing the price kind, limit or trigger, with a problem flag and
      /// casting the result to OrderInputErrorType, so one method serves both prices. Checks run in
      /// order and stop at the first failure: first a non-positive significand, then a precision
      /// that differs from the tick size's, then a nonzero remainder after dividing by the tick
      /// size. The last two checks run only when an instrument is set.
      /// </summary>
      private void _validate(OrderInputErrorValues priceType, Price price, ref List<OrderInputErrorType> errors)
      {
         if(price.Significand <= 0) {
            errors.Add((OrderInputErrorType) (priceType | OrderInputErrorValues.Invalid));
         } else if(Instrument != null) {
            Price tickSize = Instrument.TickSize;
            // A Precision error rules out a TickSize error for the same price.
            if(price.Precision != tickSize.Precision) {
               errors.Add((OrderInputErrorType) (priceType | OrderInputErrorValues.Precision));
            } else {
               if(price % tickSize != 0) {
                  errors.Add((OrderInputErrorType) (priceType | OrderInputErrorValues.TickSize));
               }
            }
         }
      }

      private IInstrument _instrument;
      private OrderType _orderType;
      private Side _side;
      private long _quantity;
      private Price _limitPrice = new Price();
      private Price _triggerPrice = new Price();
      private TimeInForce _timeInForce;
      /// <summary>
      /// Starts as true, so an input built with the context-only constructor counts as manual.
      /// </summary>
      private bool _isManual = true;
      private LicenseType _licenseType;
      /// <summary>
      /// Lock object guarding all field writes and the clone snapshot.
      /// </summary>
      private object _properties = new object();
   }
}
