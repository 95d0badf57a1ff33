/*
 * Keeps the alarm state of a motion-enhanced detection type, with one ROI_AlarmStatus entry per
 * alarming ROI index holding its rectangle and object list. OnUpdate adds or refreshes an entry on
 * an alarm message and removes it on a cleared one. The two getters flatten the object lists of
 * all entries under the same lock. They return null when nothing is alarming or no objects exist.
 */
#region

using System.Collections.Generic;
using System.Drawing;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     MotionEnhanced 视频增强报警管理, avglobal使用
    /// </summary>
    public class CMotionEnhancedAlarmStatus : CAlarmStatus<CMotionEnhancedAlarm, Rectangle>
    {
        /// <summary>
        ///     初始化CMotionEnhancedAlarmStatus
        /// </summary>
        /// <param name="IVS_Type"></param>
        public CMotionEnhancedAlarmStatus(IVSTypes IVS_Type) : base(IVS_Type)
        {
        }

        protected override AlarmCheckingResults OnUpdate(CMotionEnhancedAlarm alarm)
        {
            lock (ROI_AlarmStatus)
            {
                if (alarm.isAlarm)
                {
                    if (!ROI_AlarmStatus.ContainsKey(alarm.ROI_index))
                        ROI_AlarmStatus.Add(alarm.ROI_index, new CROIAlarmStatus(alarm.ROI_index));

                    var objROI = ROI_AlarmStatus[alarm.ROI_index];
                    objROI.lastRecvTime = System.DateTime.Now;
                    objROI.ROI_Info = alarm.ROI_rect;

                    // Each entry holds the object list of its latest alarm message, which the
                    // getters cast back to List<CObjectRectInfo>.
                    objROI.ext_info = alarm.objectRectInfo;

                    if (_isAlarm)
                        return AlarmCheckingResults.Normal;

                    _isAlarm = true;
                    _AlarmTime = objROI.lastRecvTime;
                    return AlarmCheckingResults.AlarmTrigger;
                }

                if (ROI_AlarmStatus.ContainsKey(alarm.ROI_index))
                    ROI_AlarmStatus.Remove(alarm.ROI_index);

                // The previous state is not checked here, so every cleared message that leaves no
                // ROI returns AlarmStop, even when the type was already off.
                if (ROI_AlarmStatus.Count > 0)
                    return AlarmCheckingResults.Normal;

                _isAlarm = false;

                return AlarmCheckingResults.AlarmStop;
            }
        }

        /// <summary>
        ///     获取所有报警矩形集合
        /// </summary>
        /// <returns></returns>
        public List<Rectangle> GetAlarmObjectRectangles()
        {
            if (!_isAlarm)
                return null;

            var objectRects = new List<Rectangle>();

            lock (ROI_AlarmStatus)
            {
                foreach (var o in ROI_AlarmStatus.Values)
                {
                    // Only rectangles are collected: two ROIs with 2 and 1 objects give a list of
                    // 3 rectangles.
                    var objInfo = (List<CObjectRectInfo>) o.ext_info;
                    foreach (var i in objInfo)
                        objectRects.Add(i.objectRect);
                }
            }

            return (objectRects.Count > 0) ? objectRects : null;
        }


        /// <summary>
        ///     获取所有报警区域对象集合
        /// </summary>
        /// <returns></returns>
        public List<CObjectRectInfo> GetAlarmObjectInfomations()
        {
            if (!_isAlarm)
                return null;

            var objectRects = new List<CObjectRectInfo>();
            lock (ROI_AlarmStatus)
            {
                foreach (var o in ROI_AlarmStatus.Values)
                {
                    var objInfo = (List<CObjectRectInfo>) o.ext_info;
                    // Adds the same CObjectRectInfo instances the entries hold, not copies.
                    foreach (var r in objInfo)
                        objectRects.Add(r);
                }
            }

            return (objectRects.Count > 0) ? objectRects : null;
        }
    }
}
