/*
 * Keeps the alarm state of one detection type from CIVSAlarm messages, with one ROI_AlarmStatus
 * entry per alarming ROI index. Update adds or refreshes the entry on an alarm message and removes
 * it on a cleared one. The type turns on at the first alarming ROI and off once none remain. The
 * getters copy out polygons, entries or targets under the same lock and return null while nothing
 * is alarming.
 */
#region

using System;
using System.Collections.Generic;
using System.Drawing;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     全局智能报警管理
    ///     TX/CYUT/TDV使用
    /// </summary>
    public class CIVSAlarmStatus : CAlarmStatus<CIVSAlarm, List<Point>>
    {
        public bool LPRChanged = false; // LPR附加信息是否变化

        /// <summary>
        ///     初始化CIVSAlarmStatus
        /// </summary>
        /// <param name="IVS_Type"></param>
        public CIVSAlarmStatus(IVSTypes IVS_Type) : base(IVS_Type)
        {
        }

        public override bool isAlarm
        {
            get
            {
                return base.isAlarm;
            }
        }

        protected override AlarmCheckingResults OnUpdate(CIVSAlarm alarm)
        {
            CROIAlarmStatus roi_status;
            AlarmCheckingResults roi_result;
            // Reached through the base Update, which overwrites AlarmInfo afterwards. Calling the
            // three-argument Update directly keeps the AlarmInfo set there.
            return Update(alarm, out roi_status, out roi_result);
        }

        /// <summary>
        ///     检查LPR数据是否有变化
        /// </summary>
        /// <param name="alarm"></param>
        /// <returns></returns>
        private bool check_lprChanged(CIVSAlarm alarm)
        {
            // Non-LPR messages never count as a change, and with no previous alarm any LPR message
            // counts. Plates "A" then "B" give true; "A" then "A" give false.
            if (alarm.ivsType != IVSTypes.LPR)
                return false;

            if (null == AlarmInfo)
                return true;

            if (null == AlarmInfo.LPRInfo)
                return null != alarm.LPRInfo;

            if (null == alarm.LPRInfo)
                return false;

            return AlarmInfo.LPRInfo.LPR_String != alarm.LPRInfo.LPR_String;
        }


        /// <summary>
        ///     检查报警是否开始
        /// </summary>
        /// <param name="alarm">报警信息</param>
        /// <param name="roi_status">当前触发ROI报警</param>
        /// <param name="roi_result">当前ROI检测状态</param>
        /// <returns></returns>
        public AlarmCheckingResults Update(CIVSAlarm alarm, out CROIAlarmStatus roi_status, out AlarmCheckingResults roi_result)
        {
            // Computed before AlarmInfo is replaced below, so the comparison is with the previous
            // alarm message.
            LPRChanged = check_lprChanged(alarm);
            roi_status = null;
            // roi_result reports the per-ROI transition, while the return value reports the
            // type-wide one. A second ROI starting gives roi_result AlarmTrigger but returns
            // Normal.
            roi_result = AlarmCheckingResults.Normal;

            lock (ROI_AlarmStatus)
            {
                if (alarm.isAlarm)
                {
                    AlarmInfo = alarm;
                    if (!ROI_AlarmStatus.ContainsKey(alarm.ROI_index))
                    {
                        ROI_AlarmStatus.Add(alarm.ROI_index, new CROIAlarmStatus(alarm.ROI_index));
                        roi_result = AlarmCheckingResults.AlarmTrigger;
                    }

                    roi_status = ROI_AlarmStatus[alarm.ROI_index];

                    roi_status.ext_info = alarm.objectInfo;
                    roi_status.lastRecvTime = DateTime.Now;
                    roi_status.ROI_Info = alarm.Points;
                    // The check uses this status's ivsType, not the message's. For LPR the object
                    // list is replaced by the plate info, which CROIAlarmStatus.LPRInfo reads and
                    // GetROIAlarmObjInfo skips.
                    if (ivsType == IVSTypes.LPR)
                    {
                        roi_status.ext_info = alarm.LPRInfo;
                    }

                    if (_isAlarm)
                        return AlarmCheckingResults.Normal;

                    _isAlarm = true;
                    _AlarmTime = roi_status.lastRecvTime;
                    return AlarmCheckingResults.AlarmTrigger;
                }

                AlarmInfo = null; //没有报警时，最后一次清空

                // A cleared message for an ROI that is not stored leaves roi_status null and
                // roi_result Normal.
                if (ROI_AlarmStatus.ContainsKey(alarm.ROI_index))
                {
                    roi_status = ROI_AlarmStatus[alarm.ROI_index];
                    ROI_AlarmStatus.Remove(alarm.ROI_index);
                    roi_result = AlarmCheckingResults.AlarmStop;
                }

                if (ROI_AlarmStatus.Count > 0)
                    return AlarmCheckingResults.Normal;

                // With no ROI left, AlarmStop is returned only on the transition; later cleared
                // messages return Normal.
                if (!_isAlarm)
                    return AlarmCheckingResults.Normal;

                _isAlarm = false;

                return AlarmCheckingResults.AlarmStop;
            }
        }

        /// <summary>
        ///     获取当前所有报警ROI区域
        /// </summary>
        /// <returns>没有报警时返回NULL</returns>
        public List<Point[]> GetAlarmPoints()
        {
            if (!isAlarm)
                return null;

            var alarmPoints = new List<Point[]>();
            lock (ROI_AlarmStatus)
            {
                // Each polygon comes from the Points list of that ROI's latest alarm message and
                // is copied to an array.
                foreach (var alarmROI in ROI_AlarmStatus.Values)
                    alarmPoints.Add(alarmROI.ROI_Info.ToArray());
            }

            return (alarmPoints.Count > 0) ? alarmPoints : null;
        }

        /// <summary>
        /// 获取当前所有报警ROI区域
        /// </summary>
        /// <returns>没有报警时返回NULL</returns>
        public List<CROIAlarmStatus> GetROIAlarmStatus()
        {
            if (!isAlarm)
                return null;

            lock (ROI_AlarmStatus)
            {
                if (ROI_AlarmStatus.Count <= 0)
                    return null;

                // The list is a snapshot, but its entries are the live objects that later updates
                // change.
                return new List<CROIAlarmStatus>(ROI_AlarmStatus.Values);
            }
        }

        /// <summary>
        /// 获取当前所有报警中的报警对象集合 
        /// </summary>
        /// <returns></returns>
        public List<CIVSROIAlarmObject> GetROIAlarmObjInfo()
        {
            if (!isAlarm)
                return null;

            lock (ROI_AlarmStatus)
            {
                if (ROI_AlarmStatus.Count <= 0)
                    return null;

                List<CIVSROIAlarmObject> objects = new List<CIVSROIAlarmObject>();

                foreach (var alarmROI in ROI_AlarmStatus.Values)
                {
                    // Entries holding a CLPRInfo instead of an object list are skipped. Unlike the
                    // other getters, this returns an empty list rather than null when no entry has
                    // objects.
                    var roiObjects = alarmROI.ext_info as List<CIVSROIAlarmObject>;
                    if (null != roiObjects)
                        objects.AddRange(roiObjects);
                }

                return objects;
            }
        }
    }
}
