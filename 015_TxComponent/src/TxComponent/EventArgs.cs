/*
 * Event-argument classes that carry decoded NVR data to event handlers: one video frame, a login
 * result, disk and camera status, a page of the alarm log, schedules, working cameras and recorded
 * time ranges. Each class stores its constructor arguments in readonly fields and does nothing
 * else. Lists are stored as the same references the caller passed, so later changes to those lists
 * show through to handlers.
 */
using System;
using System.Collections.Generic;
using AlneNix;

namespace TxComponent
{
    /// <summary>
    /// What TxNVRPlayer hands on with its events: each holds the values its constructor takes.
    /// </summary>
    public class FrameEventArgs : EventArgs
    {
        public readonly TxStruct.FramePackage Frame;
        public FrameEventArgs(TxStruct.FramePackage frame) { Frame = frame; }
    }

    public class LoginEventArgs : EventArgs
    {
        public readonly bool LoginOK;
        public LoginEventArgs(bool loginOK) { LoginOK = loginOK; }
    }

    public class HDD_Cam_StatusEventArgs : EventArgs
    {
        /// <summary>
        /// These two lists and the counters beside them come from one status reply and are read
        /// together.
        /// </summary>
        public readonly List<TxStruct.ResponseHDStatusInfo> HDList;
        public readonly List<TxStruct.ResponseCameraStatusInfo> CameraList;
        public readonly bool IsCycleing, IsManualRecording;
        public readonly byte SpaceUnit, NVRConnectNum, NVRPlayerNum;
        /// <summary>
        /// The parameter order differs from the field order: spaceUnit comes before
        /// isManualRecording, so positional callers must follow this signature.
        /// </summary>
        public HDD_Cam_StatusEventArgs(List<TxStruct.ResponseHDStatusInfo> hdList, List<TxStruct.ResponseCameraStatusInfo> cameraList,
            bool isCycleing, byte spaceUnit, bool isManualRecording, byte nvrConnectNum, byte nvrPlayerNum)
        {
            HDList = hdList;
            CameraList = cameraList;
            IsCycleing = isCycleing;
            SpaceUnit = spaceUnit;
            IsManualRecording = isManualRecording;
            NVRConnectNum = nvrConnectNum;
            NVRPlayerNum = nvrPlayerNum;
        }
    }

    public class AlarmLogEventArgs : EventArgs
    {
        public readonly List<TxStruct.AlarmLogInfo> AlarmLogList;
        /// <summary>
        /// Handlers can compare CurrentPage with LastPage to tell whether more pages of the log
        /// remain.
        /// </summary>
        public readonly int CurrentPage, LastPage;
        public AlarmLogEventArgs(List<TxStruct.AlarmLogInfo> alarmLogList, int currentPage, int lastPage)
        {
            AlarmLogList = alarmLogList;
            CurrentPage = currentPage;
            LastPage = lastPage;
        }
    }

    public class HighPointInfoEventArgs : EventArgs
    {
        public readonly TxStruct.HighPointInfo Info;
        public HighPointInfoEventArgs(TxStruct.HighPointInfo info) { Info = info; }
    }

    public class ScheduleMacListEventArgs : EventArgs
    {
        public readonly List<TxStruct.ScheduleInfo> ScheduleList;
        public ScheduleMacListEventArgs(List<TxStruct.ScheduleInfo> scheduleList) { ScheduleList = scheduleList; }
    }

    public class WorkMacListEventArgs : EventArgs
    {
        public readonly List<TxStruct.RecordInfo> WorkMacList;
        public WorkMacListEventArgs(List<TxStruct.RecordInfo> workMacList) { WorkMacList = workMacList; }
    }

    /// <summary>
    /// The recorded time range of all cameras, and each camera's own.
    /// </summary>
    public class StorageMacListEventArgs : EventArgs
    {
        /// <summary>
        /// StartTime and EndTime span all cameras, while each StorageMacInfo in the list holds its
        /// own camera's range.
        /// </summary>
        public readonly int StartTime, EndTime;
        public readonly List<TxStruct.StorageMacInfo> StorageMacList;
        public StorageMacListEventArgs(int startTime, int endTime, List<TxStruct.StorageMacInfo> storageMacList)
        {
            StartTime = startTime;
            EndTime = endTime;
            StorageMacList = storageMacList;
        }
    }
}
