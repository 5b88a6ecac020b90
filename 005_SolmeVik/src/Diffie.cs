/*
 * Declares entry points in the native diffiedll.dll. The library is loaded, and each function
 * bound by name, on first call, so a missing library or export throws only then. Apart from the
 * sizes passed to IEncrypt and IDecrypt, no lengths cross the boundary, so callers must allocate
 * each byte array at the size the native side expects. The string is marshalled as ANSI text.
 */
using System.Runtime.InteropServices;

namespace SolmeVik {
    class Diffie {
        [DllImport("diffiedll.dll")]
        public static extern void GetRandomPrivateKey(byte[] barr);

        [DllImport("diffiedll.dll")]
        public static extern void GetPublicKey(byte[] barr);

        [DllImport("diffiedll.dll")]
        public static extern void GetSecretKey(byte[] key, byte[] extcomp, byte[] privkey);

        [DllImport("diffiedll.dll")]
        public static extern void ComputeSendKey(byte[] key, byte[] privkey);

        [DllImport("diffiedll.dll")]
        public static extern int CompareKeys(byte[] key1, byte[] key2);

        [DllImport("diffiedll.dll")]
        public static extern void IEncrypt(byte[] datos, int tam, byte[] key, int tamkey, byte[] result);

        [DllImport("diffiedll.dll")]
        public static extern void IDecrypt(byte[] datos, int tam, byte[] key, int tamkey, byte[] result);

        [DllImport("diffiedll.dll")]
        public static extern void InitializeLib();

        [DllImport("diffiedll.dll")]
        public static extern void String2Hex(string lpScr, byte[] result);
    }
}
