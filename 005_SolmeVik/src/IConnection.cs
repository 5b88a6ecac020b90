/*
 * Defines a connection contract: connect to an address and port, send byte packets, and learn of
 * connection, failure, loss and received packets through events.
 */
namespace SolmeVik
{
	interface IConnection
	{
		// Connection events
		event Connection.Connected evConnected;
        event Connection.ConnectionFailed evConnectionFailed;
        event Connection.ConnectionLost evConnectionLost;
        event Connection.PacketReceived evPacketReceived;

		void connect(string address, ushort port);
		void sendPacket(byte[] data);
		void disconnect();
    void sendLogin(byte[] data, string backupAddress);
    void shutDown(bool raiseLost);
	}
}
