// Stand-in for the chat server that TESecurity (005_SolmeVik) logs in to; the real one can't be had here.
using System.Runtime.InteropServices;

namespace ChatServer {
    /// <summary>
    /// The server's own bindings into the diffiedll stand-in (stubs/diffiedll), the same library the
    /// client loads through SolmeVik's Diffie class.
    /// </summary>
    static class NativeDiffie {
        [DllImport("diffiedll.dll")]
        public static extern void ComputeSendKey(byte[] key, byte[] privkey);

        [DllImport("diffiedll.dll")]
        public static extern void GetSecretKey(byte[] key, byte[] extcomp, byte[] privkey);

        [DllImport("diffiedll.dll")]
        public static extern void IEncrypt(byte[] datos, int tam, byte[] key, int tamkey, byte[] result);

        [DllImport("diffiedll.dll")]
        public static extern void IDecrypt(byte[] datos, int tam, byte[] key, int tamkey, byte[] result);
    }
}
