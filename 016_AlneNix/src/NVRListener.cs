/*
 * Accepts TCP connections on two servers, one on the given endpoint's port and one on port 38000
 * that accepts through AcceptSSL, wrapping each socket in a CNVRClient kept in a shared list
 * guarded by _ClientListLock. Every client gets the same set of handlers attached before it joins
 * the list and detached when it leaves, so its requests flow into this class. Setting requests
 * update CGlobal.Config, save it, then send the new value to every connected client through the
 * Broadcast_ methods. Other requests are simply re-raised as listener events for outside code.
 * Listening starts inside the constructor, so subscribers attached after construction can miss an
 * early connection.
 */
using System;
using System.Net.Sockets;
using System.Net;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using static AlneNix.TxStruct;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using System.Security.Authentication;

#pragma warning disable 1591

namespace AlneNix
{
    /// <summary>
    /// Owns both servers and all connected clients; Dispose shuts down the servers and disposes
    /// every client still in the list.
    /// </summary>
    public class CNVRListener : IDisposable
	{
		#region Public Delegates

		/// <summary>
		/// Both servers share one stop handler, so a subscriber cannot tell which server stopped
		/// from this event.
		/// </summary>
		public event EH_Listener_Closed OnListenerClosed;
		/// <summary>
		/// Raised after the client is in the list and its socket is accepted; not raised when the
		/// SSL accept fails.
		/// </summary>
		public event EH_Listener_ClientConnection OnListenerClientConnected;
        public event EventHandler<CCardReaderInfo> OnTriggerCardReader;
        public event EH_Listener_OnRedundantInfo_Response OnRedundantInfo_Response;
        /// <summary>
        /// Delegate fields behind the custom events declared further down; each is raised by a
        /// client_ handler after a null check.
        /// </summary>
        private EH_Listener_SsuFrame _ListenerSsuFrame;
		private EH_Listener_AudioOutFrame _ListenerAudioOutFrame;
		private EH_Listener_Raid5Control _ListenerRaid5Control;
		private EH_Listener_GetRaid5Status _ListenerGetRaid5Status;
		private EH_Listener_SetShutDown _ListenerSetShutDown;
		private EH_Listener_ClientClosed _ListenerClientClosed;
		private EH_Listener_Notify _ListenerNotify;
		private EH_Listener_SetAlarmFullSpeed _ListenerSetAlarmFullSpeed;
		private EH_Listener_BuzzerStop _ListenerBuzzerStop;

        #endregion

        #region Public Properties

        /// <summary>
        /// Reads the count without taking _ClientListLock, unlike ClientPlaybackCount.
        /// </summary>
        public int ClientCount
		{
			get { return _ClientList.Count; }
		}
		/// <summary>
		/// Counts clients whose IsPlayback is set, under the lock; the accept handler counts the
		/// same way to enforce _ClientMAX.
		/// </summary>
		public int ClientPlaybackCount
		{
			get
			{
				int count = 0;
				lock (_ClientListLock)
				{
					foreach (CNVRClient client in _ClientList)
					{    
						if (client.IsPlayback) count ++;
					}
				}
				return count;
			}
		}
		public CTcpServer Listener
		{
			get { return _Listener; }
			set { _Listener = value; }
		}
		public CTcpServer sslListener
		{
			get { return _sslListener; }
			set { _sslListener = value; }
		}
        #endregion

        #region Public Fields

        #endregion

        #region Private Fields

        /// <summary>
        /// Limit on playback clients only, replaced by the constructor argument. With a limit of 16
        /// and 16 playback clients a new socket is refused, while 20 clients that are not playing
        /// back would not block it.
        /// </summary>
        public int _ClientMAX = 16;
		private IPEndPoint _LocalEP;
		/// <summary>
		/// Accept, close and broadcast code take _ClientListLock around every read or change of
		/// this list.
		/// </summary>
		public List<CNVRClient> _ClientList = new List<CNVRClient>();
		/// <summary>
		/// Used only as a lock object; its content is never read.
		/// </summary>
		private byte[] _ClientListLock = new byte[1];
		private CTcpServer _Listener = new CTcpServer();
		private CTcpServer _sslListener = new CTcpServer();
		private bool _disposed;
		/// <summary>
		/// Replaced by the constructor's mac and handed to each new CNVRClient.
		/// </summary>
		private string _LocalMac = "000000000000";

		#endregion

		#region Constructor and Destructor

		/// <summary>
		/// Handlers are attached before Listen is called, so a connection accepted at once already
		/// reaches _Listener_OnAccept. Both servers bind to the endpoint's address; only the plain
		/// one uses the endpoint's port.
		/// </summary>
		public CNVRListener(int ClientMax, IPEndPoint LocalEP,string mac)
		{
			_Listener.OnAccept += new CTcpServer.EH_SckSendAccept(_Listener_OnAccept);
			_Listener.OnListenStop += new CTcpServer.EH_SckListenStop(_Listener_OnListenStop);
			_sslListener.OnAccept += new CTcpServer.EH_SckSendAccept(_Listener_OnAccept);
			_sslListener.OnListenStop += new CTcpServer.EH_SckListenStop(_Listener_OnListenStop);

			_ClientMAX = ClientMax;
			_LocalEP = LocalEP;
			_LocalMac = mac;
			_Listener.Listen(_LocalEP.Port, LocalEP.Address.ToString());
			_sslListener.Listen(38000, LocalEP.Address.ToString());
		}

		/// <summary>
		/// Shared by both servers; it passes this listener, not the stopping server, to
		/// subscribers.
		/// </summary>
		void _Listener_OnListenStop(CTcpServer sender)
		{
			if (OnListenerClosed != null)
				OnListenerClosed(this);
		}

		/// <summary>
		/// Runs for each accepted socket from either server: it purges disconnected clients, checks
		/// the playback limit, then wraps the socket or closes it.
		/// </summary>
		void _Listener_OnAccept(CTcpServer sender, Socket sck)
		{
			int playbackCount = 0;
			lock(_ClientListLock)
			{
				// The scan restarts after every removal because Remove shifts later indices. For
				// [A down, B up, C down] the first pass removes A, the second removes C, and the
				// third finds nothing and ends the loop.
				bool ischanged = true;
				while(ischanged)
				{
					ischanged = false;
					for (int i = 0; i <  _ClientList.Count; i++)
					{
						var client = _ClientList[i];
						if (!client.Client.IsConnected)
						{
							_ClientList.Remove(client);
							RemoveClientHandlers(client);
							client.Dispose();
							// Raised with UserClose false while _ClientListLock is still held, so
							// subscribers run inside the lock.
							if (_ListenerClientClosed != null)
								_ListenerClientClosed(this, client,false);
							ischanged = true;
							break;
						}
					}
				}
				foreach (CNVRClient client in _ClientList)
				{    
					if (client.IsPlayback) playbackCount++;
				}
			}
			// Compares playback clients, not ClientCount, with the limit.
			if ( playbackCount < _ClientMAX)
			{
				CTcpClient newClient = new CTcpClient();
				CNVRClient client = new CNVRClient(newClient,_LocalMac);
				// Handlers are attached and the client listed before the socket is accepted, so
				// events raised during or right after the accept are already handled.
				lock (_ClientListLock)
				{
					AddClientHandlers(client);
					_ClientList.Add(client);
				}
				// The sender decides the path: sockets from the SSL server go through AcceptSSL,
				// all others through Accept.
				if (sender.Equals(_sslListener))
				{
					// A failed SSL accept undoes the registration: the client is unlisted,
					// detached and disposed along with its CTcpClient, and no connected event
					// follows.
					if (!newClient.AcceptSSL(sck))
					{
						lock (_ClientListLock)
						{
							_ClientList.Remove(client);
						}
						RemoveClientHandlers(client);
						client.Dispose();
						newClient.Dispose();
						client = null;
					}
				}
				else
					newClient.Accept(sck);
				// client is null only after a failed SSL accept.
				if (client != null)
				{
					if (OnListenerClientConnected != null)
						OnListenerClientConnected(this, client);
				}
			}
			else
			{
				// Over the limit the raw socket is closed without creating a CNVRClient.
				CLog.WriteLine(CLog.LogType.Warring, "Exceed upper limmit of TCP Connected");
				sck.Close();
			}
		 
		}

		void _Listener_ConnectionAccepted(Socket sck,ref CTcpClient Client)
		{
			 
		}


		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Managed teardown happens only when called from Dispose(); the finalizer path only sets
		/// the flag. Each server's handlers are detached before it is disposed, so events raised
		/// while it shuts down no longer reach this listener.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!this._disposed)
			{
				if (disposing)
				{
					
					_Listener.OnAccept -= new CTcpServer.EH_SckSendAccept(_Listener_OnAccept);
					_Listener.OnListenStop -= new CTcpServer.EH_SckListenStop(_Listener_OnListenStop);
					_Listener.Dispose();
					_Listener = null;
					_sslListener.OnAccept -= new CTcpServer.EH_SckSendAccept(_Listener_OnAccept);
					_sslListener.OnListenStop -= new CTcpServer.EH_SckListenStop(_Listener_OnListenStop);
					_sslListener.Dispose();
					_sslListener = null;
					lock(_ClientListLock)
					{
						// Clients are disposed under the lock without detaching handlers or
						// raising the closed event, then the list is cleared.
						for (int i = 0; i < _ClientList.Count; i++)
						{
							_ClientList[i].Dispose();
						}
						_ClientList.Clear();
					}
				}
				_disposed = true;
			}
		}

		/// <summary>
		/// Finalizer path; it leaves servers and clients alone.
		/// </summary>
		~CNVRListener()
		{
			Dispose(false);
		}
		#endregion

		#region Private Method
		/// <summary>
		/// Must mirror AddClientHandlers exactly; removing a new delegate works because delegate
		/// equality compares target and method, so a subscription missing here keeps the disposed
		/// client calling into this listener.
		/// </summary>
		private void RemoveClientHandlers(CNVRClient client)
		{
			client.OnClientClosed -= new EH_Client_Closed(client_OnClientClosed);
			client.OnSetCameraName -=new EH_Client_SetCameraName(client_OnSetCameraName);
			client.OnClientSetWorkMacList -= new EH_Client_SetWorkMacList(client_OnClientSetWorkMacList);
			client.OnClientSetScheduleList -= new EH_Client_SetScheduleList(client_OnClientSetScheduleList);
			client.OnClientSetAlarmList -= new EH_Client_SetAlarmList(client_OnClientSetAlarmList);
			client.OnClientSetAlarmFullSpeed -= new EH_Client_SetAlarmFullSpeed(client_OnClientSetAlarmFullSpeed);
			client.OnClientSetCMSSettings -= new EH_Client_SetCMSSettings(client_OnClientSetCMSSettings);
			client.OnClientBuzzerDuration -= new EH_Client_BuzzerDuration(client_OnClientBuzzerDuration);
			client.OnClientBuzzerStop -= new EH_Client_BuzzerStop(client_OnClientBuzzerStop);
			client.OnClientSetSystemTime -= new EH_Client_SetSystemTime(client_OnClientSetSystemTime);
			client.OnSetShutDown -= new EH_Client_SetShutDown(client_OnSetShutDown);
			client.OnClientGetRaid5Status -= new EH_Client_GetRaid5Status(client_OnClientGetRaid5Status);
			client.OnClientRaid5Control -= new EH_Client_Raid5Control(client_OnClientRaid5Control);
			client.OnClientAudioOutFrame -= new EH_Client_AudioOutFrame(client_OnClientAudioOutFrame);
			client.OnClientSsuFrame -= new EH_Client_SsuFrame(client_OnClientSsuFrame);
			client.OnClientGetAlarmStatus -= new EH_Client_GetAlarmStatus(client_OnClientGetAlarmStatus);
			client.OnClientRedundantStart -= new EH_Client_OnRedundantStart(client_OnClientRedundantStart);
			client.OnClientRedundantStop -= new EH_Client_OnRedundantStop(client_OnClientRedundantStop);
			client.OnRedundantInfo_Response -= new EH_Client_OnRedundantInfo_Response(client_OnRedundantInfo_Response);
            client.OnTriggerCardReader -= new EventHandler<CCardReaderInfo>(client_OnTriggerCardReader);
        }
        /// <summary>
        /// Called under _ClientListLock before the client joins the list; every subscription added
        /// here needs its matching removal in RemoveClientHandlers.
        /// </summary>
        private void AddClientHandlers(CNVRClient client)
		{
			client.OnClientClosed += new EH_Client_Closed(client_OnClientClosed);
			client.OnSetCameraName +=new EH_Client_SetCameraName(client_OnSetCameraName);
			client.OnClientSetWorkMacList += new EH_Client_SetWorkMacList(client_OnClientSetWorkMacList);
			client.OnClientSetScheduleList += new EH_Client_SetScheduleList(client_OnClientSetScheduleList);
			client.OnClientSetAlarmList += new EH_Client_SetAlarmList(client_OnClientSetAlarmList);
			client.OnClientSetAlarmFullSpeed += new EH_Client_SetAlarmFullSpeed(client_OnClientSetAlarmFullSpeed);
			client.OnClientSetCMSSettings += new EH_Client_SetCMSSettings(client_OnClientSetCMSSettings);
			client.OnClientBuzzerDuration += new EH_Client_BuzzerDuration(client_OnClientBuzzerDuration);
			client.OnClientBuzzerStop += new EH_Client_BuzzerStop(client_OnClientBuzzerStop);
			client.OnClientSetSystemTime += new EH_Client_SetSystemTime(client_OnClientSetSystemTime);
			client.OnSetShutDown += new EH_Client_SetShutDown(client_OnSetShutDown);
			client.OnClientGetRaid5Status += new EH_Client_GetRaid5Status(client_OnClientGetRaid5Status);
			client.OnClientRaid5Control += new EH_Client_Raid5Control(client_OnClientRaid5Control);
			client.OnClientAudioOutFrame += new EH_Client_AudioOutFrame(client_OnClientAudioOutFrame);
			client.OnClientSsuFrame += new EH_Client_SsuFrame(client_OnClientSsuFrame);
			client.OnClientGetAlarmStatus += new EH_Client_GetAlarmStatus(client_OnClientGetAlarmStatus);
			client.OnClientRedundantStart += new EH_Client_OnRedundantStart(client_OnClientRedundantStart);
			client.OnClientRedundantStop += new EH_Client_OnRedundantStop(client_OnClientRedundantStop);
			client.OnRedundantInfo_Response += new EH_Client_OnRedundantInfo_Response(client_OnRedundantInfo_Response);
            client.OnTriggerCardReader += new EventHandler<CCardReaderInfo>(client_OnTriggerCardReader);

        }
        /// <summary>
        /// Forwards the original sender, not this listener, unlike the other re-raised events.
        /// </summary>
        void client_OnTriggerCardReader(object sender, CCardReaderInfo e)
        {
            if (OnTriggerCardReader != null)
                OnTriggerCardReader.Invoke(sender, e);
        }
        void client_OnRedundantInfo_Response(CNVRClient client, string redundant_mac, string redundant_ip, Dictionary<long, Dictionary<long, long>> info)
		{
			if(OnRedundantInfo_Response!=null)
				OnRedundantInfo_Response(this, client, redundant_mac, redundant_ip, info);
		}
		/// <summary>
		/// Subscribers are notified before the redundant settings are cleared, with -1 as the
		/// cleared file number, and saved.
		/// </summary>
		void client_OnClientRedundantStop(CNVRClient client)
		{
			if (_ListenerNotify != null)
				_ListenerNotify(TxEnum.EventNotify.RedundantStop);
			CGlobal.Config.Redundant_MonitorMac = string.Empty;
			CGlobal.Config.Redundant_FileNo = -1;
			CGlobal.Config.Save();
		}
		/// <summary>
		/// Opposite order to the stop handler: the mac and file number are saved first, then
		/// subscribers are notified.
		/// </summary>
		void client_OnClientRedundantStart(CNVRClient client, string mac, long fileNo)
		{
			CGlobal.Config.Redundant_MonitorMac = mac;
			CGlobal.Config.Redundant_FileNo = fileNo;
			CGlobal.Config.Save();

			if (_ListenerNotify != null)
				_ListenerNotify(TxEnum.EventNotify.RedundantStart);

		}
		/// <summary>
		/// Reports 0 when the NIC Speed is at least 1000000000 and 1 otherwise or when no NIC is
		/// set; a link reporting 100000000 yields 1. The result goes to every client, not only the
		/// one that asked.
		/// </summary>
		void client_OnClientGetAlarmStatus(CNVRClient client)
		{
			List<Byte> status = new List<byte>();
			if (CGlobal.nic != null)
			{
				if (CGlobal.nic.Speed >= 1000000000)
				{
					status.Add(0);
				}
				else
				{
					status.Add(1);
				}
			}
			else
			{
				status.Add(1);
			}
			Broadcast_NVR_Alarm_Status(TxEnum.NVRAlarmTypes.Network_DownGraded, status);
		}
		/// <summary>
		/// Synchronized accessors lock on this instance while adding or removing a subscriber; the
		/// other custom events below follow the same pattern.
		/// </summary>
		public event EH_Listener_SsuFrame OnListenerSsuFrame
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerSsuFrame += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerSsuFrame -= value;
			}
		}
		void client_OnClientSsuFrame(CNVRClient client, byte type, byte[] buf)
		{
			if (_ListenerSsuFrame != null)
				_ListenerSsuFrame(this, client, type, buf);
		}
		public event EH_Listener_AudioOutFrame OnListenerAudioOutFrame
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerAudioOutFrame += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerAudioOutFrame -= value;
			}
		}
		void client_OnClientAudioOutFrame(CNVRClient client, byte[] buf)
		{
			if (_ListenerAudioOutFrame != null)
				_ListenerAudioOutFrame(this, client, buf);
		}
		public event EH_Listener_Raid5Control OnListenerRaid5Control
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerRaid5Control += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerRaid5Control -= value;
			}
		}
		void client_OnClientRaid5Control(CNVRClient client, TxEnum.Raid5Control ctl)
		{
			if (_ListenerRaid5Control != null)
				_ListenerRaid5Control(this, client, ctl);
		}
		public event EH_Listener_GetRaid5Status OnListenerGetRaid5Status
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerGetRaid5Status += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerGetRaid5Status -= value;
			}
		}
		void client_OnClientGetRaid5Status(CNVRClient client)
		{
			if (_ListenerGetRaid5Status != null)
				_ListenerGetRaid5Status(this, client);
		}
		public event EH_Listener_SetShutDown OnListenerSetShutDown
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerSetShutDown += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerSetShutDown -= value;
			}
		}
		/// <summary>
		/// Logged at Error level; subscribers receive only this listener, not the requesting
		/// client.
		/// </summary>
		void client_OnSetShutDown(CNVRClient client)
		{
			CLog.WriteLine(CLog.LogType.Error, "Notify NVR Shutdown from {0}", client.Client.RemoteIP);
			if (_ListenerSetShutDown != null)
				_ListenerSetShutDown(this);
		}
		public event EH_Listener_ClientClosed OnListenerClientClosed
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerClientClosed += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerClientClosed -= value;
			}
		}

		/// <summary>
		/// Removes under the lock, then detaches and disposes outside it before passing the
		/// client's UserClose flag on to subscribers.
		/// </summary>
		void client_OnClientClosed(CNVRClient client,bool UserClose)
		{
			lock(_ClientListLock)
			{
				_ClientList.Remove(client);
			}
			RemoveClientHandlers(client);
			client.Dispose();
			if (_ListenerClientClosed != null)
				_ListenerClientClosed(this,client,UserClose);
		}
		
		/// <summary>
		/// Returns early when the name equals the current device name; otherwise it saves, sends
		/// the name to every client including the sender, and logs it.
		/// </summary>
		void client_OnSetCameraName(CNVRClient client, string name)
		{
			if (CGlobal.Config.Basic.DeviceName == name || CGlobal.Config.Basic.DeviceName == name)
				return;
			CGlobal.Config.Basic.DeviceName = name;
			CGlobal.Config.Save();
			Broadcast_CameraName(name);
			string str = string.Format("Change Device Name from {0} ,New Name {1}", client.Client.RemoteIP, name);
			CLog.WriteLine(str);
		}
		public event EH_Listener_Notify OnListenerNotify
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerNotify += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerNotify -= value;
			}
		}
		/// <summary>
		/// Matches config entries to the received list by RecNo. A config entry with no match is
		/// marked not working, received entries with no matching RecNo are not added, and each
		/// matched entry's NetStatus is reset to Disconnected.
		/// </summary>
		void client_OnClientSetWorkMacList(CNVRClient client, List<RecordInfo> WorkMacList)
		{
			CLog.WriteLine("Set WorkMacList From {0}", client.Client.RemoteIP);
			List<CConfig.WorkMacSettings> macList = new List<CConfig.WorkMacSettings>(CGlobal.Config.WorkMacList);
			for (int i = 0; i < macList.Count; i++)
			{
				CConfig.WorkMacSettings wsetting = macList[i];
				RecordInfo recInfo = null;
				foreach (RecordInfo info in WorkMacList)
				{
					if (info.RecNo == wsetting.RecNo)
					{
						recInfo = info;
						break;
					}
				}
				if (recInfo == null) // disable this channel anyway
				{
					wsetting.IsWork = false;
					continue;
				}
				wsetting.CameraName = recInfo.CameraName;
				wsetting.ip = recInfo.ip;
				wsetting.IsWork = true;
				wsetting.mac = recInfo.mac;
				wsetting.NetStatus = TxEnum.NetConnectStatus.Disconnected;
				wsetting.Port = recInfo.Port;
				wsetting.pwd = recInfo.pwd;
				wsetting.Static = recInfo.Static;
				wsetting.TypeID = recInfo.TypeID;
				wsetting.uid = recInfo.uid;
				wsetting.ssl = recInfo.ssl;
				wsetting.rtspInfo = recInfo.rtspInfo;
			}
			// The edited list replaces the config's list before saving; clients are sent the
			// received list rather than the merged config.
			CGlobal.Config.WorkMacList = macList;
			CGlobal.Config.Save();
			Broadcast_WorkMacList(WorkMacList);
			if (_ListenerNotify != null)
				_ListenerNotify(TxEnum.EventNotify.SetWorkMacList);
		}
		/// <summary>
		/// Every entry's schedules are cleared first, then only working entries get the received
		/// schedules whose MAC equals theirs. An entry that is not working ends with no schedules
		/// even if the request listed some for it.
		/// </summary>
		void client_OnClientSetScheduleList(CNVRClient client, List<TxStruct.ScheduleInfo> SchList)
		{
			CLog.WriteLine("Set ScheduleList From {0}", client.Client.RemoteIP);
			List<CConfig.WorkMacSettings> macList = new List<CConfig.WorkMacSettings>(CGlobal.Config.WorkMacList);
			for (int i = 0; i < macList.Count; i++)
			{
				CConfig.WorkMacSettings wsetting = macList[i];
				wsetting.Schedules.Clear();
				if (wsetting.IsWork)
				{
					foreach (ScheduleInfo info in SchList)
					{
						if (wsetting.mac == info.MAC)
						{
							CConfig.ScheduleSettings info2 = new CConfig.ScheduleSettings();
							info2.Weekly = info.Weekly;
							info2.StartTime = info.StartTime;
							info2.EndTime = info.EndTime;
							wsetting.Schedules.Add(info2);
						}
					}
				}
			}
			CGlobal.Config.WorkMacList = macList;
			CGlobal.Config.Save();
			Broadcast_ScheduleList(SchList);
			if (_ListenerNotify != null)
				_ListenerNotify(TxEnum.EventNotify.SetScheduleList);
		}
		/// <summary>
		/// Only the first entry whose MAC equals the twelve-zero string is used; its PostAlarm is
		/// stored as AfterAlarm. With no such entry nothing is saved, logged or broadcast.
		/// </summary>
		void client_OnClientSetAlarmList(CNVRClient client, List<AlarmSetting> AlarmList)
		{
			bool isFind = false;
			AlarmSetting temp = new AlarmSetting();
			foreach (AlarmSetting settings in AlarmList)
			{
				if(settings.MAC == "000000000000")
				{
					temp.PreAlarm = settings.PreAlarm;
					temp.PostAlarm = settings.PostAlarm;
					temp.KeepAlarm = settings.KeepAlarm;
					isFind = true;
					break;
				}
			}
			if (isFind)
			{
				CGlobal.Config.Basic.PreAlarm = temp.PreAlarm;
				CGlobal.Config.Basic.AfterAlarm = temp.PostAlarm;
				CGlobal.Config.Basic.KeepAlarm = temp.KeepAlarm;
				CGlobal.Config.Save();
				CLog.WriteLine("Set AlarmList From {0}", client.Client.RemoteIP);
				Broadcast_AlarmList(AlarmList);
			}
		}
		public event EH_Listener_SetAlarmFullSpeed OnListenerSetAlarmFullSpeed
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerSetAlarmFullSpeed += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerSetAlarmFullSpeed -= value;
			}
		}
		/// <summary>
		/// Broadcast, log and event happen only when either flag differs from the config, but the
		/// config is saved in every case.
		/// </summary>
		void client_OnClientSetAlarmFullSpeed(CNVRClient client, bool bFullSpeed, bool bWhole)
		{
			if (CGlobal.Config.Basic.AlarmRecordWholeCourse != bWhole || CGlobal.Config.Basic.AlarmFullSpeed != bFullSpeed)
			{
				CGlobal.Config.Basic.AlarmFullSpeed = bFullSpeed;
				CGlobal.Config.Basic.AlarmRecordWholeCourse = bWhole;
				Broadcast_AlarmFullSpeed(bFullSpeed, bWhole);
				string str = string.Format("Set Alarm FullSpeed = {0} From [{1}]", bFullSpeed, client.Client.RemoteIP);
				CLog.WriteLine(str);

				if (_ListenerSetAlarmFullSpeed != null)
					_ListenerSetAlarmFullSpeed(this, bFullSpeed, bWhole);

			}
			CGlobal.Config.Save();
		}
		/// <summary>
		/// No change check: every request overwrites MappingNo, is sent to all clients, logged and
		/// saved, with the save coming after the broadcast.
		/// </summary>
		void client_OnClientSetCMSSettings(CNVRClient client, int Value)
		{
			CGlobal.Config.Basic.MappingNo = Value;
			Broadcast_CMSSettings(Value);
			string str = string.Format("Change CMS Settings From {0} SetMappingNo={1}",client.Client.RemoteIP, Value);
			CLog.WriteLine(str);
			CGlobal.Config.Save();
		}
		/// <summary>
		/// Get replies only to the requesting client; Set stores both values, replies with what is
		/// now in config, then saves. Any other type is ignored.
		/// </summary>
		void client_OnClientBuzzerDuration(CNVRClient client, bool bEnbled, Int16 iDuratioin, TxEnum.BuzzerDurationType type)
		{
			switch (type)
			{
				case TxEnum.BuzzerDurationType.Get:
					client.CmdResponseBuzzerDuration(CGlobal.Config.Buzzer.BuzzerEnabled, CGlobal.Config.Buzzer.BuzzerDuration, TxEnum.BuzzerDurationType.Response);
					break;
				case TxEnum.BuzzerDurationType.Set:
					CGlobal.Config.Buzzer.BuzzerDuration = iDuratioin;
					CGlobal.Config.Buzzer.BuzzerEnabled = bEnbled;
					client.CmdResponseBuzzerDuration(CGlobal.Config.Buzzer.BuzzerEnabled, CGlobal.Config.Buzzer.BuzzerDuration, TxEnum.BuzzerDurationType.Response);
					CGlobal.Config.Save();
					break;
				default:
					break;
			}
		}
		public event EH_Listener_BuzzerStop OnListenerBuzzerStop
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				_ListenerBuzzerStop += value;
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				_ListenerBuzzerStop -= value;
			}
		}
		void client_OnClientBuzzerStop(CNVRClient client,bool IsPlay)
		{
			if (_ListenerBuzzerStop != null)
				_ListenerBuzzerStop(this, client,IsPlay);
		}
		
		/// <summary>
		/// GetTimeZone is called first and its result discarded.
		/// </summary>
		void client_OnClientSetSystemTime(CNVRClient client,NVRSysTime TimeInfo)
		{
			//set  time zone
			CNVRTime.GetTimeZone();

			// Requests carrying any other TimeZoneID are ignored entirely; nothing is saved or
			// broadcast.
			if (TimeInfo.TimeZoneID == "NVRTimeZone")
			{
				if (TimeInfo.TimeZoneID != CGlobal.Config.Basic.TimeZoneID)
				{
					CGlobal.Config.Basic.TimeZoneID = TimeInfo.TimeZoneID;
				}
				CGlobal.Config.Basic.DaylightEnable = TimeInfo.DaylightEnabled;
				CGlobal.Config.Basic.UTCOffset = TimeInfo.UTCOffset;
				// Daylight start and end are stored as timestamps cast to int.
				CGlobal.Config.Basic.DaylightStart = (int)CNVRTime.DateTimeToTimeStamp(TimeInfo.DaylightStartTime);
				CGlobal.Config.Basic.DaylightEnd = (int)CNVRTime.DateTimeToTimeStamp(TimeInfo.DaylightEndTime);
				CGlobal.Config.Save();
				Broadcast_SysTime();

			}
		}
		#endregion
 
		#region Public Method

		/// <summary>
		/// In this and every Broadcast_ method the lock wraps the whole loop, so each Cmd call runs
		/// while the accept and close handlers wait for the lock.
		/// </summary>
		public void Broadcast_CameraName(string name)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
                _ClientList[i].CmdResponseCameraName(name);
			}
		}
		/// <summary>
		/// Sends the handshaking command to each listed client in list order.
		/// </summary>
		public void Broadcast_DeviceHandshaking()
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdDeviceHandshaking();
			}
		}
		/// <summary>
		/// Every client receives the same disk and camera status lists and counts, as passed in.
		/// </summary>
		public void Broadcast_HD_Cam_Status(List<ResponseHDStatusInfo> HDList, List<CNVRRecord.CameraStatusInfo> CameraList, bool IsCycleing, Byte SpaceUnit, int WarningHD, Byte nvr_connect_num, Byte nvr_player_num)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponse_HDD_Cam_Status(HDList,CameraList,IsCycleing, SpaceUnit, WarningHD, nvr_connect_num, nvr_player_num);
			}
		}
		/// <summary>
		/// Also called from client_OnClientGetAlarmStatus, which answers one client's query this
		/// way.
		/// </summary>
		public void Broadcast_NVR_Alarm_Status(TxEnum.NVRAlarmTypes typeid, List<Byte> Status)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponse_Alarm_Status(typeid, Status);
			}
		}
		public void Broadcast_CMSSettings(int value)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseCMSSettings(value);
			}	
		}
		public void Broadcast_AlarmFullSpeed(bool bFullSpeed, bool bWhole)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseAlarmFullSpeed(bFullSpeed, bWhole);
			}	
		}
		public void Broadcast_PlayResponse(TxEnum.PlayResponseCode code)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdPlayResponse(code);
			}
		}
		/// <summary>
		/// Called from client_OnClientSetWorkMacList with the received list, after the config was
		/// saved.
		/// </summary>
		public void Broadcast_WorkMacList(List<RecordInfo> WorkMacList)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseWorkMacList(WorkMacList);
			}
		}
		public void Broadcast_ScheduleList(List<ScheduleInfo> SchList)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseScheduleList(SchList);
			}
		}
		public void Broadcast_AlarmList(List<AlarmSetting> AlarmList)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseAlarmList(AlarmList);
			}
		}
		/// <summary>
		/// Each client is also logged with its remote IP, so the log grows by one line per
		/// connected client.
		/// </summary>
		public void Broadcast_SysTime()
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdSysTimeResponse();
				CLog.WriteLine("Send SysTime To {0}", _ClientList[i].Client.RemoteIP);
			}
		}
		public void Broadcast_ResponseRaid5Control(TxEnum.Raid5Response result)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseRaid5Control(result);
			}
		}
		public void Broadcast_ResponseRaid5Status(HighPointInfo info)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseRaid5Status(info);
			}
		}
		/// <summary>
		/// CGlobal.MaxFileNo is read again for each client inside the loop, so clients could get
		/// different values if it changes meanwhile.
		/// </summary>
		public void Broadcast_ResponseCurrentRecordingFile()
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseCurrentRecordingFile(CGlobal.MaxFileNo);
			}
		}
		/// <summary>
		/// Passes the same recovery arguments object to every client.
		/// </summary>
		public void Broadcast_ResponseRedundantRecovery(CRecoveryFileEventArgs args)
		{
			lock (_ClientListLock)
			for (int i = 0; i < _ClientList.Count; i++)
			{
				_ClientList[i].CmdResponseRedundantRecovery(args);
			}
		}
		#endregion
	}
}
