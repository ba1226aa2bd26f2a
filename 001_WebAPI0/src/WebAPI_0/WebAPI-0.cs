/*
 * Defines protobuf-net message contracts for a session protocol: client requests such as Logon,
 * RestoreSession, Logoff, PasswordChange and ObtainDemoCredentials, and the replies and notices
 * the server sends back. ServerMsg is the envelope read from the server. Its login-phase results
 * arrive as single nested messages and its reports as repeated lists. Except RealTimeCollapsing,
 * which only hosts an enum, each class keeps plain backing fields behind properties whose
 * ProtoMember tags and DataFormat values fix the wire layout, so these must not change unless the
 * other side changes too. Every class also implements IExtensible, so fields it does not declare
 * are kept rather than dropped.
 */
namespace WebAPI_0
{
  /// <summary>
  /// Envelope filled from one server frame. None of its fields is marked required, so any mix of
  /// them may be present; readers check each single field for null and each list for entries rather
  /// than assuming one payload per message.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ServerMsg")]
  public class ServerMsg : global::ProtoBuf.IExtensible
  {
    
    /// <summary>
    /// Single-result fields stay null until their tag appears in the input. A null one is left out
    /// when the message is serialized.
    /// </summary>
    private WebAPI_0.LogonResult _logon_result;
    private WebAPI_0.RestoreSessionResult _restore_session_result;
    private WebAPI_0.LoggedOff _logged_off;

    /// <summary>
    /// Field 103 is set through an explicit this reference, which behaves the same as the other
    /// setters.
    /// </summary>
    private WebAPI_0.PasswordChangeResult _password_change_result;
    private WebAPI_0.ObtainDemoCredentialsResult _obtain_demo_credentials_result;

    /// <summary>
    /// Repeated fields are created once and marked readonly, and their properties have no setter.
    /// protobuf-net therefore appends decoded items to these existing lists, and callers add or
    /// clear items instead of replacing a list.
    /// </summary>
    private readonly global::System.Collections.Generic.List<WebAPI_0.UserMessage> _user_message = new global::System.Collections.Generic.List<WebAPI_0.UserMessage>();

    /// <summary>
    /// The report lists use tags 1 to 11, and any tag under 16 fits in a one-byte key. For field 11
    /// with wire type 2 the key is (11 &lt;&lt; 3) | 2 = 90, a single byte.
    /// </summary>
    private readonly global::System.Collections.Generic.List<WebAPI_0.InformationReport> _information_report = new global::System.Collections.Generic.List<WebAPI_0.InformationReport>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.OrderRequestReject> _order_request_reject = new global::System.Collections.Generic.List<WebAPI_0.OrderRequestReject>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.TradeSubscriptionStatus> _trade_subscription_status = new global::System.Collections.Generic.List<WebAPI_0.TradeSubscriptionStatus>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.TradeSnapshotCompletion> _trade_snapshot_completion = new global::System.Collections.Generic.List<WebAPI_0.TradeSnapshotCompletion>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.OrderStatus> _order_status = new global::System.Collections.Generic.List<WebAPI_0.OrderStatus>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.PositionStatus> _position_status = new global::System.Collections.Generic.List<WebAPI_0.PositionStatus>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.CollateralStatus> _collateral_status = new global::System.Collections.Generic.List<WebAPI_0.CollateralStatus>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.MarketDataSubscriptionStatus> _market_data_subscription_status = new global::System.Collections.Generic.List<WebAPI_0.MarketDataSubscriptionStatus>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.RealTimeMarketData> _real_time_market_data = new global::System.Collections.Generic.List<WebAPI_0.RealTimeMarketData>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.ReadUserAttributeResult> _read_user_attribute_result = new global::System.Collections.Generic.List<WebAPI_0.ReadUserAttributeResult>();
    private readonly global::System.Collections.Generic.List<WebAPI_0.ModifyUserAttributeResult> _modify_user_attribute_result = new global::System.Collections.Generic.List<WebAPI_0.ModifyUserAttributeResult>();
  

    /// <summary>
    /// Holds any input fields whose tags this class does not declare, so they are written back out
    /// if the object is serialized again. It stays null until GetExtensionObject is asked to create
    /// it.
    /// </summary>
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// Tags of 100 and up cost two key bytes. Field 100 with wire type 2 gives (100 &lt;&lt; 3) | 2
    /// = 802, which is at least 128 and below 16384, so its varint takes two bytes.
    /// </summary>
    [global::ProtoBuf.ProtoMember(100, IsRequired = false, Name=@"logon_result", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public WebAPI_0.LogonResult logon_result
    {
      get {
          return _logon_result; 
      }
      set {
          _logon_result = value; 
      }
    }
    /// <summary>
    /// Tag 101 is the slot for a RestoreSessionResult. Like the other single results it is absent,
    /// and null, unless the server includes it.
    /// </summary>
    [global::ProtoBuf.ProtoMember(101, IsRequired = false, Name=@"restore_session_result", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public WebAPI_0.RestoreSessionResult restore_session_result
    {
      get {
          return _restore_session_result; 
      }
      set {
          _restore_session_result = value; 
      }
    }
    /// <summary>
    /// Tag 102 carries a LoggedOff notice, which is read the same way as the results around it.
    /// </summary>
    [global::ProtoBuf.ProtoMember(102, IsRequired = false, Name=@"logged_off", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public WebAPI_0.LoggedOff logged_off
    {
      get {
          return _logged_off; 
      }
      set {
          _logged_off = value; 
      }
    }

    [global::ProtoBuf.ProtoMember(103, IsRequired = false, Name=@"password_change_result", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public WebAPI_0.PasswordChangeResult password_change_result
    {
      get {
          return _password_change_result; 
      }
      set { this._password_change_result = value; }
    }
    /// <summary>
    /// Although user_message sits at tag 104 among the single results, it is repeated. Each
    /// occurrence of tag 104 in the input adds one UserMessage to the list, in input order.
    /// </summary>
    [global::ProtoBuf.ProtoMember(104, Name=@"user_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.UserMessage> user_message
    {
      get { return _user_message; }
    }

    /// <summary>
    /// Tag 105 comes after the repeated tag 104, so the order of tag numbers in ServerMsg does not
    /// follow the order of the fields declared here.
    /// </summary>
    [global::ProtoBuf.ProtoMember(105, IsRequired = false, Name=@"obtain_demo_credentials_result", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public WebAPI_0.ObtainDemoCredentialsResult obtain_demo_credentials_result
    {
      get {
          return _obtain_demo_credentials_result; 
      }
      set {
          _obtain_demo_credentials_result = value; 
      }
    }

    /// <summary>
    /// When a repeated tag is absent from the input, its list stays empty and is never null. Each
    /// occurrence adds one element.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name=@"information_report", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.InformationReport> information_report
    {
      get { return _information_report; }
    }

    [global::ProtoBuf.ProtoMember(2, Name=@"order_request_reject", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.OrderRequestReject> order_request_reject
    {
      get { return _order_request_reject; }
    }

    [global::ProtoBuf.ProtoMember(3, Name=@"trade_subscription_status", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.TradeSubscriptionStatus> trade_subscription_status
    {
      get { return _trade_subscription_status; }
    }

    [global::ProtoBuf.ProtoMember(4, Name=@"trade_snapshot_completion", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.TradeSnapshotCompletion> trade_snapshot_completion
    {
      get { return _trade_snapshot_completion; }
    }

    [global::ProtoBuf.ProtoMember(5, Name=@"order_status", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.OrderStatus> order_status
    {
      get { return _order_status; }
    }

    [global::ProtoBuf.ProtoMember(6, Name=@"position_status", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.PositionStatus> position_status
    {
      get { return _position_status; }
    }

    [global::ProtoBuf.ProtoMember(7, Name=@"collateral_status", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.CollateralStatus> collateral_status
    {
      get { return _collateral_status; }
    }

    [global::ProtoBuf.ProtoMember(8, Name=@"market_data_subscription_status", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.MarketDataSubscriptionStatus> market_data_subscription_status
    {
      get { return _market_data_subscription_status; }
    }

    [global::ProtoBuf.ProtoMember(9, Name=@"real_time_market_data", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.RealTimeMarketData> real_time_market_data
    {
      get { return _real_time_market_data; }
    }

    [global::ProtoBuf.ProtoMember(10, Name=@"read_user_attribute_result", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.ReadUserAttributeResult> read_user_attribute_result
    {
      get { return _read_user_attribute_result; }
    }

    [global::ProtoBuf.ProtoMember(11, Name=@"modify_user_attribute_result", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<WebAPI_0.ModifyUserAttributeResult> modify_user_attribute_result
    {
      get { return _modify_user_attribute_result; }
    }

    /// <summary>
    /// Explicit IExtensible implementation that protobuf-net calls to store or read unknown fields.
    /// With createIfMissing false, the shared helper returns the current object, which may be null.
    /// With true, it creates one and stores it through the ref parameter.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Has no fields of its own and serves as a container for the Level enum used by
  /// Logon.collapsing_level. It still keeps unknown fields, like the other classes.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"RealTimeCollapsing")]
  public class RealTimeCollapsing : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// The integer values 0 to 3 are part of the wire contract. For example, a Logon carrying
    /// DOM_BBA sends the varint 2 under tag 8.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"Level")]
    public enum Level
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"NONE", Value=0)]
      NONE = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"DOM", Value=1)]
      DOM = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"DOM_BBA", Value=2)]
      DOM_BBA = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"DOM_BBA_TRADES", Value=3)]
      DOM_BBA_TRADES = 3
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Request that opens a session. user_name, password, client_id and client_version are marked
  /// required, so callers fill them before serializing. The optional strings are left out of the
  /// output when null.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"Logon")]
  public class Logon : global::ProtoBuf.IExtensible
  {
    private string _user_name;
    private string _password;

    private string _one_time_password;
    private string _private_label;
    private string _client_id;
    private string _client_version;
    /// <summary>
    /// Nullable, so there are three states. Null omits tag 7, while both true and false are sent,
    /// which lets a receiver tell an unset choice from an explicit false.
    /// </summary>
    private bool? _drop_concurrent_session;
    /// <summary>
    /// Uses the enum nested in RealTimeCollapsing. Null omits tag 8.
    /// </summary>
    private WebAPI_0.RealTimeCollapsing.Level? _collapsing_level;
    private global::ProtoBuf.IExtension extensionObject;

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"user_name", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string user_name
    {
      get { return _user_name; }
      set { _user_name = value; }
    }
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"password", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string password
    {
      get { return _password; }
      set { _password = value; }
    }

    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"one_time_password", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string one_time_password
    {
      get { return _one_time_password; }
      set { _one_time_password = value; }
    }
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"private_label", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string private_label
    {
      get { return _private_label; }
      set { _private_label = value; }
    }
    [global::ProtoBuf.ProtoMember(5, IsRequired = true, Name=@"client_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string client_id
    {
      get { return _client_id; }
      set { _client_id = value; }
    }
    [global::ProtoBuf.ProtoMember(6, IsRequired = true, Name=@"client_version", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string client_version
    {
      get { return _client_version; }
      set { _client_version = value; }
    }
    [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name=@"drop_concurrent_session", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? drop_concurrent_session
    {
      get { return _drop_concurrent_session; }
      set { _drop_concurrent_session = value; }
    }
    /// <summary>
    /// TwosComplement writes the enum's integer as a plain varint. For example, DOM_BBA_TRADES
    /// becomes the single byte 3 after the key (8 &lt;&lt; 3) | 0 = 64.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name=@"collapsing_level", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public WebAPI_0.RealTimeCollapsing.Level? collapsing_level
    {
      get { return _collapsing_level; }
      set { _collapsing_level = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Server reply to Logon. result_code is always present, while session_token, text_message and
  /// redirect_url are null whenever the server leaves them out.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"LogonResult")]
  public class LogonResult : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// A new instance holds SUCCESS here, because 0 is the enum's zero value. The required flag
    /// means this value is written even when it was never set.
    /// </summary>
    private WebAPI_0.LogonResult.ResultCode _result_code;
    private string _base_time;

    private string _session_token;
    private string _text_message;
    private string _redirect_url;
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// SUCCESS is 0 and the other codes start at 101, with no member at 102. The field is an
    /// int-based enum, so decoded values outside this set can still reach code that switches on it.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"ResultCode")]
    public enum ResultCode
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FAILURE", Value=101)]
      FAILURE = 101,
            
      [global::ProtoBuf.ProtoEnum(Name=@"NO_ONETIME_PASSWORD", Value=103)]
      NO_ONETIME_PASSWORD = 103,
            
      [global::ProtoBuf.ProtoEnum(Name=@"PASSWORD_EXPIRED", Value=104)]
      PASSWORD_EXPIRED = 104,
            
      [global::ProtoBuf.ProtoEnum(Name=@"CONCURRENT_SESSION", Value=105)]
      CONCURRENT_SESSION = 105,
            
      [global::ProtoBuf.ProtoEnum(Name=@"REDIRECTED", Value=106)]
      REDIRECTED = 106
    }

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"result_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public WebAPI_0.LogonResult.ResultCode result_code
    {
      get { return _result_code; }
      set { _result_code = value; }
    }
    /// <summary>
    /// Required, and kept as a string with no parsing done in this class.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"base_time", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string base_time
    {
      get { return _base_time; }
      set { _base_time = value; }
    }

    /// <summary>
    /// Null unless tag 3 is present. It has the same name and type as RestoreSession.session_token.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"session_token", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string session_token
    {
      get { return _session_token; }
      set { _session_token = value; }
    }
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }
    /// <summary>
    /// Optional. It sits beside result code REDIRECTED, but this class does not link the two.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"redirect_url", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string redirect_url
    {
      get { return _redirect_url; }
      set { _redirect_url = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Request carrying only a session token at tag 1, marked required.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"RestoreSession")]
  public class RestoreSession : global::ProtoBuf.IExtensible
  {
    private string _session_token;
    private global::ProtoBuf.IExtension extensionObject;

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"session_token", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string session_token
    {
      get { return _session_token; }
      set { _session_token = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Reply with a required code and a required base_time string. Unlike LogonResult, it carries no
  /// token and no message text.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"RestoreSessionResult")]
  public class RestoreSessionResult : global::ProtoBuf.IExtensible
  {
    private WebAPI_0.RestoreSessionResult.ResultCode _result_code;
    private string _base_time;

    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// Uses the same 0 and 101 numbering as the other ResultCode enums, but 101 here is
    /// UNKNOWN_SESSION rather than FAILURE. Codes from different result types therefore must not be
    /// compared by number.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"ResultCode")]
    public enum ResultCode
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"UNKNOWN_SESSION", Value=101)]
      UNKNOWN_SESSION = 101
    }

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"result_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public WebAPI_0.RestoreSessionResult.ResultCode result_code
    {
      get { return _result_code; }
      set { _result_code = value; }
    }
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"base_time", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string base_time
    {
      get { return _base_time; }
      set { _base_time = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Client request whose only field is optional. With text_message null and no extension fields,
  /// it serializes to an empty body.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"Logoff")]
  public class Logoff : global::ProtoBuf.IExtensible
  {
    private string _text_message;
    private global::ProtoBuf.IExtension extensionObject;

    [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Server notice of a session ending. The reason is required, while the text and redirect target
  /// are optional.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"LoggedOff")]
  public class LoggedOff : global::ProtoBuf.IExtensible
  {
    private WebAPI_0.LoggedOff.LogoffReason _logoff_reason;

    private string _text_message;
    private string _redirect_url;
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// Numbering starts at 1, so on a new LoggedOff the zero value of logoff_reason matches no
    /// named member. Callers set the reason before serializing.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"LogoffReason")]
    public enum LogoffReason
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"BY_REQUEST", Value=1)]
      BY_REQUEST = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"REDIRECTED", Value=2)]
      REDIRECTED = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FORCED", Value=3)]
      FORCED = 3,
            
      [global::ProtoBuf.ProtoEnum(Name=@"REASSIGNED", Value=4)]
      REASSIGNED = 4
    }

    /// <summary>
    /// Enum written as a TwosComplement varint. For example, FORCED is sent as 3 under key (1
    /// &lt;&lt; 3) | 0 = 8.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"logoff_reason", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public WebAPI_0.LoggedOff.LogoffReason logoff_reason
    {
      get { return _logoff_reason; }
      set { _logoff_reason = value; }
    }
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }
    /// <summary>
    /// Tag 3 here, while LogonResult.redirect_url is tag 5. Tags are per message, not shared across
    /// classes.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"redirect_url", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string redirect_url
    {
      get { return _redirect_url; }
      set { _redirect_url = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Both password fields are required and are held as plain strings until serialized.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"PasswordChange")]
  public class PasswordChange : global::ProtoBuf.IExtensible
  {
    private string _old_password;
    private string _new_password;
    private global::ProtoBuf.IExtension extensionObject;

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"old_password", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string old_password
    {
      get { return _old_password; }
      set { _old_password = value; }
    }

    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"new_password", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string new_password
    {
      get { return _new_password; }
      set { _new_password = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Reply whose code is required and whose text is optional. It reaches the client through
  /// ServerMsg tag 103.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"PasswordChangeResult")]
  public class PasswordChangeResult : global::ProtoBuf.IExtensible
  {
    private WebAPI_0.PasswordChangeResult.ResultCode _result_code;
    private string _text_message;
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// A new instance defaults to SUCCESS (0), and any integer can be cast to this enum, not only 0
    /// or 101.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"ResultCode")]
    public enum ResultCode
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FAILURE", Value=101)]
      FAILURE = 101
    }

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"result_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public WebAPI_0.PasswordChangeResult.ResultCode result_code
    {
      get { return _result_code; }
      set { _result_code = value; }
    }
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// Four required strings plus an optional private_label at tag 5. Logon puts its private_label at
  /// tag 4, so the same name maps to different tags in different messages.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ObtainDemoCredentials")]
  public class ObtainDemoCredentials : global::ProtoBuf.IExtensible
  {
    private string _client_id;
    private string _first_name;
    private string _second_name;
    private string _e_mail;
    private string _private_label;
    private global::ProtoBuf.IExtension extensionObject;

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"client_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string client_id
    {
      get { return _client_id; }
      set { _client_id = value; }
    }

    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"first_name", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string first_name
    {
      get { return _first_name; }
      set { _first_name = value; }
    }
    [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"second_name", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string second_name
    {
      get { return _second_name; }
      set { _second_name = value; }
    }
    [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name=@"e_mail", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string e_mail
    {
      get { return _e_mail; }
      set { _e_mail = value; }
    }
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"private_label", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string private_label
    {
      get { return _private_label; }
      set { _private_label = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// user_name and password are optional here, at tags 2 and 3, while Logon requires them at tags 1
  /// and 2. A reply can therefore carry a result code with no credentials, leaving both null.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ObtainDemoCredentialsResult")]
  public class ObtainDemoCredentialsResult : global::ProtoBuf.IExtensible
  {
    private WebAPI_0.ObtainDemoCredentialsResult.ResultCode _result_code;
    private string _user_name;
    private string _password;

    private string _text_message;
    private global::ProtoBuf.IExtension extensionObject;

    [global::ProtoBuf.ProtoContract(Name=@"ResultCode")]
    public enum ResultCode
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS", Value=0)]
      SUCCESS = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FAILURE", Value=101)]
      FAILURE = 101
    }

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"result_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public WebAPI_0.ObtainDemoCredentialsResult.ResultCode result_code
    {
      get { return _result_code; }
      set { _result_code = value; }
    }
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"user_name", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string user_name
    {
      get { return _user_name; }
      set { _user_name = value; }
    }
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"password", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string password
    {
      get { return _password; }
      set { _password = value; }
    }

    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text_message
    {
      get { return _text_message; }
      set { _text_message = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }
  
  /// <summary>
  /// One message added to ServerMsg.user_message. message_type, source and text are required, while
  /// subject and expiration are optional.
  /// </summary>
  [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"UserMessage")]
  public class UserMessage : global::ProtoBuf.IExtensible
  {
    private WebAPI_0.UserMessage.MessageType _message_type;
    private string _source;
    private string _subject;
    private string _text;
    /// <summary>
    /// Nullable: null means tag 5 was absent, as distinct from a sent value of 0.
    /// </summary>
    private long? _expiration_utc_time;
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// Numbering starts at 1, so a new UserMessage holds 0 in message_type, which matches no named
    /// member, until it is set.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"MessageType")]
    public enum MessageType
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"CRITICAL_ERROR", Value=1)]
      CRITICAL_ERROR = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"WARNING", Value=2)]
      WARNING = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"INFO", Value=3)]
      INFO = 3,
            
      [global::ProtoBuf.ProtoEnum(Name=@"LOG", Value=4)]
      LOG = 4
    }

    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"message_type", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public WebAPI_0.UserMessage.MessageType message_type
    {
      get { return _message_type; }
      set { _message_type = value; }
    }
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"source", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string source
    {
      get { return _source; }
      set { _source = value; }
    }
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"subject", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string subject
    {
      get { return _subject; }
      set { _subject = value; }
    }
    [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name=@"text", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string text
    {
      get { return _text; }
      set { _text = value; }
    }
    /// <summary>
    /// ZigZag maps signed values to unsigned ones before varint encoding, so small negatives stay
    /// short. For example, -1 becomes 1, 1 becomes 2 and -2 becomes 3, while a plain varint of -1
    /// would take ten bytes.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"expiration_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long? expiration_utc_time
    {
      get { return _expiration_utc_time; }
      set { _expiration_utc_time = value; }
    }

    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
  }

}
