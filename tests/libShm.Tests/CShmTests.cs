/*
 * Checks the shared-memory ring between a CShmWriter and a CShmReader opened on one name with two
 * 4-byte slots. Reading before any write returns -1, and so does writing while both slots are
 * full. Each read frees its slot for the writer, data comes out in the order it was written, and
 * reads return -1 again after Release.
 */
using System;
using Xunit;

namespace libShm.Tests
{
    public class CShmTests
    {
        [Fact]
        public void ReaderTakesSlotsInTurnAndFreesThemForTheWriter()
        {
            // A fresh GUID-based name keeps each run on its own segment.
            string name = "TXTEST_" + Guid.NewGuid().ToString("N");
            CShmWriter writer = new CShmWriter(name, 4, 2);
            CShmReader reader = new CShmReader(name, 4, 2);
            writer.Start();
            reader.Start();
            byte[] buf = new byte[4];

            Assert.Equal(-1, reader.Read(buf, 0, 4));
            Assert.Equal(4, writer.Write(new byte[] { 1, 1, 1, 1 }, 0, 4));
            Assert.Equal(4, writer.Write(new byte[] { 2, 2, 2, 2 }, 0, 4));
            Assert.Equal(-1, writer.Write(new byte[] { 3, 3, 3, 3 }, 0, 4)); // both slots wait for the reader
            Assert.True(reader.CanRead);
            Assert.Equal(4, reader.Read(buf, 0, 4));
            Assert.Equal(1, buf[0]);
            Assert.Equal(4, writer.Write(new byte[] { 3, 3, 3, 3 }, 0, 4)); // into the slot just read
            Assert.Equal(4, reader.Read(buf, 0, 4));
            Assert.Equal(2, buf[0]);
            Assert.Equal(4, reader.Read(buf, 0, 4));
            Assert.Equal(3, buf[0]);
            Assert.False(reader.CanRead);

            writer.Release();
            reader.Release();
            Assert.Equal(-1, reader.Read(buf, 0, 4));
        }
    }
}
