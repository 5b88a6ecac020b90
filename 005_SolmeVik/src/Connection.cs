/*
 * Delegate signatures for the events C2SConnection raises on connect, failed connect, received
 * packet and lost connection.
 */
namespace SolmeVik {
    class Connection {

        public delegate void Connected(ushort udpPort);
        public delegate void ConnectionFailed();
        public delegate void PacketReceived(byte[] data);
        public delegate void ConnectionLost();

    }
}
