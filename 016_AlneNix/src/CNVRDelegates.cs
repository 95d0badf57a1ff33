using System;
using System.Collections.Generic;

namespace AlneNix
{
    public delegate void HotkeyEventHandler(int HotKeyID);

    ////////////////////////////////////////////////////////////////////////////
    #region 디스크 선언
    public delegate void OnLogicalDiskProc(string s);
    #endregion

    ////////////////////////////////////////////////////////////////////////////
    #region 본사 감지 이벤트의 Handler와 delegate 메소드 선언


    /// <summary>
    /// Access Layout - [Request] PDUType = a001h
    ///     카메라 -> 리코더:  영상프레임 패킷 입력을 하라는 신호    
    /// </summary>
    /// <param name="desc">VideoFrame 요청 패킷</param>
    public delegate void EH_Request(CTxTcp.PDDesc desc); 

    /// <summary>
    /// CTxTcp 객체가 DisConnected 상태가 되면 발생
    /// </summary>
    public delegate void EH_TxTcp_ConnectChange(CTxTcp client, bool Flag);

    public delegate void EH_ResponseVideoFrame(CTxTcpParser.VideoFrameInfo frame);
    public delegate void EH_ResponseAudioFrame(CTxTcpParser.AudioFrameInfo frame);

    #endregion

    ////////////////////////////////////////////////////////////////////////////
    // Camera Object
    #region Camera Object

    public delegate void EH_Camera_VideoFrameCompleted(Camera camera, TxEnum.StreamIDs StrmID, byte[] buf, bool IFrame);
    public delegate void EH_Camera_Alarm(Camera camera, TxStruct.AlarmInfo info);
    public delegate void EH_Camera_AudioFrameCompleted(Camera camera, byte[] buf);
    /// <summary>
    /// UserClose separates a deliberate close from a lost connection, so only the latter should
    /// trigger reconnect logic.
    /// </summary>
    public delegate void EH_Camera_Disconnected(Camera camera, bool UserClose);
    /// <summary>
    /// A short frame rate per stream; the camera-level form of EH_ResponseFrameRate.
    /// </summary>
    public delegate void EH_Camera_FrameRate(Camera camera, TxEnum.StreamIDs StrmID, short value);
    public delegate void EH_Camera_LoginResponse(Camera camera, bool LoginOK);
    public delegate void EH_Camera_ResponseMACAddress(Camera camera, string mac, byte type);
    public delegate void EH_Camera_ResponseCameraName(Camera camera, int ch, string name);
    /// <summary>
    /// FPS and Resolution are bytes, so each value must fit in 0 to 255.
    /// </summary>
    public delegate void EH_Camera_RecordSetting(Camera camera, TxEnum.StreamIDs StrmID, byte FPS, byte Resolution);
    public delegate void EH_Camera_IVSAlarm(Camera camera, libIVSDataStruct.CIVSAlarm alarm);
    public delegate void EH_Camera_MotionEnhancedAlarm(Camera camera, libIVSDataStruct.CMotionEnhancedAlarm alarm);
    public delegate void EH_Camera_VerInfo(Camera camera, uint value);
    public delegate void EH_Camera_CardReaderResponse(Camera camera, TxStruct.CCardReaderInfo info);
    public delegate void EH_Camera_MicroBlocksResponse(Camera camera, TxStruct.CMicroBlocks blocks);

    #endregion

    ////////////////////////////////////////////////////////////////////////////
    // Client Object
    #region Client Object

    public delegate void EH_Client_SsuFrame(CNVRClient client, byte type, byte[] buf);
    public delegate void EH_Client_AudioOutFrame(CNVRClient client, byte[] buf);
    /// <summary>
    /// UserClose has the same meaning as in EH_Camera_Disconnected: true for a deliberate close.
    /// </summary>
    public delegate void EH_Client_Closed(CNVRClient client, bool UserClose);
    /// <summary>
    /// Carries the same buzzer arguments as EH_BuzzerDuration, with the sending client added.
    /// </summary>
    public delegate void EH_Client_BuzzerDuration(CNVRClient client, bool bEnbled, short iDuratioin, TxEnum.BuzzerDurationType type);
    public delegate void EH_Client_BuzzerStop(CNVRClient client, bool IsPlay);
    public delegate void EH_Client_GetAlarmStatus(CNVRClient client);
    public delegate void EH_Client_GetRaid5Status(CNVRClient client);
    public delegate void EH_Client_OnGetRAIDType(CNVRClient client);
    /// <summary>
    /// info is a two-level map keyed by long; an empty dictionary is a valid value, so handlers
    /// should not assume entries exist.
    /// </summary>
    public delegate void EH_Client_OnRedundantInfo_Response(CNVRClient client, string redundant_mac, string redundant_ip, Dictionary<long, Dictionary<long, long>> info);
    public delegate void EH_Client_OnRedundantStart(CNVRClient client, string mac, long fileNo);
    public delegate void EH_Client_OnRedundantStop(CNVRClient client);
    public delegate void EH_Client_Raid5Control(CNVRClient client, TxEnum.Raid5Control ctl);
    /// <summary>
    /// bWhole widens the full-speed setting beyond a single channel.
    /// </summary>
    public delegate void EH_Client_SetAlarmFullSpeed(CNVRClient client, bool bFullSpeed, bool bWhole);
    public delegate void EH_Client_SetAlarmList(CNVRClient client, List<TxStruct.AlarmSetting> AlarmList);
    public delegate void EH_Client_SetCMSSettings(CNVRClient client, int Value);
    public delegate void EH_Client_SetCameraName(CNVRClient client, string name);
    public delegate void EH_Client_SetScheduleList(CNVRClient client, List<TxStruct.ScheduleInfo> SchList);
    public delegate void EH_Client_SetShutDown(CNVRClient client);
    public delegate void EH_Client_SetSystemTime(CNVRClient client, TxStruct.NVRSysTime TimeInfo);
    public delegate void EH_Client_SetWorkMacList(CNVRClient client, List<TxStruct.RecordInfo> WorkMacList);

    #endregion

    ////////////////////////////////////////////////////////////////////////////
    // Listener Object
    #region Listenr Object

    public delegate void EH_Listener_SsuFrame(CNVRListener listener, CNVRClient client, byte type, byte[] buf);
    public delegate void EH_Listener_AudioOutFrame(CNVRListener Listener, CNVRClient client, byte[] buf);
    /// <summary>
    /// UserClose is passed on from the client's close event unchanged.
    /// </summary>
    public delegate void EH_Listener_ClientClosed(CNVRListener Listener, CNVRClient client, bool UserClose);
    public delegate void EH_Listener_ClientConnection(CNVRListener Listener, CNVRClient client);
    public delegate void EH_Listener_Closed(CNVRListener listener);
    /// <summary>
    /// Listener-level form of the buzzer request: listener, then client, then the EH_BuzzerDuration
    /// arguments in the same order.
    /// </summary>
    public delegate void EH_Listener_BuzzerDuration(CNVRListener listener, CNVRClient client, bool bEnbled, short iDuratioin, TxEnum.BuzzerDurationType type);
    public delegate void EH_Listener_BuzzerStop(CNVRListener listener, CNVRClient client, bool IsPlay);
    public delegate void EH_Listener_GetRaid5Status(CNVRListener Listener, CNVRClient client);
    /// <summary>
    /// Listener-wide notifications carry no client or listener reference, only the notify code.
    /// </summary>
    public delegate void EH_Listener_Notify(TxEnum.EventNotify notify);
    /// <summary>
    /// Same payload as EH_Client_OnRedundantInfo_Response, with the listener added in front so one
    /// handler can serve every client it accepted.
    /// </summary>
    public delegate void EH_Listener_OnRedundantInfo_Response(CNVRListener Listener, CNVRClient client, string redundant_mac, string redundant_ip, Dictionary<long, Dictionary<long, long>> info);
    public delegate void EH_Listener_Raid5Control(CNVRListener Listener, CNVRClient client, TxEnum.Raid5Control ctl);
    /// <summary>
    /// Unlike the other listener callbacks, this one carries no client, so the setting applies to
    /// the listener as a whole.
    /// </summary>
    public delegate void EH_Listener_SetAlarmFullSpeed(CNVRListener Listener, bool bFullSpeed, bool bWhole);
    public delegate void EH_Listener_SetShutDown(CNVRListener Listener);

    #endregion

    ////////////////////////////////////////////////////////////////////////////
    #region Event Handler 및 EventArgs Class

    public delegate void EH_VideoProperties(TxEnum.StreamIDs StrmID, TxEnum.VideoProperties prop, int value);
    public delegate void EH_VideoFrame(TxEnum.StreamIDs StrmID, byte[] buf);
    /// <summary>
    /// RecNo identifies which recording the acknowledgement belongs to.
    /// </summary>
    public delegate void EH_VideoAck(int RecNo);
    public delegate void EH_VideoHeader(TxEnum.StreamIDs StrmID, TxStruct.VideoHeaderInfo info);
    public delegate void EH_AudioFrame(byte[] buf);
    /// <summary>
    /// RecNo identifies which recording the acknowledgement belongs to.
    /// </summary>
    public delegate void EH_AudioAck(int RecNo);
    public delegate void EH_AudioHeader(TxEnum.StreamIDs StrmID, TxStruct.AudioHeaderInfo info);
    public delegate void EH_VerInfo(uint value);
    public delegate void EH_Alarm(TxStruct.AlarmInfo info);

    public delegate void EH_SsuFrame(byte type, byte[] buf);
    /// <summary>
    /// Takes no arguments, so it can only signal that the handshake happened, not its result.
    /// </summary>
    public delegate void EH_SOFT_HANDSHAKE();
    public delegate void EH_AudioOutFrame(byte[] buf);
    public delegate void EH_OtherChannel(TxEnum.StreamIDs strmID, TxStruct.OtherChannelInfo info);
    public delegate void EH_ResponseInfoData_VideoNeedFilter(bool value);
    
    #endregion

    ////////////////////////////////////////////////////////////////////////////

    #region 원격 제긭, 제생, 제생제어, 윈격지 Setting, Schedule, Alarm 이벤트
    /// <summary>
    /// 로그인 요청
    ///   UserName, Password는 공백문자가 아님, 내부담당자 전결시는 "" 공백값 사용.
    /// </summary>
    /// <param name="username">로그인 ID, 공백문자 사용하지 않음, 내부 전결인 경우, "" 인수 사용</param>
    /// <param name="password">로그인 Password, 공백문자 사용하지 않음, 내부 전결인 경우, "" 인수 사용</param>
    public delegate void EH_Login(string username, string password, bool RemoteLogin);
    public delegate void EH_LoginResponse(bool LoginOK);

    /// <summary>
    /// 원격녹화기의 PC Release Version 응답
    /// </summary>  
    /// <param name="fwVer">PC Release Version</param>
    public delegate void EH_ResponseFirmwareVer(string fwVer);

    public delegate void EH_ResponseMACAddress(string mac, byte type);

    public delegate void EH_ResponseCameraName(byte strmID, string name);

    /// <summary>
    /// 원격녹화기의 HDD 상태 횟수 정보
    /// </summary>
    public delegate void EH_Response_HDD_Cam_Status(List<TxStruct.ResponseHDStatusInfo> HDList, List<TxStruct.ResponseCameraStatusInfo> CameraList, bool IsCycleing, byte SpaceUnit, byte nvr_connect_num, byte nvr_player_num); 

    /// <summary>
    /// StrmID - 스트림 ID, Width - 영생의 가로 크기, Height - 영상의 세로 크기, BitCount - 하나의 픽셀의 표현하는 비트값
    /// </summary>
    public delegate void EH_ResponseResolution(TxEnum.StreamIDs StrmID, int Width, int Height, short BitCount);

    public delegate void EH_ResponseFrameRate(TxEnum.StreamIDs StrmID, short value);

    public delegate void EH_PlayAction2(TxStruct.PlayInfo info);

    /// <summary>
    /// Concentrator Control이 Playback전용이며 여러개의 8630 장치
    /// 정보를 하나의 테이블로 Playback하기 위한 설정값
    /// </summary>
    public delegate void EH_PlayActionSync(TxStruct.SyncPlayInfo p);
    /// <summary>
    /// code reports the result for the request identified by ShowNo and RecNo.
    /// </summary>
    public delegate void EH_PlayResponse(int ShowNo, int RecNo, byte code);

    /// <summary>
    /// 알람 기록을 전방으로 이동하기 위해 Seek Position값을 확인
    /// NonRecord(False), Record(True)
    /// 설정성공, StartTime, EndTime 설정실패
    /// StartTime - 알람 결과 중 제일 이른 시간, EndTime - 알람 결과 중 제일 최근 시간
    /// </summary>
    public delegate void EH_SearchAlarmLogTime(List<int> RecNoList, TxEnum.AlarmLogType BitMapping, int StartTime, int EndTime, int SeekTime, TxEnum.PlaySeekMode mode);
    

    /// <summary>
    /// 알람 결과 중 제일 이른 시간
    /// </summary>
    public delegate void EH_GetFirstRecordTime();
    /// <summary>
    /// StartTime - 알람 결과 중 제일 이른 시간
    /// </summary>
    public delegate void EH_ResponseFirstRecordTime(int StartTime);

    /// <summary>
    /// 알람 로그 리스트의 한페이지를 요청
    /// </summary>
    /// <param name="RecNoList">필터링된 레코딩 리스트</param>
    /// <param name="BitMapping">필터 비트 그룹값</param>
    /// <param name="StartTime">필터링할 알람시간 - 시작</param>
    /// <param name="EndTime">필터링할 알람시간 - 종료</param>
    /// <param name="SortBy">리스트 분류 기준</param>
    /// <param name="SortOrder">리스트 분류 순서</param>
    /// <param name="PerPage">페이지별 기록 수</param>
    /// <param name="PageIndex">로그 리스트 페이지</param>
    public delegate void EH_GetFilteredAlarmLog(List<int> RecNoList, int BitMapping, int StartTime, int EndTime, byte SortBy, byte SortOrder, int PerPage, int PageIndex);

    /// <summary>
    /// CurrentPage and LastPage answer the PerPage and PageIndex of EH_GetFilteredAlarmLog.
    /// </summary>
    public delegate void EH_ResponseFilteredAlarmLog(List<AlneNix.TxStruct.AlarmLogInfo> AlarmLogList, int CurrentPage, int LastPage);

    public delegate void EH_ResponseAlarmLogTime(int LogTime);

    /// <summary>
    /// Settings - 시간 Setting
    /// </summary>
    public delegate void EH_SetSystemTime(TxStruct.NVRSysTime TimeInfo);

    /// <summary>
    /// Settings - CMS Setting 값 요청
    /// </summary>
    public delegate void EH_GetCMSSettings();
    public delegate void EH_SetCMSSettings(int Value);

    /// <summary>
    /// Settings - Camera 이름 Setting
    /// </summary>
    public delegate void EH_SetCameraName(string name);

    /// <summary>
    /// Settings - 원격지 Setting 값 요청
    /// </summary>
    public delegate void EH_GetWorkMacList();
    /// <summary>
    /// Settings
    /// </summary>
    public delegate void EH_SetWorkMacList(List<TxStruct.RecordInfo> WorkMacList);
    public delegate void EH_ResponseWorkMacList(List<TxStruct.RecordInfo> WorkMacList);

    public delegate void EH_GetStorageMacList();
    /// <summary>
    /// StartTime and EndTime give the time range covered by the storage list that follows.
    /// </summary>
    public delegate void EH_ResponseStorageMacList(int StartTime, int EndTime, List<TxStruct.StorageMacInfo> StorageMacList);

    /// <summary>
    /// Settings - 스케줄 간격 요청
    /// </summary>
    public delegate void EH_GetScheduleList();
    /// <summary>
    /// Settings - 스케줄 간격 정보
    /// </summary>
    public delegate void EH_SetScheduleList(List<TxStruct.ScheduleInfo> SchList);
    public delegate void EH_ResponseScheduleList(List<TxStruct.ScheduleInfo> SchList);

    /// <summary>
    /// Settings - 알람 설정 요청
    /// </summary>
    public delegate void EH_GetAlarmList();
    /// <summary>
    /// Settings - 알람 설정 정보
    /// </summary>
    public delegate void EH_SetAlarmList(List<TxStruct.AlarmSetting> AlarmList);

    /// <summary>
    /// Settigs - 알람 속도 
    /// </summary>
    public delegate void EH_SetAlarmFullSpeed(bool bFullSpeed, bool bWhole);

    /// <summary>
    /// Settign - 알람속도 요청
    /// </summary>
    public delegate void EH_GetAlarmFullSpeed();

    /// <summary>
    /// 원격 PC 전원 종료
    /// </summary>
    public delegate void EH_SetShutDown();

    /// <summary>
    /// 알람 상태 요청 (True(알림 상태임), False(알림 상태가 아님))
    /// </summary>
    public delegate void EH_GetAlarmStatus();

    /// <summary>
    /// 7016H Redundancy 서버 감지 관련 이벤트
    /// </summary>
    public delegate void EH_GetRAIDType();

    /// <summary>
    /// 7016H Redundancy 서버 요청 처리
    /// </summary>
    public delegate void EH_RedundantInfo_Response(string redundant_mac, string redundant_ip, Dictionary<long, Dictionary<long, long>> info);

    /// <summary>
    /// 7016H Redundancy 서버 요청 처리
    /// </summary>
    public delegate void EH_RedundantInfo_Get(string working_mac, string working_ip);

    /// <summary>
    /// fileNo is 64-bit; keep it long end to end so large file numbers are not truncated.
    /// </summary>
    public delegate void EH_RedundantStart(string mac, long fileNo);
    public delegate void EH_RedundantStop();

    /// <summary>
    /// 7016H Redundancy 서버 감지 관련 이벤트
    /// </summary>
    public delegate void EH_GetRaid5Status();
    public delegate void EH_GetIsRaid5();
    public delegate void EH_ResponseRaid5Status(TxStruct.HighPointInfo info);
    public delegate void EH_Raid5Control(TxEnum.Raid5Control ctl);

    /// <summary>
    /// 원격 새성기 Buzzer 순서
    /// true - 정방향 진행 (Wait->Start->Stop->Wait...)
    /// false - Stop Buzzer 이벤트
    /// iDuratioin - 2000(2sec), 1000(1sec) 그외 무한
    /// </summary>
    public delegate void EH_BuzzerDuration(bool bEnbled, short iDuratioin, TxEnum.BuzzerDurationType type);

    /// <summary>
    /// 원격 Buzzer 정지 이벤트
    /// </summary>
    public delegate void EH_BuzzerStop(bool IsPlay);

    /// <summary>
    /// 원격 감지 이벤트들에 대한 Return 값
    /// </summary>
    public delegate void EH_IVSAlarm(libIVSDataStruct.CIVSAlarm alarm);
    public delegate void EH_MotionEnhancedAlarm(libIVSDataStruct.CMotionEnhancedAlarm alarm);


    public delegate void EH_CMSSettings(TxEnum.StreamIDs StrmID, TxStruct.CMSSettings settings);

    /// <summary>
    /// Same byte limits on FPS and Resolution as EH_Camera_RecordSetting.
    /// </summary>
    public delegate void EH_RecordSetting(TxEnum.StreamIDs StrmID, byte FPS, byte Resolution);

    public delegate void EH_NotifyCheckHDD();

    public delegate void EH_NotifyNoNetwork();

    public delegate void EH_NotifyUpdateRecordTimeRange();

    /// <summary>
    /// Pairs a recorder with its RTSP session; both arrive together so the handler can attach one
    /// to the other.
    /// </summary>
    public delegate void EH_OnvifSetClient(CNVRRecord recorder, CRTSPLive555 rtsp);
    

    #endregion

    #region Block / Card Reader
    /// 이벤트 Handler 선언
    /// <summary>
    /// Player 그룹 설정
    /// </summary>
    public delegate void EH_GetBlockTriggerTimes(TxStruct.CBlockSearchCondition condition);
    /// <summary>
    /// triggerTimes is returned with the condition that produced it, so a response can be matched
    /// to its request.
    /// </summary>
    public delegate void EH_ResponseBlockTriggerTimes(TxStruct.CBlockSearchCondition condition, List<int> triggerTimes);

    public delegate void EH_MicroBlocks_Response(TxStruct.CMicroBlocks blocks);
    /// <summary>
    /// 카드 리더기 장치 정보 요청
    /// </summary>
    public delegate void EH_GetCardReaderLogInfo();

    /// <summary>
    /// 카드 리더기 장치 정보 응답
    /// </summary>
    public delegate void EH_ResponseCardReaderLogInfo(TxStruct.CardReaderLogInfo info);

    /// <summary>
    /// 카드 리더기 Access 응답
    /// </summary>
    public delegate void EH_GetCardReaderLogs(TxStruct.CardReaderLogConditions conditions);

    /// <summary>
    /// 카드 리더기 Access 응답
    /// </summary>
    public delegate void EH_ResponseCardReaderLogs(TxStruct.CardReaderLogs cardReaderLogs);


    /// <summary>
    /// 원격의 Card Reader 이벤트 
    /// </summary>
    public delegate void EH_CardReader_Response(TxStruct.CCardReaderInfo info);

    #endregion
}
