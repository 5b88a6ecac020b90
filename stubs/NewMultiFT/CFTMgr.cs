// Stand-in for NewMultiFT, the file-transfer component NorviTro drives (outside code that can't be had here).
// Only the members NorviTro calls.
using System;

namespace NewMultiFT {
    public interface _CFTMgr {
        void Init(string localIP, short localPort, string tunnelIP, short tunnelPort, short maxTransfers);
        byte[] GetRandomKey();
        CFileTransfer SendFile(string path, string remoteIP, short port, string tunnelID, Array key);
        CFileTransfer RcvFile(string path, int size, string remoteIP, short port, string tunnelID, Array key);
    }

    public delegate void DoneEventHandler();

    public class CFTMgr : _CFTMgr {
        private static readonly System.Security.Cryptography.RandomNumberGenerator rng = System.Security.Cryptography.RandomNumberGenerator.Create();

        public void Init(string localIP, short localPort, string tunnelIP, short tunnelPort, short maxTransfers) {
        }

        public byte[] GetRandomKey() {
            byte[] key = new byte[16];
            rng.GetBytes(key);
            return key;
        }

        public CFileTransfer SendFile(string path, string remoteIP, short port, string tunnelID, Array key) {
            throw new NotImplementedException();
        }

        public CFileTransfer RcvFile(string path, int size, string remoteIP, short port, string tunnelID, Array key) {
            throw new NotImplementedException();
        }
    }

    public class CFileTransfer {
        public event DoneEventHandler Done;
        public int Progress { get; private set; }
        public void Cancel() {
        }
    }
}
