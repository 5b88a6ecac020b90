// Stand-in for the licence-key check GetRealKey (the maker's key service can't be had here).
// It refuses every key: it returns "" and leaves extraInfo at 0. No key passes it.
namespace KeyCheck {
    public static class Licence {
        public static string GetRealKey(int product, string serial, ref int extraInfo) {
            extraInfo = 0;
            return "";
        }
    }
}
