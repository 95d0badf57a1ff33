/*
 * Checks that BEMemoryStream writes and reads numbers most significant byte first. Strings get a
 * byte-count prefix and use the stream's current Encoding. DateTime values become 4-byte time_t
 * counts from Constants.BaseTime, and MAC strings become six raw bytes.
 */
using System;
using System.IO;
using System.Text;
using libTools;
using Xunit;

namespace libTools.Tests
{
    public class BEMemoryStreamTests
    {
        [Fact]
        public void NumbersAreWrittenAndReadBigEndian()
        {
            using (BEMemoryStream ms = new BEMemoryStream())
            {
                ms.WriteInt16(-2);
                ms.WriteUInt16(0xABCD);
                ms.WriteInt32(0x01020304);
                ms.WriteBoolean(true);
                ms.WriteBytes(7, 8);
                // Worked bytes: -2 as Int16 is FF FE, 0xABCD stays AB CD, true is a single 1, and
                // WriteBytes appends its arguments unchanged.
                Assert.Equal(new byte[] { 0xFF, 0xFE, 0xAB, 0xCD, 1, 2, 3, 4, 1, 7, 8 }, ms.ToArray());
            }
            byte[] wire = { 0x99, 0xFF, 0xFF, 0xFF, 0xFE, 0, 0, 0, 1, 0, 0, 0, 2, 2 };
            // The stream starts at offset 1, so the leading 0x99 is never read. After 4 + 8 + 1
            // bytes only one byte remains, too few for an Int16.
            using (BEMemoryStream ms = new BEMemoryStream(wire, 1, wire.Length - 1))
            {
                Assert.Equal(-2, ms.ReadInt32());
                Assert.Equal(0x100000002L, ms.ReadInt64());
                Assert.True(ms.ReadBoolean(BEMemoryStream.ReadBooleanModes.BE));
                Assert.Throws<EndOfStreamException>(() => ms.ReadInt16());
            }
        }

        [Fact]
        public void StringsCarryTheirByteCountInTheGivenTypeAndTheStreamsEncoding()
        {
            using (BEMemoryStream ms = new BEMemoryStream())
            {
                ms.WriteStringWithLength("é");
                ms.Encoding = Encoding.Unicode;
                ms.WriteStringWithLength("AB", typeof(ushort));
                // In UTF-8, é takes two bytes behind a one-byte count, which is the default length
                // type. In UTF-16, "AB" takes four bytes behind a big-endian ushort count.
                Assert.Equal(new byte[] { 2, 0xC3, 0xA9, 0, 4, 0x41, 0, 0x42, 0 }, ms.ToArray());

                ms.Position = 0;
                ms.Encoding = Encoding.UTF8;
                Assert.Equal("é", ms.ReadStringAndLength());
                ms.Encoding = Encoding.Unicode;
                Assert.Equal("AB", ms.ReadStringAndLength(typeof(ushort)));
            }
        }

        [Fact]
        public void TimesAreTimeTInUtcAndMacsAreSixBytes()
        {
            DateTime t = new DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc);
            using (BEMemoryStream ms = new BEMemoryStream())
            {
                ms.WriteTimeT(t, t.ToLocalTime());
                ms.WriteMac("0011AABBCCFF");
                // The UTC time and its local form give the same four bytes, so both arguments name
                // the same instant.
                Assert.Equal(new byte[] { 0x5E, 0x0D, 0x5D, 0xA5, 0x5E, 0x0D, 0x5D, 0xA5, 0x00, 0x11, 0xAA, 0xBB, 0xCC, 0xFF }, ms.ToArray());

                ms.Position = 0;
                Assert.Equal(t, ms.ReadTimeT());
                Assert.Equal(DateTimeKind.Utc, ms.ReadTimeT().Kind);
                // ReadMac(false) returns lowercase hex with no separators.
                Assert.Equal("0011aabbccff", ms.ReadMac(false));
            }
            Assert.Equal(0u, BitConverterEx.ToTime_T(Constants.BaseTime));
        }
    }
}
