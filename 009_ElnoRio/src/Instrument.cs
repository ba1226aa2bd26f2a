/*
 * Wraps a transport-level instrument definition as the public IInstrument. Most properties read
 * straight through to the held DefInstrument, while Currency, Exchange and TickSize are built once
 * when the object is created. The MakePrice overloads build Price values from the instrument's
 * tick size and precision. InstrumentError carries only the symbol of an instrument that failed.
 */
using System;
using ElnoRio.Transport.Control;

namespace ElnoRio
{
   /// <summary>
   /// Represents the known instrument state.
   /// </summary>
   public class Instrument : ElnoRio.IInstrument
   {
      public InstrumentId Id { get { return _impl.Id; } }
      public string Symbol { get { return _impl.Symbol; } }
      public string ProductCode { get { return _impl.ProductCode; } }
      public string Description { get { return _impl.Description; } }
      public uint Precision { get { return _impl.Precision; } }
      public ulong PointValue { get { return _impl.PointValue; } }
      public uint PriceFormat { get { return _impl.PriceFormat; } }
      public InstrumentTypes InstrumentType { get { return _impl.Type; } }
      /// <summary>
      /// Active is true only when the definition's Status is exactly 0; any other status counts as
      /// inactive.
      /// </summary>
      public bool Active { get { return _impl.Status == 0; } }

      public Currency Currency { get; private set; }
      public Exchange Exchange { get; private set; }

      public Price TickSize { get; private set; }

      /// <summary>
      /// Free slot for the caller; nothing in this class reads or writes it.
      /// </summary>
      public object State { get; set; }

      internal Instrument(DefInstrument impl)
      {
         this.Currency = new Currency(impl.CurrencyId);
         this.Exchange=new Exchange(impl.Exchange);
         // The definition's tick size is cast to int and paired with the instrument's own
         // precision; every MakePrice overload builds from this value.
         TickSize = new Price(impl.Precision,(int)impl.TickSize);
         _impl = impl;
      }

      public override string ToString() { return this.Symbol; }

      /// <summary>
      /// Returns a Price carrying only the tick precision, with no value given.
      /// </summary>
      public Price MakePrice() { return new Price(this.TickSize.Precision); }
      public Price MakePrice(double value) { return new Price(value,this.TickSize); }
      public Price MakePrice(double value, MidpointRounding midpointRounding)
      {
         return new Price(value,this.TickSize,midpointRounding);
      }
      public Price MakePrice(decimal value) { return new Price(value,this.TickSize); }
      public Price MakePrice(decimal value, MidpointRounding midpointRounding)
      {
         return new Price(value,this.TickSize,midpointRounding);
      }

      DefInstrument _impl;
   }

   /// <summary>
   /// Represents an error in the underlying instrument.
   /// </summary>
   public class InstrumentError
   {
      public string Symbol { get; private set; }

      public override string ToString() { return "InstrumentError(" + this.Symbol + ")"; }

      internal InstrumentError(string symbol) { this.Symbol = symbol; }
   }
}
