using System;
using System.Linq;
using SolmeVik;
using Xunit;

namespace SolmeVik.Tests
{
    public class PacketUtilTests
    {
        private static byte[] B(params int[] v)
        {
            return v.Select(x => (byte)x).ToArray();
        }

        // ---- fixed-size integers: each case checks the written bytes and the read-back ----

        [Theory]
        [InlineData((short)0x1234, 0x34, 0x12)]
        [InlineData((short)-1, 0xFF, 0xFF)]
        [InlineData(short.MinValue, 0x00, 0x80)]   // high byte >= 0x80 reads back negative
        public void Int_IsTwoBytesLittleEndian(short value, int b0, int b1)
        {
            var buf = new byte[2];
            var w = new PacketUtil(buf);
            w.addInt(value);
            Assert.Equal(B(b0, b1), buf);
            Assert.Equal(2, w.getCursor());

            var r = new PacketUtil(B(b0, b1));
            Assert.Equal(value, r.getInt());
            Assert.Equal(2, r.ptr);
        }

        [Theory]
        [InlineData(0x04030201, 0x01, 0x02, 0x03, 0x04)]
        [InlineData(-2, 0xFE, 0xFF, 0xFF, 0xFF)]
        [InlineData(int.MinValue, 0x00, 0x00, 0x00, 0x80)]
        public void Long_IsFourBytesLittleEndian(int value, int b0, int b1, int b2, int b3)
        {
            var buf = new byte[4];
            var w = new PacketUtil(buf);
            w.addLong(value);
            Assert.Equal(B(b0, b1, b2, b3), buf);
            Assert.Equal(4, w.getCursor());

            var r = new PacketUtil(B(b0, b1, b2, b3));
            Assert.Equal(value, r.getLong());
            Assert.Equal(4, r.ptr);
        }

        // ---- strings: Latin-1, one byte per char, zero-terminated ----

        [Theory]
        [InlineData("AbC", new byte[] { 0x41, 0x62, 0x43, 0x00 })]
        [InlineData("\u00E9\u00FF", new byte[] { 0xE9, 0xFF, 0x00 })]
        [InlineData("", new byte[] { 0x00 })]
        public void String_IsLatin1ZeroTerminated(string value, byte[] encoded)
        {
            var buf = new byte[encoded.Length];
            var w = new PacketUtil(buf);
            w.addString(value);
            Assert.Equal(encoded, buf);
            Assert.Equal(encoded.Length, w.getCursor());

            var r = new PacketUtil(encoded);
            Assert.Equal(value, r.getString());
            Assert.Equal(encoded.Length, r.ptr);
        }

        [Fact]
        public void String_CharAboveLatin1_IsWrittenAsQuestionMark()
        {
            var buf = new byte[2];
            new PacketUtil(buf).addString("\u20AC");
            Assert.Equal(B('?', 0), buf);
        }

        [Fact]
        public void GetString_Boundaries()
        {
            // Consecutive strings; getString(pos) moves the cursor first.
            var p = new PacketUtil(B('a', 'b', 0, 'c', 0, 'x', 'y'));
            Assert.Equal("ab", p.getString());
            Assert.Equal("c", p.getString());
            Assert.Equal(5, p.ptr);
            Assert.Equal("c", p.getString(3));

            // No terminator: reads to the end, cursor ends one past the length.
            p.ptr = 5;
            Assert.Equal("xy", p.getString());
            Assert.Equal(8, p.ptr);

            // At or past the end: empty string, cursor unchanged.
            Assert.Equal("", p.getString());
            Assert.Equal(8, p.ptr);
        }

        // ---- raw bytes ----

        [Fact]
        public void ByteArrays_AreRawWithoutLengthOrTerminator()
        {
            var buf = new byte[6];
            var w = new PacketUtil(buf);
            w.addByte(0x11);
            w.addBA(B(0xAA, 0xBB));
            Assert.Equal(B(0x11, 0xAA, 0xBB, 0, 0, 0), buf);
            Assert.Equal(3, w.getCursor());

            // The array does not grow.
            Assert.ThrowsAny<ArgumentException>(() => w.addBA(new byte[4]));
            w.ptr = 6;
            Assert.Throws<IndexOutOfRangeException>(() => w.addByte(1));

            var r = new PacketUtil(B(1, 2, 3, 4, 5, 6));
            Assert.Equal(1, r.getByte());
            Assert.Equal(B(2, 3), r.getBA(2));
            Assert.Equal(3, r.ptr);
            Assert.Equal(6, r.peek(5));
            Assert.Equal(3, r.ptr);                    // peek does not move the cursor
            Assert.Equal(B(4, 5, 6), r.getBA());       // the rest
            Assert.Equal(6, r.ptr);
            Assert.Equal(B(5), r.getBA(4, 1));
            Assert.Equal(5, r.ptr);
            Assert.Equal(4, r.getByte(3));
            Assert.Equal(4, r.ptr);
        }

        [Fact]
        public void PositionedOverloads_MoveCursorThenWrite()
        {
            var buf = new byte[16];
            var p = new PacketUtil(buf);
            p.addDouble(8, 1.0);
            Assert.Equal(16, p.ptr);
            p.addLong(4, 0x44332211);
            p.addInt(2, 0x2211);
            p.addBA(1, B(0xBA));
            p.addByte(0, 0x7F);
            Assert.Equal(1, p.ptr);
            Assert.Equal(B(0x7F, 0xBA, 0x11, 0x22, 0x11, 0x22, 0x33, 0x44, 0, 0, 0, 0, 0, 0, 0xF0, 0x3F), buf);

            Assert.Equal(0x44332211, p.getLong(4));
            Assert.Equal(8, p.ptr);
            Assert.Equal(0x2211, p.getInt(2));
            Assert.Equal(4, p.ptr);
        }

        // ---- doubles and dates: 8-byte little-endian IEEE double ----

        [Fact]
        public void Double_IsEightBytesLittleEndian()
        {
            var buf = new byte[10];
            var w = new PacketUtil(buf);
            w.ptr = 1;
            w.addDouble(-2.5);
            Assert.Equal(9, w.getCursor());
            Assert.Equal(B(0, 0, 0, 0, 0, 0, 0, 0x04, 0xC0, 0), buf);

            var r = new PacketUtil(buf);
            r.ptr = 1;
            Assert.Equal(-2.5, r.getDouble());
            Assert.Equal(9, r.ptr);
        }

        [Fact]
        public void Date_IsOleAutomationDouble()
        {
            var date = new DateTime(2024, 2, 29, 13, 45, 30, 250);
            var buf = new byte[8];
            new PacketUtil(buf).addDate(date);
            Assert.Equal(BitConverter.GetBytes(date.ToOADate()), buf);

            var r = new PacketUtil(buf);
            Assert.Equal(date, r.getDate());
            Assert.Equal(8, r.ptr);
        }

        // ---- variants: tag byte, then the value as the typed call writes it ----

        [Theory]
        [InlineData(null, new byte[] { 0 })]
        [InlineData("ab", new byte[] { 1, 0x61, 0x62, 0 })]
        [InlineData((short)-2, new byte[] { 2, 0xFE, 0xFF })]
        [InlineData(0x01020304, new byte[] { 3, 4, 3, 2, 1 })]
        [InlineData(new byte[] { 9, 8 }, new byte[] { 10, 9, 8 })]
        public void Variant_TagThenValue(object value, byte[] encoded)
        {
            var buf = new byte[encoded.Length];
            var w = new PacketUtil(buf);
            w.addVariant(value);
            Assert.Equal(encoded, buf);
            Assert.Equal(encoded.Length, w.getCursor());

            var r = new PacketUtil(encoded);
            object read = r.getVariant();
            Assert.Equal(value, read);
            Assert.Equal(value?.GetType(), read?.GetType());
            Assert.Equal(encoded.Length, r.ptr);
        }

        [Fact]
        public void Variant_EdgeCases()
        {
            // Unsupported types write nothing, not even a tag.
            var w = new PacketUtil(new byte[4]);
            w.addVariant(5L);
            w.addVariant((byte)5);
            Assert.Equal(0, w.getCursor());

            // Tag 10 has no length: it takes everything to the end of the buffer.
            var r = new PacketUtil(B(10, 1, 2, 3, 0, 5));
            Assert.Equal(B(1, 2, 3, 0, 5), r.getVariant());
            Assert.Equal(6, r.ptr);

            // Unknown tag: null, only the tag byte consumed.
            r = new PacketUtil(B(99, 1, 2));
            Assert.Null(r.getVariant());
            Assert.Equal(1, r.ptr);
        }

        // ---- AuxUtils ----

        [Theory]
        [InlineData(0x0100007F, "127.0.0.1")]
        [InlineData(0x0A00A8C0, "192.168.0.10")]
        [InlineData(-1, "255.255.255.255")]       // first octet is the low byte
        [InlineData(0, "0.0.0.0")]
        public void IP_StringAndIntConvertBothWays(int ip, string text)
        {
            Assert.Equal(text, AuxUtils.IP2String(ip));
            Assert.Equal(ip, AuxUtils.String2IP(text));
        }

        [Fact]
        public void String2IP_RejectsNonAddress()
        {
            Assert.Throws<FormatException>(() => AuxUtils.String2IP("not.an.ip"));
        }

        [Theory]
        [InlineData(new byte[0], "")]
        [InlineData(new byte[] { 0x0A, 0xFF, 0x00, 0x10 }, "0AFF0010")]
        public void Hex2Str_TwoUpperCaseDigitsPerByte(byte[] data, string hex)
        {
            Assert.Equal(hex, AuxUtils.Hex2Str(data));
        }
    }
}
