/*
 * SSL socket contract that takes the server and messages as raw byte pointers.
 */
namespace LorraRel
{
	public interface ISSLSocket
	{
		unsafe bool Connect(byte* server, int nBytes, int port);
		void BeginReceive();
		unsafe void BeginSend(byte* message, int nBytes);
		void Close();
	}
}
