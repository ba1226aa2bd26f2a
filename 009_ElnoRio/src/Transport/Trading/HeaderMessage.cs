/*
 * Serialization calls Reset with the serializer first, then runs the base Message serialization.
 */
namespace ElnoRio.Transport.Trading
{
	class HeaderMessage : Message
	{
		public HeaderMessage( TypeId typeId, MessageId messageId ) : base( typeId, messageId )
		{
		}

		public override void Serialize( ISerializer serializer )
		{
			Reset( serializer );
			base.Serialize( serializer );
		}
	}
}
