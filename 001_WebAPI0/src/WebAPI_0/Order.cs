/*
 * Protocol-buffer message for a single order, mapped by protobuf-net attributes onto 24 numbered
 * fields plus five nested enums for type, duration, side, execution instructions and trailing peg.
 * Fields marked IsRequired are written even when they hold default values. Nullable fields are
 * written only when set, and the two lists only when non-empty. Signed integers use ZigZag
 * encoding so negative values stay short, while unsigned ones and enums use plain varints. Fields
 * read from the wire that this class does not map are kept in an extension object, so they survive
 * a read and rewrite.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;
// Generated class

namespace WebAPI_0
{
	[global::System.Serializable, ProtoContract(Name=@"Order")]
  public class Order : global::ProtoBuf.IExtensible
  {
    public Order() {}
    
    private int _account_id;
    /// <summary>
    /// ZigZag maps a signed n to (n &lt;&lt; 1) ^ (n &gt;&gt; 31), so -1 becomes 1 and -3 becomes
    /// 5, each one varint byte. Without it, a negative int would be sign-extended into a ten-byte
    /// varint.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int account_id
    {
      get { return _account_id; }
      set { _account_id = value; }
    }
  
    /// <summary>
    /// Required with ZigZag, so even 0 is written, and a long of either sign stays compact: -64
    /// encodes as 127 in a single byte.
    /// </summary>
    private long _when_utc_time;
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"when_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long when_utc_time
    {
      get { return _when_utc_time; }
      set { _when_utc_time = value; }
    }
  
    private uint _contract_id;
    /// <summary>
    /// Unsigned, so a plain varint (TwosComplement) is already compact; for example, 300 goes out
    /// as the two bytes 0xAC 0x02.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint contract_id
    {
      get { return _contract_id; }
      set { _contract_id = value; }
    }
  
    private string _cl_order_id;
    /// <summary>
    /// A string field is written as a length-prefixed UTF-8 value under tag 4.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name=@"cl_order_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public string cl_order_id
    {
      get { return _cl_order_id; }
      set { _cl_order_id = value; }
    }
  
    private Order.OrderType _order_type;
    /// <summary>
    /// OrderType, like the other enums here, has no member with value 0, yet 0 is what a new Order
    /// holds until order_type is assigned. The enum is sent as the varint of its numeric value, not
    /// its name.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = true, Name=@"order_type", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public Order.OrderType order_type
    {
      get { return _order_type; }
      set { _order_type = value; }
    }
    /// <summary>
    /// Get-only and created with the instance, so it is never null; callers add to it or clear it
    /// rather than replace it. Each entry goes out as its own tag-6 varint because the member is
    /// not packed. Order and duplicates are kept, and an empty list adds nothing to the message.
    /// </summary>
    private readonly global::System.Collections.Generic.List<Order.ExecInstruction> _exec_instruction = new global::System.Collections.Generic.List<Order.ExecInstruction>();
    [global::ProtoBuf.ProtoMember(6, Name=@"exec_instruction", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public global::System.Collections.Generic.List<Order.ExecInstruction> exec_instruction
    {
      get { return _exec_instruction; }
    }
  
    private Order.Duration _duration;
    /// <summary>
    /// Required, so a Duration value is written even when it is the unassigned 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = true, Name=@"duration", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public Order.Duration duration
    {
      get { return _duration; }
      set { _duration = value; }
    }
  
    private long? _good_thru_date;
    /// <summary>
    /// Optional, so null omits tag 8. good_thru_utc_time under tag 24 is a separate field, and this
    /// class derives neither from the other.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name=@"good_thru_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long? good_thru_date
    {
      get { return _good_thru_date; }
      set { _good_thru_date = value; }
    }
  
    private Order.Side _side;
    [global::ProtoBuf.ProtoMember(9, IsRequired = true, Name=@"side", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public Order.Side side
    {
      get { return _side; }
      set { _side = value; }
    }
  
    private int? _limit_price;
    /// <summary>
    /// Prices are signed and ZigZag-encoded, so a negative price such as -2 costs one byte (encoded
    /// as 3) instead of ten; null omits the field.
    /// </summary>
    [global::ProtoBuf.ProtoMember(10, IsRequired = false, Name=@"limit_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? limit_price
    {
      get { return _limit_price; }
      set { _limit_price = value; }
    }
  
    private int? _stop_price;
    /// <summary>
    /// Same optional ZigZag scheme as limit_price, under tag 11; the two prices are independent
    /// here.
    /// </summary>
    [global::ProtoBuf.ProtoMember(11, IsRequired = false, Name=@"stop_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? stop_price
    {
      get { return _stop_price; }
      set { _stop_price = value; }
    }
  
    private uint _qty;
    /// <summary>
    /// Required unsigned quantity; a value of 0 is still written because IsRequired forces output
    /// of defaults.
    /// </summary>
    [global::ProtoBuf.ProtoMember(12, IsRequired = true, Name=@"qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint qty
    {
      get { return _qty; }
      set { _qty = value; }
    }
  
    private uint? _visible_qty;
    /// <summary>
    /// visible_qty and min_visible_qty are independent optional fields; no relation between them,
    /// or to qty, is checked in this class.
    /// </summary>
    [global::ProtoBuf.ProtoMember(13, IsRequired = false, Name=@"visible_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint? visible_qty
    {
      get { return _visible_qty; }
      set { _visible_qty = value; }
    }
  
    private uint? _min_visible_qty;
    [global::ProtoBuf.ProtoMember(14, IsRequired = false, Name=@"min_visible_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint? min_visible_qty
    {
      get { return _min_visible_qty; }
      set { _min_visible_qty = value; }
    }
  
    private bool _is_manual;
    /// <summary>
    /// A required bool is written even when false, so the receiver always sees an explicit value.
    /// By contrast, is_close and is_aggressive below are omitted when null.
    /// </summary>
    [global::ProtoBuf.ProtoMember(15, IsRequired = true, Name=@"is_manual", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool is_manual
    {
      get { return _is_manual; }
      set { _is_manual = value; }
    }
  
    private bool? _is_close;
    [global::ProtoBuf.ProtoMember(16, IsRequired = false, Name=@"is_close", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? is_close
    {
      get { return _is_close; }
      set { _is_close = value; }
    }
  
    private bool? _is_aggressive;
    [global::ProtoBuf.ProtoMember(17, IsRequired = false, Name=@"is_aggressive", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool? is_aggressive
    {
      get { return _is_aggressive; }
      set { _is_aggressive = value; }
    }
  
    private int? _trail_offset;
    /// <summary>
    /// Signed and ZigZag-encoded, so an offset can be negative without costing a ten-byte varint;
    /// null omits tag 18.
    /// </summary>
    [global::ProtoBuf.ProtoMember(18, IsRequired = false, Name=@"trail_offset", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int? trail_offset
    {
      get { return _trail_offset; }
      set { _trail_offset = value; }
    }
  
    private Order.TrailingPeg? _trailing_peg;
    /// <summary>
    /// Nullable enum: null omits tag 19, and otherwise the member's numeric value (1 to 3) is sent.
    /// </summary>
    [global::ProtoBuf.ProtoMember(19, IsRequired = false, Name=@"trailing_peg", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public Order.TrailingPeg? trailing_peg
    {
      get { return _trailing_peg; }
      set { _trailing_peg = value; }
    }
  
    private uint? _trigger_qty;
    [global::ProtoBuf.ProtoMember(20, IsRequired = false, Name=@"trigger_qty", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint? trigger_qty
    {
      get { return _trigger_qty; }
      set { _trigger_qty = value; }
    }
  
    /// <summary>
    /// Optional timestamps under tags 21 and 22 use the same ZigZag long encoding as when_utc_time
    /// and are left out when null.
    /// </summary>
    private long? _activation_utc_time;
    [global::ProtoBuf.ProtoMember(21, IsRequired = false, Name=@"activation_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long? activation_utc_time
    {
      get { return _activation_utc_time; }
      set { _activation_utc_time = value; }
    }
  
    private long? _suspension_utc_time;
    [global::ProtoBuf.ProtoMember(22, IsRequired = false, Name=@"suspension_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long? suspension_utc_time
    {
      get { return _suspension_utc_time; }
      set { _suspension_utc_time = value; }
    }
    /// <summary>
    /// Get-only list of nested UserAttribute messages, each written as its own length-delimited
    /// tag-23 entry; an empty list writes nothing.
    /// </summary>
    private readonly global::System.Collections.Generic.List<UserAttribute> _user_attribute = new global::System.Collections.Generic.List<UserAttribute>();
    [global::ProtoBuf.ProtoMember(23, Name=@"user_attribute", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public global::System.Collections.Generic.List<UserAttribute> user_attribute
    {
      get { return _user_attribute; }
    }
  
    private long? _good_thru_utc_time;
    [global::ProtoBuf.ProtoMember(24, IsRequired = false, Name=@"good_thru_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long? good_thru_utc_time
    {
      get { return _good_thru_utc_time; }
      set { _good_thru_utc_time = value; }
    }
    /// <summary>
    /// Holds fields read from the wire whose tag numbers this class does not map, so they can be
    /// written back out; it starts null and is created lazily.
    /// </summary>
    private global::ProtoBuf.IExtension extensionObject;

    /// <summary>
    /// Explicit IExtensible implementation, reachable only through the interface. The protobuf-net
    /// helper creates the extension store on the first call that passes createIfMissing = true, and
    /// otherwise returns the current one, which may still be null.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    /// <summary>
    /// Numbered from 1 with no zero member. The number after Value is what crosses the wire, so
    /// renumbering a member changes what existing peers decode.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"Duration")]
    public enum Duration
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"DAY", Value=1)]
      DAY = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"GTC", Value=2)]
      GTC = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"GTD", Value=3)]
      GTD = 3,
            
      [global::ProtoBuf.ProtoEnum(Name=@"GTT", Value=4)]
      GTT = 4,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FAK", Value=5)]
      FAK = 5,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FOK", Value=6)]
      FOK = 6,
            
      [global::ProtoBuf.ProtoEnum(Name=@"ATO", Value=7)]
      ATO = 7,
            
      [global::ProtoBuf.ProtoEnum(Name=@"ATC", Value=8)]
      ATC = 8
    }
  
    /// <summary>
    /// Repeated through exec_instruction, so one order can carry several of these values at once.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"ExecInstruction")]
    public enum ExecInstruction
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"AON", Value=1)]
      AON = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"ICEBERG", Value=2)]
      ICEBERG = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"QT", Value=3)]
      QT = 3,
            
      [global::ProtoBuf.ProtoEnum(Name=@"TRAIL", Value=4)]
      TRAIL = 4,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FUNARI", Value=5)]
      FUNARI = 5,
            
      [global::ProtoBuf.ProtoEnum(Name=@"MIT", Value=6)]
      MIT = 6,
            
      [global::ProtoBuf.ProtoEnum(Name=@"MLM", Value=7)]
      MLM = 7
    }
  
    /// <summary>
    /// Held in the required order_type field, so one of these numbers (or an unassigned 0) is
    /// always written.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"OrderType")]
    public enum OrderType
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"MKT", Value=1)]
      MKT = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"LMT", Value=2)]
      LMT = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"STP", Value=3)]
      STP = 3,
            
      [global::ProtoBuf.ProtoEnum(Name=@"STL", Value=4)]
      STL = 4
    }
  
    /// <summary>
    /// Only two members; any other numeric value, including the 0 of a fresh Order, names no side.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"Side")]
    public enum Side
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"BUY", Value=1)]
      BUY = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"SELL", Value=2)]
      SELL = 2
    }
  
    /// <summary>
    /// Used only through the nullable trailing_peg field, so the absence of a peg is expressed as
    /// null rather than as a zero member.
    /// </summary>
    [global::System.Serializable, global::ProtoBuf.ProtoContract(Name=@"TrailingPeg")]
    public enum TrailingPeg
    {
            
      [global::ProtoBuf.ProtoEnum(Name=@"BESTBID", Value=1)]
      BESTBID = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"BESTASK", Value=2)]
      BESTASK = 2,
            
      [global::ProtoBuf.ProtoEnum(Name=@"LASTTRADE", Value=3)]
      LASTTRADE = 3
    }
  
  }

}
