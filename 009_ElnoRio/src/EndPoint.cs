/*
 * Represents a host, port and SSL flag, parsed from text of the form host:port or host:port;SSL
 * and printed back in that form by ToString.
 */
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
         Host = _host(host);
         Port = port;
         IsSecure = isSecure;
      }

      /// <summary>
      /// Example: "prod:26601;SSL" gives port 26601 and IsSecure true; "prod:26602" gives IsSecure
      /// false. Null or empty leaves Host null and Port 0, and text without a colon throws while
      /// reading the port.
      /// </summary>
      public EndPoint(string delimited)
      {
          if (String.IsNullOrEmpty(delimited))
          {
              return;
          }
         var segments = delimited.Split(';');
         var pieces = segments[0].Split(':');
         Host = _host(pieces[0]);
         Port = Convert.ToInt32(pieces[1], Format.CultureInfo);
         _initialize(segments.Length == 2 ? segments[1]: String.Empty);
      }

      public override string ToString()
      {
         var suffix = IsSecure ? ";SSL" : String.Empty;
         return Host + ":" + Port + suffix;
      }

      /// <summary>
      /// Short host names get the domain suffix; localhost and IP addresses are used as they are.
      /// </summary>
      static string _host(string host)
      {
         System.Net.IPAddress address;
         if (host.EndsWith(ICEBERG) || host == "localhost" || System.Net.IPAddress.TryParse(host, out address)) return host;
         return host + ICEBERG;
      }

      /// <summary>
      /// Any suffix other than SSL, compared ignoring case, leaves the endpoint insecure, and so
      /// does a third segment, since only two segments pass one on.
      /// </summary>
      void _initialize(string suffix)
      {
         var culture = Format.CultureInfo;
         IsSecure = String.Compare(suffix, SSL, true, culture) == 0;
      }

      const string ICEBERG = ".trading-hosts.example";
      const string SSL = "SSL";
   }
}
