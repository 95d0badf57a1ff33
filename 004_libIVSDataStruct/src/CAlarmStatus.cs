/*
 * Tracks whether one detection type is currently alarming across the ROIs that report it, and
 * turns each incoming alarm message into a transition result. Derived classes implement OnUpdate,
 * which keeps ROI_AlarmStatus (one entry per alarming ROI index), _isAlarm and _AlarmTime up to
 * date. The public Update calls OnUpdate and then keeps the message as AlarmInfo only while the
 * type as a whole is alarming. AlarmCheckingResults gives Normal when the overall state did not
 * change, AlarmTrigger when it turned on and AlarmStop when it turned off.
 */
#region

using System;
using System.Collections.Generic;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     报警检测结果
    /// </summary>
    public enum AlarmCheckingResults
    {
        /// <summary>
        ///     普通状态
        /// </summary>
        Normal = 0,

        /// <summary>
        ///     报警开始
        /// </summary>
        AlarmTrigger,

        /// <summary>
        ///     报警停止
        /// </summary>
        AlarmStop
    }

    /// <summary>
    ///     报警状态管理
    /// </summary>
    /// <typeparam name="T"></typeparam>
    /// <typeparam name="R"></typeparam>
    public abstract class CAlarmStatus<T, R> where T : class
    {
        /// <summary>
        ///     与ROI对应的报警状态
        /// </summary>
        public class CROIAlarmStatus
        {
            /// <summary>
            ///     ROI编号
            /// </summary>
            public int roiIndex;

            /// <summary>
            ///     ROI
            /// </summary>
            public R ROI_Info = default(R);

            /// <summary>
            ///     最后接收报警的时间
            /// </summary>
            public DateTime lastRecvTime = DateTime.Now;

            /// <summary>
            ///     扩展数据
            /// </summary>
            internal object ext_info = null;

            public object token = null;

            /// <summary>
            /// Set once when the entry is created. Derived classes create an entry on the first
            /// alarm for an ROI index, so this marks when that ROI began alarming, while
            /// lastRecvTime moves with every message.
            /// </summary>
            public readonly DateTime createTime = DateTime.Now;

            public CROIAlarmStatus(int ROI_Index)
            {
                roiIndex = ROI_Index;
                ROI_Info = default(R);
                ext_info = null;
            }

            /// <summary>
            /// Returns null unless ext_info currently holds a CLPRInfo, so entries holding object
            /// lists give null here.
            /// </summary>
            public CLPRInfo LPRInfo
            {
                get { return ext_info as CLPRInfo; }
            }
        }


        protected IVSTypes _ivsType;

        private T _alarmInfo;

        /// <summary>初始化设备报警状态管理</summary>
        /// <param name="IVS_Type"></param>
        protected CAlarmStatus(IVSTypes IVS_Type)
        {
            _isAlarm = false;
            _ivsType = IVS_Type;
            ROI_AlarmStatus = new Dictionary<int, CROIAlarmStatus>();
        }

        /// <summary>智能类型</summary>
        public IVSTypes ivsType
        {
            get { return _ivsType; }
        }

        /// <summary>当前是否报警</summary>
        public virtual bool isAlarm
        {
            get { return _isAlarm; }
        }

        /// <summary>当前报警时间</summary>
        public DateTime AlarmTime
        {
            get { return _AlarmTime; }
        }

        /// <summary>最后报警信息</summary>
        public T AlarmInfo
        {
            get => _alarmInfo;
            protected set => _alarmInfo = value;
        }

        /// <summary>检测当前ROI是否报警</summary>
        /// <param name="alarm">报警实体</param>
        /// <returns>返回当前检测状态</returns>
        public AlarmCheckingResults Update(T alarm)
        {
            var result = OnUpdate(alarm);
            // Runs after OnUpdate, so it sees the new _isAlarm. With two ROIs alarming, a cleared
            // message for one leaves _isAlarm true, and that non-alarm message becomes AlarmInfo.
            AlarmInfo = _isAlarm ? alarm : default(T); //没有报警时，最后一次报警状态清空
            return result;
        }

        /// <summary>检测当前ROI是否报警</summary>
        /// <param name="alarm">报警实体</param>
        /// <returns>返回当前检测状态</returns>
        protected abstract AlarmCheckingResults OnUpdate(T alarm);

        /// <summary>存储ROI</summary>
        protected Dictionary<int, CROIAlarmStatus> ROI_AlarmStatus = null;

        /// <summary>报警状态</summary>
        protected bool _isAlarm = false;

        /// <summary>报警开始时间</summary>
        protected DateTime _AlarmTime = DateTime.Now;

        public object token = null;
    }
}
