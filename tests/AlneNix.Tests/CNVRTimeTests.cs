/*
 * Converts a UTC time to a timestamp and back, and checks it against BitConverterEx's time_t
 * helpers and against local-time formatting.
 */
using System;
using AlneNix;
using libTools;
using Xunit;

namespace AlneNix.Tests
{
    public class CNVRTimeTests
    {
        [Fact]
        public void TimestampsAreUtcTimeTBothWays()
        {
            var utc = new DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc);
            long ts = CNVRTime.DateTimeToTimeStamp(utc);
            // 2020-01-02 03:04:05 UTC in seconds since 1970: 1577836800 for 2020-01-01, plus 86400
            // + 10800 + 245.
            Assert.Equal(1577934245L, ts);
            Assert.Equal(ts, CNVRTime.DateTimeToTimeStamp(utc.ToLocalTime()));
            Assert.Equal(BitConverterEx.ToTime_T(utc), (uint)ts);

            DateTime back = CNVRTime.TimeStampToDateTime(ts);
            Assert.Equal(utc, back);
            Assert.Equal(DateTimeKind.Utc, back.Kind);
            Assert.Equal(BitConverterEx.FromTime_T((uint)ts), back);
            Assert.Equal(utc.ToLocalTime().ToString("yyyy/MM/dd HH:mm:ss"), CNVRTime.TimeStampToFormat(ts, "yyyy/MM/dd HH:mm:ss"));
        }
    }
}
