/*
 * Stores a span of the day as two whole-second offsets that XmlSerializer writes as plain
 * integers, while the TimeSpan and length views are computed on demand and marked XmlIgnore. Every
 * constructor funnels into the TimeSpan one, which truncates fractional seconds. Static helpers
 * test whether a clock time falls inside a range, merge two ranges and decide whether they touch,
 * and Equals compares both offsets so IsEmpty can match the zero range.
 */
using System;
using System.Xml.Serialization;

namespace libTools {
    [Serializable]
    public class SerializableTimeRange {
        /// <summary>
        /// Начальная секунда
        /// </summary>
        public int StartSecond;
        /// <summary>
        /// Конечная секунда
        /// </summary>
        public int EndSecond;

        [XmlIgnore]
        public TimeSpan StartTime {
            get {
                return TimeSpan.FromSeconds(this.StartSecond);
            }
        }

        [XmlIgnore]
        public TimeSpan EndTime {
            get {
                return TimeSpan.FromSeconds(this.EndSecond);
            }
        }

        /// <summary>
        /// Negative when EndSecond is below StartSecond; TotalSeconds then truncates this value
        /// toward zero.
        /// </summary>
        [XmlIgnore]
        public TimeSpan Delta {
            get {
                return this.EndTime.Subtract(this.StartTime);
            }
        }

        [XmlIgnore]
        public int TotalSeconds {
            get {
                return (int)this.Delta.TotalSeconds;
            }
        }

        /// <summary>
        /// TimeSpan accepts out-of-range parts, so (0, 90, 0) becomes 5400 seconds.
        /// </summary>
        public SerializableTimeRange(int start_h, int start_m, int start_s, int end_h, int end_m, int end_s)
            : this(new TimeSpan(start_h, start_m, start_s), new TimeSpan(end_h, end_m, end_s)) {
            ;
        }

        public SerializableTimeRange(int startSeconds, int endSeconds) : this(TimeSpan.FromSeconds(startSeconds), TimeSpan.FromSeconds(endSeconds)) {
            ;
        }

        /// <summary>
        /// The int cast drops fractions, so 1.9 seconds is stored as 1.
        /// </summary>
        public SerializableTimeRange(TimeSpan start, TimeSpan end) {
            this.StartSecond = (int)start.TotalSeconds;
            this.EndSecond = (int)end.TotalSeconds;
        }

        /// <summary>
        /// XmlSerializer needs this parameterless constructor to create the object before filling
        /// the fields.
        /// </summary>
        public SerializableTimeRange() : this(0, 0) {
            ;
        }

        public bool IsInTimeRange(DateTime time) {
            return SerializableTimeRange.IsInTimeRange(this, time);
        }

        public bool IsInTimeRange(int hours, int minutes, int seconds) {
            return SerializableTimeRange.IsInTimeRange(this, hours, minutes, seconds);
        }

        public bool IsEmpty {
            get {
                return this.Equals(SerializableTimeRange.Empty);
            }
        }

        /// <summary>
        /// Two ranges count as continuous when merging them adds at most one second: 0–10 and 11–20
        /// combine to 20 against 10 + 9 + 1 = 20, so true; 0–10 and 12–20 give 20 against 19, so
        /// false.
        /// </summary>
        public static bool IsContinuous(SerializableTimeRange range1, SerializableTimeRange range2) {
            return SerializableTimeRange.Combine(range1, range2).TotalSeconds <= range1.TotalSeconds + range2.TotalSeconds + 1;
        }

        /// <summary>
        /// Any gap between the two ranges is absorbed into the result.
        /// </summary>
        public static SerializableTimeRange Combine(SerializableTimeRange range1, SerializableTimeRange range2) {
            return new SerializableTimeRange(Math.Min(range1.StartSecond, range2.StartSecond), Math.Max(range1.EndSecond, range2.EndSecond));
        }

        public static bool IsInTimeRange(SerializableTimeRange range, DateTime time) {
            return SerializableTimeRange.IsInTimeRange(range, time.Hour, time.Minute, time.Second);
        }

        /// <summary>
        /// Both bounds are inclusive and only hour, minute and second are compared, so the date
        /// part of a DateTime is ignored; a range whose start exceeds its end contains no time.
        /// </summary>
        public static bool IsInTimeRange(SerializableTimeRange range, int hours, int minutes, int seconds) {
            TimeSpan t = new TimeSpan(hours, minutes, seconds);
            if (range.StartSecond > t.TotalSeconds) {
                return false;
            }
            if (range.EndSecond < t.TotalSeconds) {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds a new instance on each call, so a caller changing its public fields does not
        /// alter later results.
        /// </summary>
        [XmlIgnore]
        public static SerializableTimeRange Empty {
            get {
                return new SerializableTimeRange(0, 0);
            }
        }

        /// <summary>
        /// Equal ranges give equal hashes, as Equals requires.
        /// </summary>
        public override int GetHashCode() {
            return this.StartSecond.GetHashCode() ^ this.EndSecond.GetHashCode();
        }

        public override bool Equals(object obj) {
            SerializableTimeRange range = obj as SerializableTimeRange;
            if (base.Equals(obj)) {
                return true;
            }
            if (range == null) {
                return false;
            }
            if (this.StartSecond != range.StartSecond) {
                return false;
            }
            if (this.EndSecond != range.EndSecond) {
                return false;
            }
            return true;
        }
    }
}
