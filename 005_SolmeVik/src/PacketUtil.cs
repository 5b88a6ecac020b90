using System;
using System.Text;
using System.IO;

namespace SolmeVik
{
    public class PacketUtil
    {
        byte[] arr = null;
        /// <summary>
        /// Next read or write position. Each typed call moves it by the size of its value, so calls
        /// must come in the same order as the fields of the message.
        /// </summary>
        public int ptr = 0;

        /// <summary>
        /// Initializes the packet with an array of bytes to be used
        /// as packet data
        /// </summary>
        /// <param name="arr">byte array with data</param>
        public PacketUtil(byte[] arr)
        {
            this.arr = arr;
        }

        /// <summary>
        /// Gets the current position of the internal packet pointer.
        /// This position is the one where the next read or write will take place.
        /// </summary>
        /// <returns>the current pointer's position.</returns>
        public int getCursor()
        {
            return ptr;
        }

        // GENERIC INSERT METHODS
        // ----------------------

        /// <summary>
        /// Inserts a byte in a determined position of the packet, and repositions the cursor
        /// in the following position after the one of the inserted data.
        /// </summary>
        /// <param name="pos">position where to perform the insert.</param>
        /// <param name="b">byte to be inserted.</param>
        public void addByte(int pos, byte b)
        {
            // The positioned overloads move the cursor first, so later calls without a position
            // continue from here.
            ptr = pos;
            addByte(b);
        }

        /// <summary>
        /// Inserts a byte in the current position of the packet.
        /// </summary>
        /// <param name="b">byte to be inserted.</param>
        public void addByte(byte b)
        {
            // The cursor moves past the written byte. Writing past the end of the array throws
            // IndexOutOfRangeException.
            arr[ptr++] = b;
        }

        /// <summary>
        /// Returns a byte from a determined position of the packet,
        /// and repositions the cursor in the following position after
        /// the one of the read data.
        /// </summary>
        /// <param name="pos">position where to perform the read.</param>
        /// <returns>Returns the data read in the desired positions.</returns>
        public byte getByte(int pos)
        {
            ptr = pos;
            return getByte();
        }

        /// <summary>
        /// Returns a byte from the current position of the packet.
        /// </summary>
        /// <returns>Returns the data read in the current position.</returns>
        public byte getByte()
        {
            return arr[ptr++];
        }

        /// <summary>
        /// Inserts a 16-bit integer in a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the inserted data.
        /// </summary>
        /// <param name="pos">position where to perform the insert.</param>
        /// <param name="i">short to be inserted.</param>
        public void addInt(int pos, short i)
        {
            ptr = pos;
            addInt(i);
        }

        /// <summary>
        /// Inserts a 16-bit integer in the current position of the packet.
        /// </summary>
        /// <param name="i">short to be inserted.</param>
        public void addInt(short i)
        {
            // Low byte first, the order getInt expects.
            arr[ptr++] = (byte)(i & 0xFF);
            arr[ptr++] = (byte)((i >> 8) & 0xFF);
        }

        /// <summary>
        /// Returns a 16-bit integer from a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the read data.
        /// </summary>
        /// <param name="pos">position where to perform the read.</param>
        /// <returns>Returns the data read in the desired positions.</returns>
        public short getInt(int pos)
        {
            ptr = pos;
            return getInt();
        }

        /// <summary>
        /// Returns a 16-bit integer from the current position of the packet.
        /// </summary>
        /// <returns>Returns the data read in the current position.</returns>
        public short getInt()
        {
            // Little-endian: low byte first. Bytes 0x34 0x12 give 0x1234; a high byte of 0x80 or
            // more gives a negative short through the cast.
            short i = (short) (arr[ptr] | (arr[ptr + 1] << 8));
            ptr+=2;
            return i;
        }

        /// <summary>
        /// Inserts an array of bytes (byte array or string) in a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the inserted data.
        /// </summary>
        /// <param name="pos">position where to perform the insert.</param>
        /// <param name="sArr">byte array to be inserted.</param>
        public void addBA(int pos, byte[] sArr)
        {
            ptr = pos;
            addBA(sArr);
        }

        /// <summary>
        /// Inserts an array of bytes (byte array or string) in the current position of the packet.
        /// </summary>
        /// <param name="sArr">BA to be inserted.</param>
        public void addBA(byte[] sArr)
        {
            // The array does not grow; the block must fit between the cursor and the end, or
            // Array.Copy throws.
            Array.Copy(sArr, 0, arr, ptr, sArr.Length);

            ptr += sArr.Length;
        }

        /// <summary>
        /// Inserts a 32-bit integer in a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the inserted data.
        /// </summary>
        /// <param name="pos">position where to perform the insert.</param>
        /// <param name="l">integer to be inserted.</param>
        public void addLong(int pos, int l)
        {
            ptr = pos;
            addLong(l);
        }

        /// <summary>
        /// Inserts a 32-bit integer in the current position of the packet.
        /// </summary>
        /// <param name="l">Integer to be inserted.</param>
        public void addLong(int l)
        {
            // Writes the low byte first, matching getLong. The arithmetic shift keeps the sign,
            // but only the low 8 bits of each step are stored, so negatives round-trip.
            for (int i = 0; i < 4; i++)
            {
                arr[ptr++] = (byte)(l & 0xFF);
                l = l >> 8;
            }
        }

        /// <summary>
        /// Returns a 32-bit from a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the read data.
        /// </summary>
        /// <param name="pos">position where to perform the read.</param>
        /// <returns>Returns the data read in the desired positions.</returns>
        public int getLong(int pos)
        {
            ptr = pos;
            return getLong();
        }

        /// <summary>
        /// Returns a 32-bit integer from the current position of the packet.
        /// </summary>
        /// <returns>Returns the data read in the current position.</returns>
        public int getLong()
        {
            // Little-endian: bytes 01 02 03 04 read as 0x04030201. The top byte is shifted into
            // the sign bit, so a high byte of 0x80 or more gives a negative int.
            int i = arr[ptr] | (arr[ptr + 1] << 8) | (arr[ptr + 2] << 16) | (arr[ptr + 3] << 24);
            ptr += 4;
            return i;
        }

        /// <summary>
        /// Inserts a string in the current position of the packet. The string
        /// is ended with a zero ('\0') character, so this can differ in size
        /// from the original string.
        /// </summary>
        /// <param name="str">string to be inserted.</param>
        public void addString(String str)
        {
            // Latin-1 maps each char to one byte; chars above 0xFF cannot be written as they are.
            // A zero char inside the string would end it early when read back.
            addBA(Encoding.GetEncoding("iso-8859-1").GetBytes(str));
            addByte(0);
        }

        /// <summary>
        /// Returns a string from the current position of the packet.
        /// </summary>
        /// <returns>Returns the data read in the current position.</returns>
        public String getString()
        {
            // At or past the end there is nothing to read, so this returns an empty string and
            // leaves the cursor where it is.
            if (ptr >= arr.Length)
            {
                return "";
            }
            // Scratch buffer sized to the whole packet, so it can hold any string that fits; it is
            // trimmed to the real length below.
            byte[] b = new byte[arr.Length];
            int i = 0;
            while (ptr < arr.Length && arr[ptr] != 0)
            {
                b[i++] = arr[ptr++];
            }
            // Steps past the terminating zero. If the string ran to the end of the buffer with no
            // zero, the cursor ends one past the length.
            ptr++;
            Array.Resize(ref b, i);
            return Encoding.GetEncoding("iso-8859-1").GetString(b);
        }

        /// <summary>
        /// Returns a string from a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the read data.
        /// </summary>
        /// <param name="pos">position where to perform the read.</param>
        /// <returns>Returns the data read in the desired positions.</returns>
        public String getString(int pos)
        {
            ptr = pos;
            return getString();
        }

        /// <summary>
        /// Returns a byte array from a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the read data.
        /// </summary>
        /// <param name="pos">position where to perform the read.</param>
        /// <param name="numBytes">number of bytes to be read.</param>
        /// <returns>Returns the data read in the desired positions.</returns>
        public byte[] getBA(int pos, int numBytes)
        {
            ptr = pos;
            return getBA(numBytes);
        }

        /// <summary>
        /// Returns a byte array from the current position of the packet.
        /// </summary>
        /// <param name="numBytes">number of bytes to be read.</param>
        /// <returns>Returns the data read in the current position.</returns>
        public byte[] getBA(int numBytes)
        {
            byte[] d = new byte[numBytes];
            Array.Copy(arr, ptr, d, 0, numBytes);

            ptr += numBytes;
            return d;
        }
        /// <summary>
        /// The remaining bytes to the end of the buffer.
        /// </summary>
        /// <returns>Returns the bytes read in the current position.</returns>
        public byte[] getBA()
        {
            // Everything from the cursor to the end. The cursor finishes at arr.Length.
            int total = arr.Length - ptr;
            byte[] d = new byte[total];
            Array.Copy(arr, ptr, d, 0, total);

            ptr += total;
            return d;
        }

        /// <summary>
        /// Inserts a 64-bit float in a determined position of the packet,
        /// and repositions the cursor in the following position after the
        /// one of the inserted data.
        /// </summary>
        /// <param name="pos">position where to perform the insert.</param>
        /// <param name="d">double to be inserted.</param>
        public void addDouble(int pos, double d)
        {
            ptr = pos;
            addDouble(d);
        }

        /// <summary>
        /// Inserts a 64-bit float in the current position of the packet.
        /// </summary>
        /// <param name="d">double to be inserted.</param>
        public void addDouble(double d)
        {
            // BinaryWriter writes a double as 8 little-endian bytes, so the fixed 8-byte scratch
            // array is filled exactly.
            byte[] tmpArr = new byte[8];
            MemoryStream ms = new MemoryStream(tmpArr);
            BinaryWriter bw = new BinaryWriter(ms);
            bw.Write(d);
            ms.Close();
            addBA(tmpArr);
        }

        /// <summary>
        /// Returns a double from the current position of the packet.
        /// </summary>
        /// <returns>Returns the data read in the current position.</returns>
        public double getDouble()
        {
            // The stream wraps the packet array without copying it, so the read sees the current
            // bytes.
            MemoryStream ms = new MemoryStream(arr);
            BinaryReader br = new BinaryReader(ms);
            // The cursor moves before the read, but the reader already points at the old position,
            // so the 8 bytes come from there.
            ms.Seek(ptr, SeekOrigin.Begin);
            ptr += 8;
            return br.ReadDouble();
        }

        /// <summary>
        /// Inserts a DateTime in the current position of the packet.
        /// </summary>
        /// <param name="d">DateTime to be inserted.</param>

        public void addDate(DateTime d)
        {
            // Stored as an OLE Automation date, a double counting days, with the time of day as
            // the fraction.
            addDouble(d.ToOADate());
        }

        /// <summary>
        /// Returns a DateTime from the current position of the packet.
        /// </summary>
        /// <returns>Returns the data read in the current position.</returns>
        public DateTime getDate()
        {
            // Inverse of addDate; the result is limited to the OLE date precision.
            return DateTime.FromOADate(getDouble());
        }

        // MISCELLANEA
        // -----------

        /// <summary>
        /// Adds an object with "unknown" type in the current position of the packet.
        /// The value must be one of the following types: string, short, integer or byte array.
        /// </summary>
        /// <param name="o">object to be inserted.</param>
        public void addVariant(Object o)
        {
            // A null is written as tag 0 with no payload; getVariant returns null for it.
            if (o == null)
            {
                addByte(0);
                return;
            }
            // The type must match exactly; any other type, such as long or byte, writes nothing,
            // not even a tag.
            if (o.GetType() == typeof(String))
            {
                addByte(1);
                addString((String)o);
            }
            else if (o.GetType() == typeof(short))
            {
                addByte(2);
                addInt((short)o);
            }
            else if (o.GetType() == typeof(int))
            {
                addByte(3);
                addLong((int)o);
            }
            else if (o.GetType() == typeof(byte[]))
            {
                // No length is written for a byte block, so getVariant reads it to the end of the
                // buffer. It has to be the last value in the packet.
                addByte(10);
                addBA((byte[])o);
            }
        }

        /// <summary>
        /// Returns an object with "unknown" type. This deduces the type of the value.
        /// These values must be one of the following types: string, short, integer or byte array.
        /// </summary>
        /// <returns>Object with the value read.</returns>
        public Object getVariant()
        {
            // Tags must match addVariant: 0 null, 1 string, 2 short, 3 int, 10 byte block.
            switch (getByte())
            {
                case 0:
                    return null;
                case 1:
                    return getString();
                case 2:
                    return getInt();
                case 3:
                    return getLong();
                case 10:
                    // Takes every remaining byte, because the block has no length prefix.
                    return getBA();
                // An unknown tag gives null with only the tag byte consumed, so later reads can go
                // out of step.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Returns the byte in the desired position without advancing the cursor
        /// </summary>
        /// <returns>Byte in the desired position.</returns>
        public byte peek(int posicion)
        {
            // Reads by absolute index and leaves ptr unchanged.
            return arr[posicion];
        }

        /// <summary>
        /// Transforms a String to a byte array with the UTF16 encoding.
        /// The original string will be of half the size of the resulting
        /// byte array.
        /// </summary>
        /// <param name="theString">string to be converted.</param>
        /// <returns>Returns the byte array obtained after the conversion.</returns>
        public static byte[] strToByteArray(System.String theString)
        {
            System.Text.Encoding encoding = System.Text.Encoding.Unicode;
            return encoding.GetBytes(theString);
        }

        /// <summary>
        /// Transforms a byte array (with the UTF16 encoding) to a String.
        /// The original byte array will be of double the size of the resulting
        /// string.
        /// </summary>
        /// <param name="ba">byte array to be converted.</param>
        /// <returns>Returns the string obtained after the conversion.</returns>
        public static System.String byteAToString(byte[] ba)
        {
            System.Text.Encoding encoding = System.Text.Encoding.Unicode;
            return encoding.GetString(ba);
        }

        /// <summary>
        /// Latin-1 gives one char for each byte, unlike byteAToString, which reads UTF-16.
        /// </summary>
        public static System.String byteAToString2(byte[] ba)
        {
            System.Text.Encoding encoding = System.Text.Encoding.GetEncoding("iso-8859-1");
            return encoding.GetString(ba);
        }

        /// <summary>
        /// One byte for each char, with no terminating zero, unlike addString.
        /// </summary>
        public static byte[] strToByteArray2(System.String theString)
        {
            System.Text.Encoding encoding = System.Text.Encoding.GetEncoding("iso-8859-1");
            return encoding.GetBytes(theString);
        }
    }
}
