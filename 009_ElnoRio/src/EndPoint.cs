using System;
using System.Globalization;

namespace ElnoRio
{
   public class EndPoint
   {  
      public string Host { get; private set; }
      public int    Port { get; private set; }
      public bool   IsSecure { get; private set; }

      public EndPoint(string host, int port, bool isSecure)
      {
         Host = host.EndsWith(ICEBERG) ? host : host+ICEBERG;
         Port = port;
         IsSecure = isSecure;
      }

      public EndPoint(string delimited)
      {
          if (String.IsNullOrEmpty(delimited))
          {
              return;
          }
         var segments = delimited.Split(';');
         var pieces = segments[0].Split(':');
         Host = pieces[0].EndsWith(ICEBERG) ? pieces[0] : pieces[0]+ICEBERG;
         Port = Convert.ToInt32(pieces[1], Format.CultureInfo);
         _initialize(segments.Length == 2 ? segments[1]: String.Empty);
      }

      public override string ToString()
      {
         var suffix = IsSecure ? ";SSL" : String.Empty;
         return Host + ":" + Port + suffix;
      }

      void _initialize(string suffix)
      {
         var culture = Format.CultureInfo;
         IsSecure = String.Compare(suffix, SSL, true, culture) == 0;
      }

      const string ICEBERG = ".trading-hosts.example";
      const string SSL = "SSL";
   }
}
