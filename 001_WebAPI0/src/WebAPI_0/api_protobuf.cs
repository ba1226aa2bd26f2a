/*
 * Defines protobuf-net message contracts for a market-data and user-attribute API. The messages
 * cover subscribing to one contract's market data at a chosen level, the status reply to such a
 * subscription, and streamed quotes with optional snapshot values. They also cover request and
 * result pairs for reading and modifying user attributes. Each class is a plain property bag whose
 * ProtoMember tags, not declaration order or property names, fix the wire layout, so both ends
 * must agree on every tag and enum value. Every class keeps an extension object so fields it does
 * not declare survive a read and rewrite.
 */
namespace WebAPI_0 {
  
  /// <summary>
  /// Asks for market data on one contract at one Level; both fields are required, so each is
  /// written even when it holds its default, for example contract_id 0 or level NONE.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"MarketDataSubscription")]
  public class MarketDataSubscription : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// The serializer builds instances through this parameterless constructor before filling in
    /// fields read from the stream, so it has to stay available.
    /// </summary>
    public MarketDataSubscription() {}
    
    private uint _contract_id;
    /// <summary>
    /// Required, so it is written on every serialisation even when it is 0, as a plain varint.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint contract_id
    {
      get { return _contract_id; }
      set { _contract_id = value; }
    }
    /// <summary>
    /// A fresh instance holds NONE, the member with value 0, until a caller sets another level.
    /// </summary>
    private MarketDataSubscription.Level _level;
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"level", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public MarketDataSubscription.Level level
    {
      get { return _level; }
      set { _level = value; }
    }
    /// <summary>
    /// Holds fields read from the stream that match no declared tag; it stays null until
    /// protobuf-net asks for it with createIfMissing set.
    /// </summary>
    private global::ProtoBuf.IExtension extensionObject;
    /// <summary>
    /// Explicit IExtensible implementation: the Extensible helper creates the store lazily through
    /// the ref argument, so unknown fields are carried along and written back instead of dropped.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
      
    /// <summary>
    /// The numbers, not the names, travel on the wire as varints; renumbering a member breaks
    /// messages exchanged with a peer that still uses the old values.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"Level")]
    public enum Level
    {
            [global::ProtoBuf.ProtoEnum(Name=@"NONE", Value=0)]
      NONE = 0,
            [global::ProtoBuf.ProtoEnum(Name=@"TRADES", Value=1)]
      TRADES = 1,
            [global::ProtoBuf.ProtoEnum(Name=@"TRADES_BBA", Value=2)]
      TRADES_BBA = 2,
            [global::ProtoBuf.ProtoEnum(Name=@"TRADES_BBA_VOLUMES", Value=3)]
      TRADES_BBA_VOLUMES = 3,
            
            [global::ProtoBuf.ProtoEnum(Name=@"TRADES_BBA_DOM", Value=4)]
      TRADES_BBA_DOM = 4
    }
    
  }
  
  /// <summary>
  /// Reply describing the outcome of a subscription: required contract, status code and level, plus
  /// optional text.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"MarketDataSubscriptionStatus")]
  public class MarketDataSubscriptionStatus : global::ProtoBuf.IExtensible
  {
    public MarketDataSubscriptionStatus() {}
    
    private uint _contract_id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint contract_id
    {
      get { return _contract_id; }
      set { _contract_id = value; }
    }
    private MarketDataSubscriptionStatus.StatusCode _status_code;
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"status_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public MarketDataSubscriptionStatus.StatusCode status_code
    {
      get { return _status_code; }
      set { _status_code = value; }
    }
    /// <summary>
    /// Reuses MarketDataSubscription.Level rather than declaring its own enum, so any change to
    /// that enum changes this message as well.
    /// </summary>
    private MarketDataSubscription.Level _level;
    [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"level", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public MarketDataSubscription.Level level
    {
      get { return _level; }
      set { _level = value; }
    }
    /// <summary>
    /// Optional reference field: a null string is left out of the message entirely.
    /// </summary>
    private string _text_message;
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
      
    /// <summary>
    /// Values jump from 1 to 101, so a new member needs the exact number the other side uses, not
    /// simply the next free one.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"StatusCode")]
    public enum StatusCode
    {
            [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            [global::ProtoBuf.ProtoEnum(Name=@"DISCONNECTED", Value=1)]
      DISCONNECTED = 1,
            [global::ProtoBuf.ProtoEnum(Name=@"FAILURE", Value=101)]
      FAILURE = 101,
            [global::ProtoBuf.ProtoEnum(Name=@"INVALID_PARAMS", Value=102)]
      INVALID_PARAMS = 102,
            [global::ProtoBuf.ProtoEnum(Name=@"ACCESS_DENIED", Value=103)]
      ACCESS_DENIED = 103
    }
    
  }
  
  /// <summary>
  /// Quotes for one contract; the optional fields are nullable or reference types, so null means
  /// absent from the message rather than false or zero.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"RealTimeMarketData")]
  public class RealTimeMarketData : global::ProtoBuf.IExtensible
  {
    public RealTimeMarketData() {}
    
    private uint _contract_id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint contract_id
    {
      get { return _contract_id; }
      set { _contract_id = value; }
    }
    /// <summary>
    /// Repeated field exposed through a getter only: callers and the deserializer add to this one
    /// list, which is never replaced, so merging a stream into an existing instance appends to
    /// quotes already held.
    /// </summary>
    private readonly global::System.Collections.Generic.List<Quote> _quote = new global::System.Collections.Generic.List<Quote>();
    [global::ProtoBuf.ProtoMember(2, Name=@"quote", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<Quote> quote
    {
      get { return _quote; }
    }
  
    /// <summary>
    /// Nullable bool: null omits tag 3, so after a round trip false and never set remain
    /// distinguishable.
    /// </summary>
    private bool? _is_snapshot;
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? is_snapshot
    {
      get { return _is_snapshot; }
      set { _is_snapshot = value; }
    }
    /// <summary>
    /// Written as a varint only when it has a value; null leaves tag 4 out.
    /// </summary>
    private RealTimeCollapsing.Level? _collapsing_level;
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"collapsing_level", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public RealTimeCollapsing.Level? collapsing_level
    {
      get { return _collapsing_level; }
      set { _collapsing_level = value; }
    }
    /// <summary>
    /// Nested message: null leaves tag 5 out, while a set instance is written as a length-prefixed
    /// submessage.
    /// </summary>
    private MarketSnapshotValues _snapshot_values = null;
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"snapshot_values", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public MarketSnapshotValues snapshot_values
    {
      get { return _snapshot_values; }
      set { _snapshot_values = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// One quote entry with a required type and price, an optional time and volume, and a repeated
  /// list of OHLC flags.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"Quote")]
  public class Quote : global::ProtoBuf.IExtensible
  {
    public Quote() {}
    
    private Quote.Type _type;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"type", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public Quote.Type type
    {
      get { return _type; }
      set { _type = value; }
    }
    /// <summary>
    /// Tagged 5 although it is declared before tags 2 to 4; protobuf-net orders members by tag, so
    /// moving this property does not change the encoding. No SessionOhlcIndicator member has value
    /// 0.
    /// </summary>
    private readonly global::System.Collections.Generic.List<Quote.SessionOhlcIndicator> _session_ohlc_indicator = new global::System.Collections.Generic.List<Quote.SessionOhlcIndicator>();
    [global::ProtoBuf.ProtoMember(5, Name=@"session_ohlc_indicator", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public global::System.Collections.Generic.List<Quote.SessionOhlcIndicator> session_ohlc_indicator
    {
      get { return _session_ohlc_indicator; }
    }
  
    /// <summary>
    /// ZigZag maps signed values to unsigned ones before varint encoding, so small negatives stay
    /// short: -1 is written as 1 and 1 as 2.
    /// </summary>
    private long? _quote_utc_time;
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"quote_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long? quote_utc_time
    {
      get { return _quote_utc_time; }
      set { _quote_utc_time = value; }
    }
    /// <summary>
    /// Required and ZigZag-encoded: a price of -3 goes on the wire as 5, and a price of 0 is still
    /// written because IsRequired is set.
    /// </summary>
    private int _price;
    [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int price
    {
      get { return _price; }
      set { _price = value; }
    }
    /// <summary>
    /// Unsigned, so it uses a plain varint rather than ZigZag; null omits the field.
    /// </summary>
    private ulong? _volume;
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"volume", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public ulong? volume
    {
      get { return _volume; }
      set { _volume = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
      
    [global::ProtoBuf.ProtoContract(Name=@"SessionOhlcIndicator")]
    public enum SessionOhlcIndicator
    {
            [global::ProtoBuf.ProtoEnum(Name=@"OPEN", Value=1)]
      OPEN = 1,
            [global::ProtoBuf.ProtoEnum(Name=@"HIGH", Value=2)]
      HIGH = 2,
            [global::ProtoBuf.ProtoEnum(Name=@"LOW", Value=3)]
      LOW = 3,
            [global::ProtoBuf.ProtoEnum(Name=@"CLOSE", Value=4)]
      CLOSE = 4
    }
    
    /// <summary>
    /// TRADE holds 0, so a Quote whose type is never assigned is serialised as a trade.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"Type")]
    public enum Type
    {
            [global::ProtoBuf.ProtoEnum(Name=@"TRADE", Value=0)]
      TRADE = 0,
            [global::ProtoBuf.ProtoEnum(Name=@"BESTBID", Value=1)]
      BESTBID = 1,
            [global::ProtoBuf.ProtoEnum(Name=@"BESTASK", Value=2)]
      BESTASK = 2,
            [global::ProtoBuf.ProtoEnum(Name=@"BID", Value=3)]
      BID = 3,
            [global::ProtoBuf.ProtoEnum(Name=@"ASK", Value=4)]
      ASK = 4,
            [global::ProtoBuf.ProtoEnum(Name=@"SETTLEMENT", Value=5)]
      SETTLEMENT = 5
    }
    
  }
  
  /// <summary>
  /// Snapshot figures in which every field is optional; each null value is omitted, so a receiver
  /// must treat absence separately from a value of 0.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"MarketSnapshotValues")]
  public class MarketSnapshotValues : global::ProtoBuf.IExtensible
  {
    public MarketSnapshotValues() {}
    
    private int? _open_price;
    [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"open_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? open_price
    {
      get { return _open_price; }
      set { _open_price = value; }
    }
    private int? _high_price;
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"high_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? high_price
    {
      get { return _high_price; }
      set { _high_price = value; }
    }
    private int? _low_price;
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"low_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? low_price
    {
      get { return _low_price; }
      set { _low_price = value; }
    }
    private int? _close_price;
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"close_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? close_price
    {
      get { return _close_price; }
      set { _close_price = value; }
    }
    private int? _yesterday_settlement;
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"yesterday_settlement", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? yesterday_settlement
    {
      get { return _yesterday_settlement; }
      set { _yesterday_settlement = value; }
    }
    /// <summary>
    /// The only unsigned field in this class, hence a TwosComplement varint rather than ZigZag like
    /// the signed price fields around it.
    /// </summary>
    private uint? _total_volume;
    [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"total_volume", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint? total_volume
    {
      get { return _total_volume; }
      set { _total_volume = value; }
    }
    private int? _yesterday_close;
    [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name=@"yesterday_close", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? yesterday_close
    {
      get { return _yesterday_close; }
      set { _yesterday_close = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Request carrying an id, any number of attribute names and an optional flag; an empty name list
  /// writes no tag-2 entries at all.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ReadUserAttributeRequest")]
  public class ReadUserAttributeRequest : global::ProtoBuf.IExtensible
  {
    public ReadUserAttributeRequest() {}
    
    private uint _request_id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_id
    {
      get { return _request_id; }
      set { _request_id = value; }
    }
    private readonly global::System.Collections.Generic.List<string> _attribute_name = new global::System.Collections.Generic.List<string>();
    [global::ProtoBuf.ProtoMember(2, Name=@"attribute_name", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<string> attribute_name
    {
      get { return _attribute_name; }
    }
  
    /// <summary>
    /// Null omits tag 3, so a reader cannot tell an unset flag from a message that never had this
    /// field.
    /// </summary>
    private bool? _is_regexp;
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"is_regexp", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? is_regexp
    {
      get { return _is_regexp; }
      set { _is_regexp = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Result message with a request_id of the same type and tag as the request's, a required code,
  /// repeated attributes and optional text.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ReadUserAttributeResult")]
  public class ReadUserAttributeResult : global::ProtoBuf.IExtensible
  {
    public ReadUserAttributeResult() {}
    
    private uint _request_id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_id
    {
      get { return _request_id; }
      set { _request_id = value; }
    }
    private ReadUserAttributeResult.ResultCode _result_code;
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"result_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public ReadUserAttributeResult.ResultCode result_code
    {
      get { return _result_code; }
      set { _result_code = value; }
    }
    /// <summary>
    /// Getter-only repeated field: fill it with Add, since the list instance cannot be replaced.
    /// </summary>
    private readonly global::System.Collections.Generic.List<UserAttribute> _user_attribute = new global::System.Collections.Generic.List<UserAttribute>();
    [global::ProtoBuf.ProtoMember(3, Name=@"user_attribute", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<UserAttribute> user_attribute
    {
      get { return _user_attribute; }
    }
  
    private string _text_message;
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
      
    /// <summary>
    /// Only SUCCESS and FAILURE exist here, with FAILURE at 101 as in the subscription status
    /// codes.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"ResultCode")]
    public enum ResultCode
    {
            [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            [global::ProtoBuf.ProtoEnum(Name=@"FAILURE", Value=101)]
      FAILURE = 101
    }
    
  }
  
  /// <summary>
  /// Request sending a list of UserAttribute entries under one request_id; with an empty list only
  /// the id is written.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ModifyUserAttributeRequest")]
  public class ModifyUserAttributeRequest : global::ProtoBuf.IExtensible
  {
    public ModifyUserAttributeRequest() {}
    
    private uint _request_id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_id
    {
      get { return _request_id; }
      set { _request_id = value; }
    }
    private readonly global::System.Collections.Generic.List<UserAttribute> _user_attribute = new global::System.Collections.Generic.List<UserAttribute>();
    [global::ProtoBuf.ProtoMember(2, Name=@"user_attribute", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<UserAttribute> user_attribute
    {
      get { return _user_attribute; }
    }
  
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Outcome of a modify request: required id and code, plus optional text that is omitted when
  /// null.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ModifyUserAttributeResult")]
  public class ModifyUserAttributeResult : global::ProtoBuf.IExtensible
  {
    public ModifyUserAttributeResult() {}
    
    private uint _request_id;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_id
    {
      get { return _request_id; }
      set { _request_id = value; }
    }
    private ModifyUserAttributeResult.ResultCode _result_code;
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"result_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public ModifyUserAttributeResult.ResultCode result_code
    {
      get { return _result_code; }
      set { _result_code = value; }
    }
    private string _text_message;
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }
    private global::ProtoBuf.IExtension extensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
      
    /// <summary>
    /// Separate from ReadUserAttributeResult.ResultCode although it has the same members and
    /// numbers, so values of one cannot be assigned to the other without a cast.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"ResultCode")]
    public enum ResultCode
    {
            [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            [global::ProtoBuf.ProtoEnum(Name=@"FAILURE", Value=101)]
      FAILURE = 101
    }
    
  }

}
