/*
 * Helpers for the networking code: a TraceSource for its log output, conversion between dotted
 * IPv4 text and an int whose lowest byte holds the first octet, host lookups that return addresses
 * in that packed form, and a formatter from byte arrays to hex strings.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Text;

namespace SolmeVik {
    public class AuxUtils {
        internal static TraceSource TENet2TraceSource {
            get {
                return TENet2TraceSource_;
            }
        }
        internal static TraceSource TENet2TraceSource_ = new TraceSource("TENet2TraceSource");

        public static string IP2String(int lIP) {
            string sIP = (lIP & 0xFF).ToString();
            for (int i = 0; i < 3; i++) {
                sIP += ".";
                lIP = lIP >> 8;
                sIP += (lIP & 0xFF).ToString();
            }
            return sIP;
        }

        public static int String2IP(string sIP) {
            byte[] parsedIP = System.Net.IPAddress.Parse(sIP).GetAddressBytes();
            // Inverse of IP2String. A last octet of 128 or more sets the sign bit, so such
            // addresses come back as negative ints.
            return parsedIP[0] + (parsedIP[1] << 8) + (parsedIP[2] << 16) + (parsedIP[3] << 24);
        }

        public static int LocalIP(int indexNum) {
            // indexNum selects among the IPv4 addresses the host reports; an out-of-range index
            // throws.
            byte[] parsedIP = Array.FindAll(System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName()), IsIPv4)[indexNum].GetAddressBytes();
            return parsedIP[0] + (parsedIP[1] << 8) + (parsedIP[2] << 16) + (parsedIP[3] << 24);
        }

        public static int ResolveIP(string address) {
            // Takes the first resolved IPv4 address only; with none the index throws.
            byte[] parsedIP = Array.FindAll(System.Net.Dns.GetHostAddresses(address), IsIPv4)[0].GetAddressBytes();
            return parsedIP[0] + (parsedIP[1] << 8) + (parsedIP[2] << 16) + (parsedIP[3] << 24);
        }

        private static bool IsIPv4(IPAddress a) {
            return a.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork;
        }

        public static string Hex2Str(byte[] HexData) {
            StringBuilder sb = new StringBuilder();

            foreach (byte each in HexData) {
                // {0:X} gives uppercase hex with no padding, so 0x0A becomes "A" and is then
                // padded to "0A". An empty array gives an empty string.
                string formattedval = String.Format("{0:X}", each);
                if (formattedval.Length == 1)
                    formattedval = "0" + formattedval;
                sb.Append(formattedval);
            }

            return sb.ToString();
        }
    }
}
