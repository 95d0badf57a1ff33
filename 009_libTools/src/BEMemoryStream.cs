using System;
using System.IO;
using System.Text;

namespace libTools
{
    /// <summary>
    /// A MemoryStream that reads and writes numbers in big-endian (network) order, booleans as
    /// one byte, strings as a length prefix followed by the bytes in Encoding, times as time_t
    /// (4 bytes) and MACs as 6 bytes. A read past the end throws EndOfStreamException.
    /// </summary>
    public class BEMemoryStream : MemoryStream
    {
        public enum ReadBooleanModes
        {
            /// <summary>
            /// One byte, non-zero is true (byte order does not change a single byte).
            /// </summary>
            BE
        }

        /// <summary>
        /// Used by the string reads and writes; UTF-8 unless set.
        /// </summary>
        public Encoding Encoding = Encoding.UTF8;

        public BEMemoryStream() { }
        public BEMemoryStream(byte[] buffer) : base(buffer) { }
        public BEMemoryStream(byte[] buffer, int index, int count) : base(buffer, index, count) { }

        #region read

        private byte[] readExactly(int count)
        {
            byte[] data = new byte[count];
            int done = 0;
            while (done < count)
            {
                int n = Read(data, done, count - done);
                if (n <= 0) throw new EndOfStreamException();
                done += n;
            }
            return data;
        }

        private ulong readBE(int size)
        {
            ulong value = 0;
            foreach (byte b in readExactly(size)) value = (value << 8) | b;
            return value;
        }

        public short ReadInt16() { return (short)readBE(2); }
        public ushort ReadUInt16() { return (ushort)readBE(2); }
        public int ReadInt32() { return (int)readBE(4); }
        public long ReadInt64() { return (long)readBE(8); }

        public bool ReadBoolean() { return readExactly(1)[0] != 0; }
        public bool ReadBoolean(ReadBooleanModes mode) { return ReadBoolean(); }

        /// <summary>
        /// A string after a one-byte length.
        /// </summary>
        public string ReadStringAndLength() { return ReadStringAndLength(typeof(byte)); }

        /// <summary>
        /// A string after a length of type lengthType (byte, short, ushort, int, uint), counting bytes.
        /// </summary>
        public string ReadStringAndLength(Type lengthType)
        {
            int len = (int)readBE(lengthSize(lengthType));
            return Encoding.GetString(readExactly(len));
        }

        /// <summary>
        /// A time_t of 4 bytes as a UTC time.
        /// </summary>
        public DateTime ReadTimeT() { return BitConverterEx.FromTime_T((uint)readBE(4)); }

        /// <summary>
        /// A 6-byte MAC as 12 hex digits, upper case when upperCase, else lower case.
        /// </summary>
        public string ReadMac(bool upperCase)
        {
            StringBuilder sb = new StringBuilder(12);
            foreach (byte b in readExactly(6)) sb.Append(b.ToString(upperCase ? "X2" : "x2"));
            return sb.ToString();
        }

        #endregion

        #region write

        private void writeBE(ulong value, int size)
        {
            for (int shift = (size - 1) * 8; shift >= 0; shift -= 8) WriteByte((byte)(value >> shift));
        }

        public void WriteInt16(short value) { writeBE((ulong)value, 2); }
        public void WriteUInt16(ushort value) { writeBE(value, 2); }
        public void WriteInt32(int value) { writeBE((ulong)value, 4); }
        public void WriteInt64(long value) { writeBE((ulong)value, 8); }
        public void WriteBoolean(bool value) { WriteByte((byte)(value ? 1 : 0)); }
        public void WriteBytes(params byte[] values) { Write(values, 0, values.Length); }

        /// <summary>
        /// value's bytes in Encoding after a one-byte length.
        /// </summary>
        public void WriteStringWithLength(string value) { WriteStringWithLength(value, typeof(byte)); }

        /// <summary>
        /// value's bytes in Encoding after their count as lengthType (byte, short, ushort, int, uint).
        /// </summary>
        public void WriteStringWithLength(string value, Type lengthType)
        {
            byte[] data = Encoding.GetBytes(value);
            writeBE((ulong)data.Length, lengthSize(lengthType));
            Write(data, 0, data.Length);
        }

        /// <summary>
        /// Each time as a 4-byte time_t.
        /// </summary>
        public void WriteTimeT(params DateTime[] values)
        {
            foreach (DateTime t in values) writeBE(BitConverterEx.ToTime_T(t), 4);
        }

        /// <summary>
        /// A MAC of 12 hex digits as 6 bytes.
        /// </summary>
        public void WriteMac(string mac) { WriteBytes(BigEndianConverter.MacToBytes(mac)); }

        #endregion

        private static int lengthSize(Type lengthType)
        {
            if (lengthType == typeof(byte)) return 1;
            if (lengthType == typeof(short) || lengthType == typeof(ushort)) return 2;
            if (lengthType == typeof(int) || lengthType == typeof(uint)) return 4;
            throw new ArgumentException("length type must be byte, short, ushort, int or uint", "lengthType");
        }
    }
}
