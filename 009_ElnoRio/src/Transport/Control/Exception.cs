/*
 * Control-channel exception message carrying a text. One read from a serializer came from the
 * server and reports CanRetry false; one built without arguments reports CanRetry true.
 */
using System;
using System.Text;
using ElnoRio.Transport;

namespace ElnoRio.Transport.Control
{    
   class Exception : Message, IException
   {
      bool _fromServer;
      public bool CanRetry{ get { return !_fromServer; } }

      string _message;
      public string Message{ get { return _message; } }

      public Exception(ISerializer serializer) : this()
      {
         _fromServer = true;
         serializer.Offset += 4; // skip over message Length
         serializer.Deserialize(out _message);
      }

      public Exception() : 
         base(TypeId.exception)
      {}

      /// <summary>
      /// Gives just "Exception" when the text is null or empty.
      /// </summary>
      public override string ToString()
      {
         var text = new StringBuilder("Exception", 64);
         if (!String.IsNullOrEmpty(Message)) text.Append("(").Append(Message).Append(")");
         return text.ToString();
      }
   }
}
